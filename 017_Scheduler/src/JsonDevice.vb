' Maps a Classes.DeviceClass to and from a JSON-friendly shape using Json.NET in opt-in mode, so
' only fields tagged JsonProperty are written or read, under the listed names. The parameterized
' constructor copies each device property into a private field. Along the way it turns many empty
' strings into Nothing, and encodes the plugin extra data, VG pairs and VS pairs as Base64 text of
' their BinaryFormatter output. The parameterless constructor lets Json.NET fill the fields from
' JSON. GetDeviceClass then rebuilds a fresh DeviceClass by copying the fields back, decoding the
' three Base64 blobs and re-adding associated devices one by one.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Formatting = Newtonsoft.Json.Formatting

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
''' <summary>
''' Opt-in means any new field must carry a JsonProperty attribute, or it is left out of the JSON
''' entirely.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Friend Class JsonDevice
    <JsonProperty("addDisplayData")> Private mvarAddDisplayData As String() = Nothing
    <JsonProperty("address")> Private mvarAddress As String = Nothing
    <JsonProperty("attention")> Private mvarAttention As String = Nothing
    <JsonProperty("code")> Private mvarCode As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to enum, Date, UInteger and similar value fields gives their default value
    ''' (zero or Date.MinValue), not a null. These defaults are what a JSON payload missing the key
    ''' leaves behind.
    ''' </summary>
    <JsonProperty("relationship")> Private mvarRelationship As Enums.eRelationship = Nothing
    <JsonProperty("assDevs")> Private mvarAssDevs As List(Of Integer)
    <JsonProperty("buttons")> Private mvarbuttons As String = Nothing
    <JsonProperty("canDim")> Private mvarcan_dim As Boolean = False
    <JsonProperty("devTypeString")> Private mvardev_type_string As String = Nothing
    <JsonProperty("devType")> Private mvarDeviceType As DeviceTypeInfo_m.DeviceTypeInfo = Nothing
    <JsonProperty("devString")> Private mvarDevString As String = Nothing
    <JsonProperty("devValue")> Private mvarDevValue As Double
    <JsonProperty("image")> Private mvarImage As String = Nothing
    <JsonProperty("imageLarge")> Private mvarImageLarge As String = Nothing
    <JsonProperty("interface")> Private mvarinterface As String = Nothing
    <JsonProperty("interfaceInstance")> Private mvarInterfaceInstance As String = Nothing
    <JsonProperty("lastChange")> Private mvarLastChange As Date = Nothing
    <JsonProperty("location")> Private mvarlocation As String = Nothing
    <JsonProperty("location2")> Private mvarlocation2 As String = Nothing
    <JsonProperty("misc")> Private mvarmisc As UInteger = Nothing
    <JsonProperty("name")> Private mvarname As String = Nothing
    <JsonProperty("newDevString")> Private mvarNewDevString As String = Nothing
    <JsonProperty("newDevValue")> Private mvarNewDevValue As Double
    <JsonProperty("plugExtraData")> Private mvarPlugExtraData As String = Nothing
    ''' <summary>
    ''' Defaults such as -1 here, "Any" for userAccess and 3.2 for version survive only on the JSON
    ''' path when the key is absent. The DeviceClass constructor overwrites every one of them.
    ''' </summary>
    <JsonProperty("ref")> Private mvarref As Integer = -1
    <JsonProperty("scaleText")> Private mvarScaleText As String = Nothing
    <JsonProperty("sortCode")> Private mvarSortCode As String = Nothing
    <JsonProperty("sortString")> Private mvarSortString As String = Nothing
    <JsonProperty("sortTime")> Private mvarSortTime As String = Nothing
    <JsonProperty("statusSupport")> Private mvarstatus_support As Boolean
    <JsonProperty("userNote")> Private mvarUserNote As String = Nothing
    <JsonProperty("vgPairs")> Private mvarVGPairs As String = Nothing
    <JsonProperty("vsPairs")> Private mvarVSPairs As String = Nothing
    <JsonProperty("scriptName")> Private mvarScriptName As String = Nothing
    <JsonProperty("scriptFunc")> Private mvarScriptFunc As String = Nothing
    <JsonProperty("stringSelected")> Private mvarStringSelected As Object = Nothing
    <JsonProperty("invalidValue")> Private mvarInvalidValue As Boolean = False
    <JsonProperty("userAccess")> Private mvarUserAccess As String = "Any"
    <JsonProperty("linkedDevice")> Private mvarLinkedDevice As Integer
    <JsonProperty("voiceCommand")> Private mvarVoiceCommand As String = Nothing
    <JsonProperty("version")> Private mvarVersion As Double = 3.2
    <JsonProperty("ButtonScripts")> Private mvarButtonScripts As Hashtable
    <JsonProperty("DisplayType")> Private mvarDisplayType As Classes.Model.Devices.PriorityDisplayType
    <JsonProperty("DisplayIndex")> Private mvarDisplayIndex As Integer

    Friend Sub New(dc As Classes.DeviceClass)
        mvarAddDisplayData = dc.HSAdditionalDisplayData
        ' Empty strings are stored as Nothing so they serialize as null. GetDeviceClass copies
        ' them back unchanged, so a device that had "" gets Nothing after a round trip. The
        ' address is read from HSmvarAddress but written back through HSAddress.
        mvarAddress = If(dc.HSmvarAddress = "", Nothing, dc.HSmvarAddress)
        mvarAttention = If(dc.HSAttention = "", Nothing, dc.HSAttention)
        mvarCode = If(dc.HSCode = "", Nothing, dc.HSCode)
        mvarRelationship = dc.HSRelationship
        ' If HSAssociatedDevices is Nothing, the null-conditional Length test yields Nothing,
        ' which If treats as False, and ToList is skipped too, giving Nothing. An empty array also
        ' gives Nothing, so only a non-empty array becomes a list; for example, {5, 9} becomes a
        ' List holding 5 and 9.
        mvarAssDevs = If(dc.HSAssociatedDevices?.Length = 0, Nothing, dc.HSAssociatedDevices?.ToList())
        mvarbuttons = If(dc.HSButtons = "", Nothing, dc.HSButtons)
        mvarcan_dim = dc.HSCan_Dim
        mvardev_type_string = If(dc.HSDevice_Type_String = "", Nothing, dc.HSDevice_Type_String)
        mvarDeviceType = dc.HSDeviceType
        mvarDevString = If(dc.HSdevString = "", Nothing, dc.HSdevString)
        mvarDevValue = dc.HSdevValue
        mvarImage = If(dc.HSImage = "", Nothing, dc.HSImage)
        mvarImageLarge = If(dc.HSImageLarge = "", Nothing, dc.HSImageLarge)
        mvarinterface = If(dc.HSInterface = "", Nothing, dc.HSInterface)
        mvarInterfaceInstance = If(dc.HSInterfaceInstance = "", Nothing, dc.HSInterfaceInstance)
        mvarLastChange = dc.HSLast_Change
        ' Location, location2 and name skip the empty-to-Nothing mapping, so "" stays "" through a
        ' round trip.
        mvarlocation = dc.HSLocation
        mvarlocation2 = dc.HSLocation2
        mvarmisc = dc.Misc
        mvarname = dc.HSName
        mvarNewDevString = If(dc.NewDevString = "", Nothing, dc.NewDevString)
        mvarNewDevValue = dc.NewDevValue
        mvarref = dc.HSRef
        mvarScaleText = If(dc.HSScaleText = "", Nothing, dc.HSScaleText)
        mvarSortCode = If(dc.SortCode = "", Nothing, dc.SortCode)
        mvarSortString = If(dc.SortString = "", Nothing, dc.SortString)
        mvarSortTime = If(dc.SortTime = "", Nothing, dc.SortTime)
        mvarstatus_support = dc.HSStatus_Support
        mvarUserNote = If(dc.HSUserNote = "", Nothing, dc.HSUserNote)
        mvarScriptName = If(dc.HSScriptName = "", Nothing, dc.HSScriptName)
        mvarScriptFunc = If(dc.HSScriptFunc = "", Nothing, dc.HSScriptFunc)
        mvarStringSelected = dc.HSStringSelected
        mvarInvalidValue = dc.InvalidValue
        ' This overrides the "Any" field default, so a device with an empty access string is
        ' stored as null rather than "Any".
        mvarUserAccess = If(dc.HSUserAccess = "", Nothing, dc.HSUserAccess)
        mvarLinkedDevice = dc.HSLinkedDevice
        mvarVoiceCommand = If(dc.HSVoiceCommand = "", Nothing, dc.HSVoiceCommand)
        mvarVersion = dc.Version
        mvarButtonScripts = dc.ButtonScripts
        mvarDisplayType = dc.DisplayType
        mvarDisplayIndex = dc.DisplayIndex
        Dim binary As Byte()
        ' Each of the three blobs gets its own formatter and stream. The bytes of the whole object
        ' graph are Base64-encoded so they fit in a JSON string property.
        Dim formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            formatter.Serialize(stream, dc.HSPlugExtraData)
            binary = stream.ToArray()
        End Using
        mvarPlugExtraData = Convert.ToBase64String(binary)
        formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            formatter.Serialize(stream, dc.VGPairs)
            binary = stream.ToArray()
        End Using
        mvarVGPairs = Convert.ToBase64String(binary)
        formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            formatter.Serialize(stream, dc.VSPairs)
            binary = stream.ToArray()
        End Using
        mvarVSPairs = Convert.ToBase64String(binary)
    End Sub

    ''' <summary>
    ''' Json.NET uses this non-public parameterless constructor. Field initializers run first, and
    ''' then only the keys present in the JSON overwrite them.
    ''' </summary>
    <JsonConstructor>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new DeviceClass on each call and leaves the JsonDevice itself unchanged.
    ''' </summary>
    Friend Function GetDeviceClass() As Classes.DeviceClass
        Dim dc As New Classes.DeviceClass()
        dc.HSAdditionalDisplayData = mvarAddDisplayData
        dc.HSAddress = mvarAddress
        dc.HSAttention = mvarAttention
        dc.HSCode = mvarCode
        dc.HSRelationship = mvarRelationship
        dc.HSButtons = mvarbuttons
        dc.HSCan_Dim = mvarcan_dim
        dc.HSDevice_Type_String = mvardev_type_string
        dc.HSDeviceType = mvarDeviceType
        dc.HSdevString = mvarDevString
        dc.HSdevValue = mvarDevValue
        dc.HSImage = mvarImage
        dc.HSImageLarge = mvarImageLarge
        dc.HSInterface = mvarinterface
        dc.HSInterfaceInstance = mvarInterfaceInstance
        dc.HSLast_Change = mvarLastChange
        dc.HSLocation = mvarlocation
        dc.HSLocation2 = mvarlocation2
        dc.Misc = mvarmisc
        dc.HSName = mvarname
        dc.NewDevString = mvarNewDevString
        dc.NewDevValue = mvarNewDevValue
        dc.HSRef = mvarref
        dc.HSScaleText = mvarScaleText
        dc.SortCode = mvarSortCode
        dc.SortString = mvarSortString
        dc.SortTime = mvarSortTime
        dc.HSStatus_Support = mvarstatus_support
        dc.HSUserNote = mvarUserNote
        dc.HSScriptName = mvarScriptName
        dc.HSScriptFunc = mvarScriptFunc
        dc.HSStringSelected = mvarStringSelected
        dc.InvalidValue = mvarInvalidValue
        dc.HSUserAccess = mvarUserAccess
        dc.HSLinkedDevice = mvarLinkedDevice
        dc.HSVoiceCommand = mvarVoiceCommand
        dc.Version = mvarVersion
        dc.ButtonScripts = mvarButtonScripts
        dc.DisplayIndex = mvarDisplayIndex
        dc.DisplayType = mvarDisplayType

        Dim bytePlugExtraData As Byte()
        Dim bytevgpairs As Byte()
        Dim bytevspairs As Byte()
        Dim formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            ' Requires the field to hold valid Base64, because Convert.FromBase64String throws on
            ' Nothing or malformed text. A JSON object lacking plugExtraData, vgPairs or vsPairs
            ' therefore cannot be turned back into a device.
            bytePlugExtraData = Convert.FromBase64String(mvarPlugExtraData)
            stream.Write(bytePlugExtraData, 0, bytePlugExtraData.Length)
            ' Write leaves the position at the end of the buffer. Rewinding to 0 is needed, or
            ' Deserialize would start reading at the end and fail.
            stream.Seek(0, SeekOrigin.Begin)
            ' TryCast yields Nothing rather than throwing when the deserialized object is of
            ' another type.
            dc.HSPlugExtraData = TryCast(formatter.Deserialize(stream), PlugExtraData.clsPlugExtraData)
        End Using
        formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            bytevgpairs = Convert.FromBase64String(mvarVGPairs)
            stream.Write(bytevgpairs, 0, bytevgpairs.Length)
            stream.Seek(0, SeekOrigin.Begin)
            dc.VGPairs = TryCast(formatter.Deserialize(stream), Classes.clsVGPairs)
        End Using
        formatter = New BinaryFormatter()
        Using stream = New MemoryStream()
            bytevspairs = Convert.FromBase64String(mvarVSPairs)
            stream.Write(bytevspairs, 0, bytevspairs.Length)
            stream.Seek(0, SeekOrigin.Begin)
            dc.VSPairs = TryCast(formatter.Deserialize(stream), Classes.clsVSPairs)
        End Using

        ' Associated devices go through HSAssociatedDevice_Add rather than a bulk assignment. A
        ' Nothing or empty list adds none, and both branches return the same dc.
        If mvarAssDevs Is Nothing OrElse mvarAssDevs.Count = 0 Then
            Return dc
        Else
            For Each item In mvarAssDevs
                dc.HSAssociatedDevice_Add(item)
            Next
            Return dc
        End If
    End Function

End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
