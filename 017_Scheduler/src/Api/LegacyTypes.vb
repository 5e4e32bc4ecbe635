Imports System.Collections.Generic

Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' Holds DeviceTypeInfo, the kind of a device (its API, type and sub type).
    ''' </summary>
    Partial Public Class DeviceTypeInfo_m

        <Serializable()>
        Public Class DeviceTypeInfo

            ''' <summary>
            ''' The API a device belongs to.
            ''' </summary>
            <Serializable()>
            Public Enum eDeviceAPI
                No_API = 0
                Plug_In = 1
                Thermostat = 2
                Media = 3
                Security = 4
                Energy = 5
            End Enum

            ''' <summary>
            ''' The types of an energy device (Device_Type of an Energy device).
            ''' </summary>
            <Serializable()>
            Public Enum eDeviceType_Energy
                Power = 1
                kWh = 2
                kWh_Cost = 3
                Gas_kWh = 4
            End Enum

            Public Device_API As eDeviceAPI = eDeviceAPI.No_API
            Public Device_Type As Integer
            Public Device_SubType As Integer
            ''' <summary>
            ''' A text for the sub type, set by whoever sets the sub type.
            ''' </summary>
            Public Device_SubType_Description As String = ""

            Public ReadOnly Property Device_API_Description() As String
                Get
                    Return Device_API.ToString.Replace("_", " ")
                End Get
            End Property

            ''' <summary>
            ''' The type by name where the API names its types (energy), else its number.
            ''' </summary>
            Public ReadOnly Property Device_Type_Description() As String
                Get
                    If Device_API = eDeviceAPI.Energy AndAlso [Enum].IsDefined(GetType(eDeviceType_Energy), Device_Type) Then
                        Return CType(Device_Type, eDeviceType_Energy).ToString.Replace("_", " ")
                    End If
                    Return "Type " & Device_Type.ToString
                End Get
            End Property

        End Class

    End Class

    ''' <summary>
    ''' The data a plug-in keeps with a device: values by name and values without a name.
    ''' </summary>
    Partial Public Class PlugExtraData

        <Serializable()>
        Public Class clsPlugExtraData

            Private ReadOnly mNamed As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Private ReadOnly mUnNamed As New List(Of Object)

            Public ReadOnly Property NamedCount() As Integer
                Get
                    SyncLock mNamed
                        Return mNamed.Count
                    End SyncLock
                End Get
            End Property

            Public ReadOnly Property UnNamedCount() As Integer
                Get
                    SyncLock mUnNamed
                        Return mUnNamed.Count
                    End SyncLock
                End Get
            End Property

            ''' <summary>
            ''' Adds a value under a name; False when the name is empty or already used.
            ''' </summary>
            Public Function AddNamed(ByVal Key As String, ByVal Obj As Object) As Boolean
                If String.IsNullOrEmpty(Key) Then Return False
                SyncLock mNamed
                    If mNamed.ContainsKey(Key) Then Return False
                    mNamed.Add(Key, Obj)
                End SyncLock
                Return True
            End Function

            ''' <summary>
            ''' The value stored under the name, or Nothing.
            ''' </summary>
            Public Function GetNamed(ByVal Key As String) As Object
                If String.IsNullOrEmpty(Key) Then Return Nothing
                SyncLock mNamed
                    Dim o As Object = Nothing
                    If mNamed.TryGetValue(Key, o) Then Return o
                End SyncLock
                Return Nothing
            End Function

            ''' <summary>
            ''' The names in use, or Nothing when there are none.
            ''' </summary>
            Public Function GetNamedKeys() As String()
                SyncLock mNamed
                    If mNamed.Count = 0 Then Return Nothing
                    Return New List(Of String)(mNamed.Keys).ToArray
                End SyncLock
            End Function

            Public Function AddUnNamed(ByVal Obj As Object) As Boolean
                SyncLock mUnNamed
                    mUnNamed.Add(Obj)
                End SyncLock
                Return True
            End Function

            ''' <summary>
            ''' The values without a name in the order they were added, or Nothing when there are none.
            ''' </summary>
            Public Function GetAllUnNamed() As Object()
                SyncLock mUnNamed
                    If mUnNamed.Count = 0 Then Return Nothing
                    Return mUnNamed.ToArray
                End SyncLock
            End Function

            ''' <summary>
            ''' Removes all named values; True when there were any.
            ''' </summary>
            Public Function ClearAllNamed(ByVal Confirm As Boolean) As Boolean
                If Not Confirm Then Return False
                SyncLock mNamed
                    Dim had As Boolean = mNamed.Count > 0
                    mNamed.Clear()
                    Return had
                End SyncLock
            End Function

            ''' <summary>
            ''' Removes all values without a name; True when there were any.
            ''' </summary>
            Public Function ClearAllUnNamed(ByVal Confirm As Boolean) As Boolean
                If Not Confirm Then Return False
                SyncLock mUnNamed
                    Dim had As Boolean = mUnNamed.Count > 0
                    mUnNamed.Clear()
                    Return had
                End SyncLock
            End Function

        End Class

    End Class


    ''' <summary>
    ''' A connected speaker client: where it is, its callback interface and its voice recognition.
    ''' </summary>
    <Serializable()>
    Public Class RemoteHost
        Public uri As String = ""
        Public hostname As String = ""
        Public instance As String = ""
        <NonSerialized()> Public client As IFromSpeaker
        Public clientID As Long
        <NonSerialized()> Public vr As Global.Scheduler.clsVR
        Public ipaddr As String = ""
        Public SpeakingCount As Integer
        Public LastBusyCheck As DateTime
        Public valid As Boolean
        ''' <summary>
        ''' A per-host object that callers can use with SyncLock.
        ''' </summary>
        <NonSerialized()> Public Lock As New Object
    End Class

    ''' <summary>
    ''' A page (link) that a plug-in registers with the web server.
    ''' </summary>
    <Serializable()>
    Public Class WebPageDesc
        Public link As String = ""
        Public linktext As String = ""
        Public page_title As String = ""
        Public plugInName As String = ""
        Public plugInInstance As String = ""
        Public PluginID As String = ""
        Public IsJUI As Boolean
        Public JUIPageType As Integer
    End Class

    ''' <summary>
    ''' The triggers of one trigger group of an event.
    ''' </summary>
    <Serializable()>
    Public Structure strEventTriggerGroupData
        Public GroupNumber As Integer
        Public Triggers As String()
    End Structure

    ''' <summary>
    ''' What IHSApplication.Event_Info returns about an event.
    ''' </summary>
    <Serializable()>
    Public Structure strEventData
        Public Event_Name As String
        Public Event_Ref As Integer
        Public Event_Type As String
        Public GroupName As String
        Public GroupID As Integer
        Public UserNote As String
        Public Last_Triggered As Date
        Public Retrigger_Delay As TimeSpan
        Public Flag_Delayed_Event As Boolean
        Public Flag_Delete_After_Trigger As Boolean
        Public Flag_Do_Not_Log As Boolean
        Public Flag_Enabled As Boolean
        Public Flag_Include_in_Powerfail As Boolean
        Public Flag_Priority_Event As Boolean
        Public Flag_Security As Boolean
        Public Action_Count As Integer
        Public Actions As String()
        Public Trigger_Count As Integer
        Public Trigger_Group_Count As Integer
        Public Trigger_Groups As strEventTriggerGroupData()
    End Structure

    ''' <summary>
    ''' What IHSApplication.Event_Group_Info returns about an event group.
    ''' </summary>
    <Serializable()>
    Public Structure strEventGroupData
        Public GroupName As String
        Public GroupID As Integer
        Public Global_Actions_Count As Integer
        Public Global_Actions As String()
        Public Global_Conditions_Count As Integer
        Public Global_Conditions As String()
    End Structure

    ''' <summary>
    ''' An event as the legacy API names it; the core's event class stands for it.
    ''' </summary>
    Public Interface [Event]
    End Interface

    ''' <summary>
    ''' Decrypts text that was encrypted with AES under a key text: the key is the SHA-256 of the
    ''' key text, and the base64 data holds the 16-byte IV followed by the cipher text (CBC,
    ''' PKCS7 padding).
    ''' </summary>
    Public Class AES

        Private ReadOnly mKey As Byte()

        Public Sub New(ByVal KeyText As String)
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                mKey = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(KeyText, "")))
            End Using
        End Sub

        ''' <summary>
        ''' The plain text, or "" when the data is empty or cannot be decrypted with this key.
        ''' </summary>
        Public Function DecryptFromBase64(ByVal Data As String) As String
            If String.IsNullOrEmpty(Data) Then Return ""
            Try
                Dim raw As Byte() = Convert.FromBase64String(Data)
                If raw.Length <= 16 Then Return ""
                Dim iv(15) As Byte
                Array.Copy(raw, 0, iv, 0, 16)
                Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                    a.Key = mKey
                    a.IV = iv
                    a.Mode = System.Security.Cryptography.CipherMode.CBC
                    a.Padding = System.Security.Cryptography.PaddingMode.PKCS7
                    Using dec As System.Security.Cryptography.ICryptoTransform = a.CreateDecryptor()
                        Dim plain As Byte() = dec.TransformFinalBlock(raw, 16, raw.Length - 16)
                        Return System.Text.Encoding.UTF8.GetString(plain)
                    End Using
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class

End Namespace

Namespace Global.HomeSeerAPI.Variants
End Namespace
