' Holds a lighting or thermostat scene as a list of per-device records that can be saved to one
' string and read back, alongside two small data holders. clsZWScene keeps clsZWSceneData records
' in a single ArrayList. AddDevice and the default indexer find records by dvRef, while NodeData
' and NodeDataDelete find them by NodeID. AllSceneData_String writes the layout that
' AllSceneData_Set_String parses, so a scene round-trips through text. clsLastVR shows COM clients
' read-only values that code in this assembly fills through its Friend fields, and TVTimer is a
' plain bag of settings.
Option Strict On
''' <summary>
''' One device entry in a scene; ThermScene stays Nothing unless thermostat settings are attached,
''' and the string form writes its extra block only when it is set.
''' </summary>
Public Class clsZWSceneData
    Public NodeID As Integer
    Public dvRef As Integer
    Public Level As Integer
    Friend ThermScene As clsZwave.Cooper_Therm_Scene
End Class
Public Class clsZWScene
    Private mvarSceneName As String = ""
    Public Property SceneName() As String
        Get
            Return mvarSceneName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            ' A blank or Nothing name is replaced by one built from the current time with no zero
            ' padding, so 9:05:02.040 adds "-95240"; the parts can run together, and two names
            ' made in the same millisecond collide.
            If Value.Trim = "" Then
                Dim d As Date = Now
                mvarSceneName = "Scene " & d.Year.ToString & d.Month.ToString & d.Day.ToString & "-" & d.Hour.ToString & d.Minute.ToString & d.Second.ToString & d.Millisecond.ToString
            Else
                mvarSceneName = Value
            End If
        End Set
    End Property
    Public RampRate As Integer  '(0 to 9= 0-90% in 10% increments & AMX RampRate values may be stored here: 401 to 410 = 1 - 10 second ramp times)
    Public IncludeHS As Boolean 'Include Housings in Scene Recall
    Public AspireScene As Integer
    Public HomeScene As Integer
    Public InController As Boolean 'If House exists in the controller
    ''' <summary>
    ''' Holds clsZWSceneData references only; every method that adds to it rejects or skips Nothing,
    ''' so the Nothing checks in the loops never find a gap.
    ''' </summary>
    Private colData As New ArrayList
    ''' <summary>
    ''' Linear search by dvRef; returns the first match, or Nothing when the scene is empty or no
    ''' record matches.
    ''' </summary>
    Default Public ReadOnly Property GetSceneDevice(ByVal dvRef As Integer) As clsZWSceneData
        Get
            If colData.Count = 0 Then Return Nothing
            Dim ZWData As clsZWSceneData
            Dim I As Integer

            For I = 0 To colData.Count - 1
                ZWData = CType(colData(I), clsZWSceneData)
                If Not ZWData Is Nothing Then
                    If ZWData.dvRef = dvRef Then Return ZWData
                End If
            Next

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Removes only the first record with this dvRef and reports whether one was found.
    ''' </summary>
    Public Function DeleteSceneDevice(ByVal dvRef As Integer) As Boolean
        If colData.Count = 0 Then Return False
        Dim ZWData As clsZWSceneData
        Dim I As Integer

        For I = 0 To colData.Count - 1
            ZWData = CType(colData(I), clsZWSceneData)
            If Not ZWData Is Nothing Then
                If ZWData.dvRef = dvRef Then
                    ZWData = Nothing
                    ' Returning right after RemoveAt keeps the loop from reading indexes that
                    ' shifted down by one.
                    colData.RemoveAt(I)
                    Return True
                End If
            End If
        Next

        Return False
    End Function
    Public ReadOnly Property AllSceneData_Array() As clsZWSceneData()
        Get
            'Simply return all the data stored in the scene as an array
            Dim d() As clsZWSceneData = Nothing
            ' An empty scene gives Nothing rather than a zero-length array, so callers must test
            ' for Nothing before using Length.
            If colData.Count = 0 Then Return d
            ReDim d(colData.Count - 1)
            Dim I As Integer
            For I = 0 To colData.Count - 1
                ' The array holds the same objects as the list, so changing an element changes the
                ' stored scene.
                d(I) = CType(colData(I), clsZWSceneData)
            Next
            Return d
        End Get
    End Property
    Public ReadOnly Property AllSceneData_String() As String
        Get
            ' Records are joined by ","; each starts "NodeID:dvRef:Level", e.g. NodeID 5, dvRef
            ' 120, Level 99 gives "5:120:99", and two records give "5:120:99,7:130:0".
            If colData.Count = 0 Then Return ""
            Dim d() As String = Nothing
            ReDim d(colData.Count - 1)
            Dim I As Integer, ZWData As clsZWSceneData
            Dim S As String
            For I = 0 To colData.Count - 1
                ZWData = CType(colData(I), clsZWSceneData)
                'Format values
                d(I) = ZWData.NodeID.ToString & ":" & ZWData.dvRef.ToString & ":" & ZWData.Level.ToString
                ' The thermostat block follows a Chr(1) separator as seven colon-separated fields
                ' in the order AllSceneData_Set_String reads them back.
                If Not ZWData.ThermScene Is Nothing Then
                    'Save SceneData
                    d(I) &= Chr(1) & ZWData.ThermScene.SceneID.ToString & ":"
                    d(I) &= ZWData.ThermScene.SceneUIIndex.ToString & ":"
                    ' The enums are written as their numeric values so the reader can rebuild them
                    ' with Val and CType.
                    d(I) &= CInt(ZWData.ThermScene.ThermFanMode).ToString & ":"
                    d(I) &= CInt(ZWData.ThermScene.ThermMode).ToString & ":"
                    d(I) &= ZWData.ThermScene.ThermScale.ToString & ":"
                    ' Invariant culture keeps the decimal point as ".", which Val expects, and
                    ' stops a comma decimal separator from clashing with the "," record separator.
                    d(I) &= ZWData.ThermScene.ThermSetpoint.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":"
                    d(I) &= ZWData.ThermScene.ZWNodeID.ToString
                End If
            Next
            S = ""
            S = Join(d, ",")

            Return S
        End Get
    End Property
    ''' <summary>
    ''' Replaces the scene's records with the given array; Nothing or an empty array returns False
    ''' and leaves the current records untouched.
    ''' </summary>
    Public Function AllSceneData_Set_Array(ByVal Value As clsZWSceneData()) As Boolean
        If Value Is Nothing Then Return False
        If Value.Length < 1 Then Return False
        ' Clearing happens only after the input checks pass, so a rejected call never empties the
        ' scene.
        colData.Clear()
        Dim I As Integer
        Try
            For I = 0 To Value.Length - 1
                ' Nothing elements are skipped, so the stored count can be lower than
                ' Value.Length.
                If Not Value(I) Is Nothing Then colData.Add(Value(I))
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Parses the layout written by AllSceneData_String and replaces the current records; it
    ''' returns True once parsing starts, even if no record turns out to be valid.
    ''' </summary>
    Public Function AllSceneData_Set_String(ByVal Value As String) As Boolean
        If Value Is Nothing Then Value = ""
        If Value.Trim = "" Then Return False
        ' Input without a ":" cannot hold a single record, so it is rejected before the existing
        ' records are cleared.
        If Value.Contains(":") = False Then Return False
        Dim d() As String = Split(Value, ",")
        Dim D2() As String, D3() As String
        If d.Length < 1 Then Return False
        colData.Clear()
        Dim I As Integer, zwData As clsZWSceneData
        For I = 0 To d.Length - 1
            ' A record either has no Chr(1), in which case it is treated as device data only, or
            ' it is split into a device part and a thermostat part.
            If d(I).Contains(Chr(1)) Then
                D2 = Split(d(I), Chr(1))
            Else
                ReDim D2(0)
                D2(0) = d(I)
            End If
            D3 = Split(D2(0), ":")
            ' Device parts that do not have exactly three colon fields are dropped without error,
            ' e.g. "5:120" is skipped.
            If D3.Length = 3 Then
                zwData = New clsZWSceneData
                ' Val reads leading digits and gives 0 for text that is not a number; if CInt
                ' fails on a huge value, the Catch leaves the field at 0 and parsing goes on.
                Try : zwData.NodeID = CInt(Val(D3(0).Trim)) : Catch : End Try
                Try : zwData.dvRef = CInt(Val(D3(1).Trim)) : Catch : End Try
                Try : zwData.Level = CInt(Val(D3(2).Trim)) : Catch : End Try
                ' Thermostat data is read only when there is exactly one Chr(1) and at least seven
                ' fields; fields after the seventh are ignored.
                If D2.Length = 2 Then
                    D3 = Split(D2(1), ":")
                    If D3.Length > 6 Then
                        zwData.ThermScene = New clsZwave.Cooper_Therm_Scene
                        Try : zwData.ThermScene.SceneID = CInt(Val(D3(0).Trim)) : Catch : End Try
                        Try : zwData.ThermScene.SceneUIIndex = CInt(Val(D3(1).Trim)) : Catch : End Try
                        Try : zwData.ThermScene.ThermFanMode = CType(Val(D3(2).Trim), ZwaveAPI.ZW_Therm_Fan_Modes) : Catch : End Try
                        Try : zwData.ThermScene.ThermMode = CType(Val(D3(3).Trim), ZwaveAPI.ZW_Therm_Modes) : Catch : End Try
                        ' The scale comes back through CBool from the text that ToString wrote,
                        ' such as "True" or "False".
                        Try : zwData.ThermScene.ThermScale = CBool(D3(4).Trim) : Catch : End Try
                        ' The setpoint keeps its fraction because it is assigned from Val without
                        ' an integer conversion.
                        Try : zwData.ThermScene.ThermSetpoint = Val(D3(5).Trim) : Catch : End Try
                        Try : zwData.ThermScene.ZWNodeID = CInt(Val(D3(6).Trim)) : Catch : End Try
                    End If
                End If
                colData.Add(zwData)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Removes only the first record with this NodeID; a NodeID that ZW_Constants.InvalidNode
    ''' rejects returns False without searching.
    ''' </summary>
    Public Function NodeDataDelete(ByVal NodeID As Integer) As Boolean
        If ZW_Constants.InvalidNode(NodeID) Then Return False
        If colData.Count = 0 Then Return False
        Dim ZWData As clsZWSceneData
        Dim I As Integer
        'Delete any record matching the NodeID
        For I = 0 To colData.Count - 1
            ZWData = CType(colData(I), clsZWSceneData)
            If Not ZWData Is Nothing Then
                If ZWData.NodeID = NodeID Then
                    ' The method returns right after removing, so the index shift caused by
                    ' RemoveAt does not matter.
                    colData.RemoveAt(I)
                    ZWData = Nothing
                    Return True
                End If
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Adds the record unless one with the same dvRef already exists; in that case it returns False
    ''' and keeps the stored record unchanged.
    ''' </summary>
    Public Function AddDevice(ByVal Data As clsZWSceneData) As Boolean
        If Data Is Nothing Then Return False
        Dim ZWData As clsZWSceneData
        Dim I As Integer

        'May send the same data in twice

        Dim blnExists As Boolean = False
        For I = 0 To colData.Count - 1
            ZWData = CType(colData(I), clsZWSceneData)
            If Not ZWData Is Nothing Then
                If ZWData.dvRef = Data.dvRef Then
                    blnExists = True
                    Exit For
                End If
            End If
        Next
        If blnExists = True Then Return False

        colData.Add(Data)

        Return True
    End Function
    ''' <summary>
    ''' Reading returns the first record with this NodeID; writing replaces that record, or appends
    ''' one if none exists.
    ''' </summary>
    Public Property NodeData(ByVal NodeID As Integer) As clsZWSceneData
        Get
            If ZW_Constants.InvalidNode(NodeID) Then Return Nothing
            If colData.Count = 0 Then Return Nothing
            Dim ZWData As clsZWSceneData
            Dim I As Integer

            For I = 0 To colData.Count - 1
                ZWData = CType(colData(I), clsZWSceneData)
                If Not ZWData Is Nothing Then
                    If ZWData.NodeID = NodeID Then Return ZWData
                End If
            Next

            Return Nothing
        End Get
        Set(ByVal Value As clsZWSceneData)
            ' Each guard leaves the scene unchanged without raising an error, so a rejected write
            ' is silent.
            If Value Is Nothing Then Exit Property
            If ZW_Constants.InvalidNode(Value.NodeID) Then Exit Property  'The Value.Node ID should not be invalid
            If ZW_Constants.InvalidNode(NodeID) Then Exit Property   'The passed NodeID value should not be invalid

            Dim ZWData As clsZWSceneData
            Dim I As Integer

            'Delete any record matching the NodeID
            For I = 0 To colData.Count - 1
                ZWData = CType(colData(I), clsZWSceneData)
                If Not ZWData Is Nothing Then
                    If ZWData.NodeID = NodeID Then
                        ' Only the first match is removed, and the new value is appended at the
                        ' end, so the record's position in the list and in the saved string
                        ' changes.
                        colData.RemoveAt(I)
                        ZWData = Nothing
                        Exit For
                    End If
                End If
            Next
            'Add the data
            colData.Add(Value)
        End Set
    End Property
    ''' <summary>
    ''' Counts every stored record.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return colData.Count
        End Get
    End Property
    Public Sub Clear()
        colData.Clear()
    End Sub
    Public Sub New()
    End Sub
End Class
#Region " Scheduler AspireControl COM use "
''' <summary>
''' COM-visible holder for the last received value; its fixed ClassId, InterfaceId and EventsId keep
''' COM clients bound to the same identity.
''' </summary>
<Microsoft.VisualBasic.ComClass(clsLastVR.ClassId, clsLastVR.InterfaceId, clsLastVR.EventsId)> Public Class clsLastVR
    Public Const ClassId As String = "80345cb8-4529-4930-9969-858c7273fb56"
    Public Const InterfaceId As String = "1c63a554-18c1-4f76-9680-02580147b751"
    Public Const EventsId As String = "ea613c80-c7c7-4abc-b62f-050b2d4f4329"
    ''' <summary>
    ''' Friend fields let code in this assembly fill the values, while COM clients see only the
    ''' read-only properties below.
    ''' </summary>
    Friend mvarRaw As String = ""  'Last Raw Value
    Friend mvarParsed As String = ""   'Last Parsed Value
    Friend mvarHost As String = "" '"ComputerName/IPAddress"
    Friend mvarInstance As String = "" '"AspireRF/Instance
    ''' <summary>
    ''' Stays -1 until code in this assembly assigns an ID.
    ''' </summary>
    Friend mvarID As Integer = -1 '"ComputerName/IPAddress/AspireRF/Instance
    ''' <summary>
    ''' Starts at Date's default value until a time is assigned.
    ''' </summary>
    Friend mvarTime As New Date
    Public ReadOnly Property Raw() As String
        Get
            Return mvarRaw
        End Get
    End Property
    Public ReadOnly Property Parsed() As String
        Get
            Return mvarParsed
        End Get
    End Property
    Public ReadOnly Property Host() As String
        Get
            Return mvarHost
        End Get
    End Property
    Public ReadOnly Property Instance() As String
        Get
            Return mvarInstance
        End Get
    End Property
    Public ReadOnly Property VRTime() As Date
        Get
            Return mvarTime
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return mvarID
        End Get
    End Property
End Class

#If False Then ' Out of the build: HomeSeerAPI.CAPI.CAPIControl and HomeSeerAPI.CAPI.CAPIStatus (Api/LegacyCAPI.vb) are the copies in use; clients see one type under each name.
'In 2.1 renamed clsCAPI_Control to CAPIControl
<Microsoft.VisualBasic.ComClass(CAPIControl.ClassId, CAPIControl.InterfaceId, CAPIControl.EventsId)> Public Class CAPIControl
    Inherits System.MarshalByRefObject
    Public Const ClassId As String = "dfc205a9-8df3-4ff5-a09c-119bd5d35269"
    Public Const InterfaceId As String = "0ef915d6-84e6-408c-86af-18c6e72d7258"
    Public Const EventsId As String = "4bc6125f-d2ff-4052-a8e9-f11b9ec50e3e"
    ''' <summary>
    ''' The numbering skips 5 and 6.
    ''' </summary>
    Enum CAPIControlType
        Status = 1
        Values = 2
        Button = 3
        IRButton = 4
        ThermMode = 7
        ThermFan = 8
        ThermSetpoint = 9
    End Enum
    Friend mvarControlLabel As String = ""
    Public ReadOnly Property Label() As String
        Get
            Return mvarControlLabel
        End Get
    End Property
    ''' <summary>
    ''' Starts at -1, which matches no member of CAPIControlType, until code in this assembly sets a
    ''' type.
    ''' </summary>
    Friend mvarControlType As CAPIControlType = CType(-1, CAPIControlType)
    Public ReadOnly Property ControlType() As CAPIControlType
        Get
            Return mvarControlType
        End Get
    End Property
    Friend mvarControlValue As Object
    Public ReadOnly Property ControlValue() As Object
        Get
            Return mvarControlValue
        End Get
    End Property
    Friend mvarControlData As Object
    Public ReadOnly Property ControlData() As Object
        Get
            Return mvarControlData
        End Get
    End Property
