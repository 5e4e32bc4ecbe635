Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Namespace Classes
''' <summary>
''' Holds one device function request for COM clients. Every property stores its value as given,
''' with no range or consistency checks.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), ComClass(devfunc.ClassId, devfunc.InterfaceId, devfunc.EventsId)> Public Class devfunc
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' COM identity of devfunc. Changing any of these GUIDs breaks clients already registered
    ''' against it.
    ''' </summary>
    Public Const ClassId As String = "1387B7D0-F60B-4B7C-8B7A-5E38E946F276"
    Public Const InterfaceId As String = "AB03D026-A91D-468D-9303-EF43C5988274"
    Public Const EventsId As String = "D7D2B803-6243-4411-8024-492E79883217"
	
	'values for setpoint_action property
	Public Enum setpoint_values
		''' <summary>
		''' heat is 0, so setpoint_action reads as heat on a new object until a caller sets it.
		''' </summary>
		heat = 0
		cool = 1
	End Enum
	
	'local variable(s) to hold property value(s)
	Private mvardevid As Single 'local copy
	''' <summary>
	''' func, dim_percent, dimto and eprom_address are Short, so they hold -32,768 to 32,767. With
	''' Option Strict Off, assigning a larger Integer compiles but throws an OverflowException at
	''' run time.
	''' </summary>
	Private mvarfunc As Short 'local copy
	Private mvardim_percent As Short 'local copy
	Private mvardimto As Short 'local copy
	Private mvarsecs_delay As Integer 'local copy
	Private mvartag As String 'local copy
	Private mvareprom_address As Short 'local copy
    Private mvarnew_string As String 'local copy
	
	Public setpoint_action As setpoint_values
	
    Public Property new_string() As String
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.new_string
            new_string = mvarnew_string
        End Get
        Set(ByVal Value As String)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.new_string = 5
            mvarnew_string = Value
        End Set
    End Property
    Public Property eprom_address() As Short
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.eprom_address
            eprom_address = mvareprom_address
        End Get
        Set(ByVal Value As Short)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.eprom_address = 5
            mvareprom_address = Value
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
    ''' <summary>
    ''' Stored as given, and negative values are accepted.
    ''' </summary>
    Public Property secs_delay() As Integer
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.secs_delay
            secs_delay = mvarsecs_delay
        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.secs_delay = 5
            mvarsecs_delay = Value
        End Set
    End Property
    Public Property dimto() As Short
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.dimto
            dimto = mvardimto
        End Get
        Set(ByVal Value As Short)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.dimto = 5
            mvardimto = Value
        End Set
    End Property
    ''' <summary>
    ''' Any Short is stored, including values outside 0 to 100.
    ''' </summary>
    Public Property dim_percent() As Short
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.dim_percent
            dim_percent = mvardim_percent
        End Get
        Set(ByVal Value As Short)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.dim_percent = 5
            mvardim_percent = Value
        End Set
    End Property


    Public Property func() As Short
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.func
            func = mvarfunc
        End Get
        Set(ByVal Value As Short)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.func = 5
            mvarfunc = Value
        End Set
    End Property


    ''' <summary>
    ''' A Single holds whole numbers exactly only up to 16,777,216. Above that, nearby ids merge:
    ''' 16,777,217 is stored as 16,777,216.
    ''' </summary>
    Public Property devid() As Single
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.devid
            devid = mvardevid
        End Get
        Set(ByVal Value As Single)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.devid = 5
            mvardevid = Value
        End Set
    End Property

    ''' <summary>
    ''' Public parameterless constructor, needed for creation through COM.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

End Class
End Namespace
