Imports HomeSeerAPI

Namespace Global.HomeSeerAPI

    ''' <summary>How the devices page shows devices (stored as an integer setting, 0 = list).</summary>
    Public Enum DeviceViewFormat As Integer
        List = 0
        Grid = 1
    End Enum

End Namespace

''' <summary>
''' Created at start-up (SC_main.StartUp); it holds nothing the code reads.
''' </summary>
Friend Class HSCompWebTable
End Class

''' <summary>The kinds of value a global variable can hold (0 = not known).</summary>
Public Enum GlobalVariableTypes As Integer
    t_Unknown = 0
    t_String = 1
    t_Boolean = 2
    t_Byte = 3
    t_SByte = 4
    t_Short = 5
    t_UShort = 6
    t_Integer = 7
    t_UInteger = 8
    t_Long = 9
    t_ULong = 10
    t_Single = 11
    t_Double = 12
    t_Decimal = 13
    t_Date = 14
    t_Object = 15
End Enum

''' <summary>
''' The kind of a global variable's value, its display name and the list offered when a
''' variable is created.
''' </summary>
Friend Module GlobalVariableTypeUtil

    Public Function GlobalVariableType(ByVal value As Object) As GlobalVariableTypes
        If value Is Nothing Then Return GlobalVariableTypes.t_Unknown
        Select Case Type.GetTypeCode(value.GetType)
            Case TypeCode.String, TypeCode.Char : Return GlobalVariableTypes.t_String
            Case TypeCode.Boolean : Return GlobalVariableTypes.t_Boolean
            Case TypeCode.Byte : Return GlobalVariableTypes.t_Byte
            Case TypeCode.SByte : Return GlobalVariableTypes.t_SByte
            Case TypeCode.Int16 : Return GlobalVariableTypes.t_Short
            Case TypeCode.UInt16 : Return GlobalVariableTypes.t_UShort
            Case TypeCode.Int32 : Return GlobalVariableTypes.t_Integer
            Case TypeCode.UInt32 : Return GlobalVariableTypes.t_UInteger
            Case TypeCode.Int64 : Return GlobalVariableTypes.t_Long
            Case TypeCode.UInt64 : Return GlobalVariableTypes.t_ULong
            Case TypeCode.Single : Return GlobalVariableTypes.t_Single
            Case TypeCode.Double : Return GlobalVariableTypes.t_Double
            Case TypeCode.Decimal : Return GlobalVariableTypes.t_Decimal
            Case TypeCode.DateTime : Return GlobalVariableTypes.t_Date
        End Select
        Return GlobalVariableTypes.t_Object
    End Function

    Public Function GlobalVariableTypeName(ByVal value As Object) As String
        Return TypeDisplayName(GlobalVariableType(value))
    End Function

    Private Function TypeDisplayName(ByVal t As GlobalVariableTypes) As String
        Select Case t
            Case GlobalVariableTypes.t_String : Return "String"
            Case GlobalVariableTypes.t_Boolean : Return "Boolean"
            Case GlobalVariableTypes.t_Byte : Return "Byte"
            Case GlobalVariableTypes.t_SByte : Return "SByte"
            Case GlobalVariableTypes.t_Short : Return "Short"
            Case GlobalVariableTypes.t_UShort : Return "UShort"
            Case GlobalVariableTypes.t_Integer : Return "Integer"
            Case GlobalVariableTypes.t_UInteger : Return "UInteger"
            Case GlobalVariableTypes.t_Long : Return "Long"
            Case GlobalVariableTypes.t_ULong : Return "ULong"
            Case GlobalVariableTypes.t_Single : Return "Single"
            Case GlobalVariableTypes.t_Double : Return "Double"
            Case GlobalVariableTypes.t_Decimal : Return "Decimal"
            Case GlobalVariableTypes.t_Date : Return "Date"
            Case GlobalVariableTypes.t_Object : Return "Object"
        End Select
        Return "Unknown"
    End Function

    ''' <summary>Every kind except Unknown: Name is the display name, Value the number.</summary>
    Public Function GlobalVariableTypesList() As Pair()
        Dim l As New List(Of Pair)
        For Each t As GlobalVariableTypes In [Enum].GetValues(GetType(GlobalVariableTypes))
            If t = GlobalVariableTypes.t_Unknown Then Continue For
            Dim p As New Pair
            p.Name = TypeDisplayName(t)
            p.Value = CInt(t).ToString
            l.Add(p)
        Next
        Return l.ToArray
    End Function

End Module

Partial Module Global_UtilsHS4

    Partial Public Class functions

        ''' <summary>The plug-in list entry's identity, state and updater details.</summary>
        Partial Public Class plug_item
            Public Property id As String = ""
            Public Property instance_name As String = ""
            ''' <summary>The plug-in's status text (e.g. "Disabled").</summary>
            Public Property Status As String = ""
            Public Property is_beta As Boolean
            ''' <summary>The plug-in's licence state as shown (e.g. "Registered").</summary>
            Public Property License As String = ""
            ''' <summary>The key of the plug-in's line in the updater list.</summary>
            Public Property hs3ulinekey As String = ""
            ''' <summary>The plug-in's icon (path or URL).</summary>
            Public Property icon As String = ""
        End Class

        ''' <summary>One entry of a choice list for the page templates.</summary>
        Public Class NameValue
            Public Name As String = ""
            Public Value As String = ""
            Public Selected As Boolean
        End Class

        ''' <summary>An event group with its events.</summary>
        Public Class evgroupitem
            Public name As String = ""
            Public id As String = ""
            Public events As New List(Of Scheduler.Classes.EventClass)
        End Class

        ''' <summary>A serial port, and whether a plug-in uses it.</summary>
        Public Class port
            Public port_name As String = ""
            Public selected As Boolean
        End Class

        ''' <summary>
        ''' How the devices list is sorted. The sort_on_ names are the ones the devices page
        ''' sets; they are the same modes as the names the sorting reads.
        ''' </summary>
        Public Enum sort_mode As Integer
            name_ascending = 0
            name_descending = 1
            location_ascending = 2
            location_descending = 3
            location2_ascending = 4
            location2_descending = 5
            root_last_change_asc = 6
            root_last_change_desc = 7
            sort_on_device_asc = name_ascending
            sort_on_location_asc = location_ascending
            sort_on_location_dec = location_descending
            sort_on_location2_asc = location2_ascending
            sort_on_location2_dec = location2_descending
            sort_on_last_change_asc = root_last_change_asc
            sort_on_last_change_dec = root_last_change_desc
        End Enum

        ''' <summary>What a search result is.</summary>
        Public Enum search_result_type As Integer
            device_name = 1
            device_location = 2
            device_location2 = 3
            device_category = 4
            events = 5
            event_group = 6
            timer = 7
            counter = 8
        End Enum

        ''' <summary>For an event result: where the searched item is used.</summary>
        Public Enum search_result_sub_type As Integer
            none = 0
            event_reference_trigger = 1
            event_reference_action = 2
        End Enum

    End Class

End Module
