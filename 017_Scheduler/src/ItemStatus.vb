Option Strict Off
Option Explicit On
Imports Scheduler.Classes
''' <summary>
''' Holds one item for the status page as plain property storage, with no checks on any value.
''' ComClass gives COM clients a fixed class, interface and events identity. Deriving from
''' MarshalByRefObject lets remoting callers reach an instance through a proxy.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), ComClass(ItemStatus.ClassId, ItemStatus.InterfaceId, ItemStatus.EventsId)> Public Class ItemStatus
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' COM clients bind to these three GUIDs, so changing any of them breaks clients already
    ''' registered against this class.
    ''' </summary>
    Public Const ClassId As String = "1431452E-74FF-42E7-97DD-464666D293CF"
    Public Const InterfaceId As String = "A4E57F33-E861-444A-8DC8-6B3639783E74"
    Public Const EventsId As String = "AFA9ED42-FF98-430D-B8F3-9B4ECA03451D"

	'local variable(s) to hold property value(s)
    Private mvarlabel As String 'local copy
    ''' <summary>
    ''' The label, ircommand, image and tag fields have no initializer, so they read as Nothing
    ''' until set. StatusText is different and starts as an empty string.
    ''' </summary>
    Private mvarircommand As String 'local copy
	Private mvarvalue As Integer 'local copy
	Private mvarimage As String 'local copy
    Private mvarir_row As Integer 'local copy
    Private mvarir_column As Integer 'local copy
    Private mvartag As String 'local copy
    Private mvarUnique As Integer 'local copy

    Public Property Unique() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.Unique
            Unique = mvarUnique
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.Unique = 5
            mvarUnique = Value
        End Set
    End Property

    Public Property tag() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.tag
            If IsReference(mvartag) Then
                tag = mvartag
            Else
                tag = mvartag
            End If
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.tag = Form1
            If IsReference(Value) And Not TypeOf Value Is String Then
                mvartag = Value
            Else
                mvartag = Value
            End If
        End Set
    End Property

    Public Property ir_column() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.ir_column
            ir_column = mvarir_column
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.ir_column = 5
            mvarir_column = Value
        End Set
    End Property

    Public Property ir_row() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.ir_row
            ir_row = mvarir_row
        End Get

        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.ir_row = 5
            mvarir_row = Value
        End Set
    End Property

    Public Property image() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.image
            image = mvarimage
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.image = 5
            mvarimage = Value
        End Set
    End Property

    ''' <summary>
    ''' VB is case-insensitive. In the getter, "value" is the property's return variable. In the
    ''' setter, the parameter Value hides the property name. Keep this in mind when renaming either
    ''' one.
    ''' </summary>
    Public Property value() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.value
            value = mvarvalue
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.value = 5
            mvarvalue = Value
        End Set
    End Property

    Public Property ircommand() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.ircommand
            ircommand = mvarircommand
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.ircommand = 5
            mvarircommand = Value
        End Set
    End Property

    Public Property label() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.label
            label = mvarlabel
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.label = 5
            mvarlabel = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a new item shows on the status page unless a caller clears this flag.
    ''' </summary>
    Dim mvarShowOnStatusPage As Boolean = True


    Public Property ShowOnStatusPage() As Boolean
        Get
            ShowOnStatusPage = mvarShowOnStatusPage
        End Get
        Set(ByVal Value As Boolean)
            mvarShowOnStatusPage = Value
        End Set
    End Property



  ''' <summary>
  ''' Only the initial value is an empty string. The setter stores whatever it is given, including
  ''' Nothing.
  ''' </summary>
  Dim mvarStatusText As String = ""


    Public Property StatusText() As String
        Get
          StatusText = mvarStatusText
        End Get
        Set(ByVal Value As String)
          mvarStatusText = Value
        End Set
    End Property

    ''' <summary>
    ''' COM clients can only create a class that has a public parameterless constructor, so this
    ''' constructor must stay.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

End Class
