Option Strict Off
Option Explicit On
Namespace Classes
''' <summary>
''' Holds one condition of a scheduled event as plain storage for COM clients. No setter checks
''' ranges or how the fields relate to each other.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), ComClass(EventConditionClass.ClassId, EventConditionClass.InterfaceId, EventConditionClass.EventsId)> Public Class EventConditionClass
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' COM identity of this class. Changing any of these GUIDs breaks clients already registered
    ''' against it.
    ''' </summary>
    Public Const ClassId As String = "06108F17-A2B3-410F-BE7E-0313073DD975"
    Public Const InterfaceId As String = "7239E8F9-B861-4162-B0CC-13DB4A9F6EF4"
    Public Const EventsId As String = "7B262672-DDA5-4C2C-85AF-C0601751500C"
	
	'local variable(s) to hold property value(s)
    Private mvar_evref As Integer 'local copy
    ''' <summary>
    ''' The Short fields cond_order, cond_type, condition and orindex hold -32,768 to 32,767. A
    ''' larger Integer assigned with Option Strict Off throws an OverflowException at run time.
    ''' </summary>
    Private mvar_cond_order As Short 'local copy
	Private mvar_cond_type As Short 'local copy
	Private mvarcondition As Short 'local copy
    ''' <summary>
    ''' The string fields start as an empty string, so they read "" until set. Only Save_String
    ''' keeps that guarantee after a caller assigns Nothing; the other setters store Nothing as
    ''' given.
    ''' </summary>
    Private mvartime As String = "" 'local copy
    ''' <summary>
    ''' A Single holds whole numbers exactly only up to 16,777,216. For example, 16,777,217 is
    ''' stored as 16,777,216.
    ''' </summary>
    Private mvardev_ref As Single 'local copy
    Private mvarorindex As Short 'local copy
    Private mvarplugin As String = "" 'local copy
    ''' <summary>
    ''' The four cond_parm values default to 0 and accept any Integer.
    ''' </summary>
    Private mvar_cond_parm1 As Integer 'local copy
    Private mvar_cond_parm2 As Integer 'local copy
    Private mvar_cond_parm3 As Integer 'local copy
    Private mvar_cond_parm4 As Integer 'local copy
    Private mvar_cond_value1 As String = "" 'local copy
    Private mvar_cond_value2 As String = "" 'local copy
    Private mvar_save_str As String = "" 'local copy
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private mvar_Temp_Flag As Boolean
    Public Property Temp_Flag() As Boolean
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.Temp_Flag
            Temp_Flag = mvar_Temp_Flag
        End Get
        Set(ByVal Value As Boolean)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.Temp_Flag = 5
            mvar_Temp_Flag = Value
        End Set
    End Property

    Public Property Save_String() As String
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.Save_String
            Save_String = mvar_save_str
        End Get
        Set(ByVal Value As String)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.Save_String = 5
            If Value Is Nothing Then Value = ""
            ' After the check above, Nothing is never stored, so Save_String always returns a
            ' string.
            mvar_save_str = Value
        End Set
    End Property


    Public Property cond_parm1() As Integer
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_parm1
            cond_parm1 = mvar_cond_parm1
        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_parm1 = 5
            mvar_cond_parm1 = Value
        End Set
    End Property


    Public Property cond_parm2() As Integer
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_parm2
            cond_parm2 = mvar_cond_parm2
        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_parm2 = 5
            mvar_cond_parm2 = Value
        End Set
    End Property


    Public Property cond_parm3() As Integer
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_parm3
            cond_parm3 = mvar_cond_parm3
        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_parm3 = 5
            mvar_cond_parm3 = Value
        End Set
    End Property


    Public Property cond_parm4() As Integer
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_parm4
            cond_parm4 = mvar_cond_parm4
        End Get
        Set(ByVal Value As Integer)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_parm4 = 5
            mvar_cond_parm4 = Value
        End Set
    End Property


    Public Property cond_value1() As String
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_value1
            cond_value1 = mvar_cond_value1
        End Get
        Set(ByVal Value As String)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_value1 = 5
            mvar_cond_value1 = Value
        End Set
    End Property


    Public Property cond_value2() As String
        Get
            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_value2
            cond_value2 = mvar_cond_value2
        End Get
        Set(ByVal Value As String)
            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_value2 = 5
            mvar_cond_value2 = Value
        End Set
    End Property
    Public Property evref() As Integer
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.evref
            evref = mvar_evref
        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.evref = 5
            mvar_evref = Value
        End Set
    End Property

    Public Property cond_order() As Short
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_order
            cond_order = mvar_cond_order
        End Get
        Set(ByVal Value As Short)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_order = 5
            mvar_cond_order = Value
        End Set
    End Property


    Public Property plugin() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.plugin
            plugin = mvarplugin
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.plugin = 5
            mvarplugin = Value
        End Set
    End Property


    Public Property orindex() As Short
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.orindex
            orindex = mvarorindex
        End Get
        Set(ByVal Value As Short)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.orindex = 5
            mvarorindex = Value
        End Set
    End Property


    Public Property dev_ref() As Single
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.dev_ref
            dev_ref = mvardev_ref
        End Get
        Set(ByVal Value As Single)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.dev_ref = 5
            mvardev_ref = Value
        End Set
    End Property


    ''' <summary>
    ''' Kept as text with no parsing or format check. A malformed time is stored as given.
    ''' </summary>
    Public Property time() As String
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.time
            time = mvartime
        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.time = 5
            mvartime = Value
        End Set
    End Property


    Public Property condition() As Short
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.condition
            condition = mvarcondition
        End Get
        Set(ByVal Value As Short)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.condition = 5
            mvarcondition = Value
        End Set
    End Property

    Public Property cond_type() As Short
        Get

            'used when retrieving value of a property, on the right
            'side of an assignment.
            'Syntax: Debug.Print X.cond_type
            cond_type = mvar_cond_type
        End Get
        Set(ByVal Value As Short)

            'used when assigning a value to the property, on the left
            'side of an assignment.
            'Syntax: X.cond_type = 5
            mvar_cond_type = Value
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