End Class

'In 2.1 renamed clsCAPIStatus to CAPIStatus
<Microsoft.VisualBasic.ComClass(CAPIStatus.ClassId, CAPIStatus.InterfaceId, CAPIStatus.EventsId)> Public Class CAPIStatus
    Inherits System.MarshalByRefObject
    Public Const ClassId As String = "f323bcb8-e31f-471a-94c0-e9a97615b050"
    Public Const InterfaceId As String = "8b5a9710-d5a9-479e-b571-d93dca073c88"
    Public Const EventsId As String = "8a12a911-fe77-4713-bba0-1058dde2b22c"
    Friend mvarStatus As String = ""
    Public ReadOnly Property Status() As String
        Get
            Return mvarStatus
        End Get
    End Property
    Friend mvarImageFile As String = ""
    Public ReadOnly Property ImageFile() As String
        Get
            Return mvarImageFile
        End Get
    End Property
End Class
#End If
#End Region
''' <summary>
''' Plain property bag: each property reads or writes its backing field without checks, and the
''' String fields start as Nothing.
''' </summary>
Friend Class TVTimer
    Private mvarTotalTime As Short
    Private mvarDayTime As Short
    Private mvarUsedTime As Short
    Private mvarPassHouse As String
    Private mvarPassDev1 As String
    Private mvarPassDev2 As String
    Private mvarPassDev3 As String
    Private mvarPassDev4 As String
    Private mvarModHouse As String
    Private mvarModDev As String
    Private mvarUserName As String
    Private mvarstatus As Short
    Private mvarUsedDayTime As Short
    Private mvarDayTimerDate As Date
    Private mvarTimeType As Short
    Private mvarNoLimit As Boolean
    Private mvarpwcount As Short
    Public Property pwcount() As Short
        Get
            Return mvarpwcount
        End Get
        Set(ByVal Value As Short)
            mvarpwcount = Value
        End Set
    End Property
    Public Property NoLimit() As Boolean
        Get
            Return mvarNoLimit
        End Get
        Set(ByVal Value As Boolean)
            mvarNoLimit = Value
        End Set
    End Property
    Public Property TimeType() As Short
        Get
            Return mvarTimeType
        End Get
        Set(ByVal Value As Short)
            mvarTimeType = Value
        End Set
    End Property
    Public Property DayTimerDate() As Date
        Get
            Return mvarDayTimerDate
        End Get
        Set(ByVal Value As Date)
            mvarDayTimerDate = Value
        End Set
    End Property
    Public Property UsedDayTime() As Short
        Get
            Return mvarUsedDayTime
        End Get
        Set(ByVal Value As Short)
            mvarUsedDayTime = Value
        End Set
    End Property
    Public Property status() As Short
        Get
            Return mvarstatus
        End Get
        Set(ByVal Value As Short)
            mvarstatus = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return mvarUserName
        End Get
        Set(ByVal Value As String)
            mvarUserName = Value
        End Set
    End Property
    Public Property ModDev() As String
        Get
            Return mvarModDev
        End Get
        Set(ByVal Value As String)
            mvarModDev = Value
        End Set
    End Property
    Public Property ModHouse() As String
        Get
            Return mvarModHouse
        End Get
        Set(ByVal Value As String)
            mvarModHouse = Value
        End Set
    End Property
    Public Property PassDev4() As String
        Get
            Return mvarPassDev4
        End Get
        Set(ByVal Value As String)
            mvarPassDev4 = Value
        End Set
    End Property
    Public Property PassDev3() As String
        Get
            Return mvarPassDev3
        End Get
        Set(ByVal Value As String)
            mvarPassDev3 = Value
        End Set
    End Property
    Public Property PassDev2() As String
        Get
            Return mvarPassDev2
        End Get
        Set(ByVal Value As String)
            mvarPassDev2 = Value
        End Set
    End Property
    Public Property PassDev1() As String
        Get
            Return mvarPassDev1
        End Get
        Set(ByVal Value As String)
            mvarPassDev1 = Value
        End Set
    End Property
    Public Property PassHouse() As String
        Get
            Return mvarPassHouse
        End Get
        Set(ByVal Value As String)
            mvarPassHouse = Value
        End Set
    End Property
    Public Property UsedTime() As Short
        Get
            Return mvarUsedTime
        End Get
        Set(ByVal Value As Short)
            mvarUsedTime = Value
        End Set
    End Property
    Public Property DayTime() As Short
        Get
            Return mvarDayTime
        End Get
        Set(ByVal Value As Short)
            mvarDayTime = Value
        End Set
    End Property
    Public Property TotalTime() As Short
        Get
            Return mvarTotalTime
        End Get
        Set(ByVal Value As Short)
            mvarTotalTime = Value
        End Set
    End Property
End Class
