Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The members that the plug-in SDK controller calls on this class (hsapplication.ControllerMethods,
''' hsapplication.vb, .FeatureUpdates, .StatusEnergy) and that the other pieces do not hold: the speaker and media state of
''' a host, the speaker instances and volume, the edition and licence state, the operating system,
''' removing an interface's devices, and adding a device action to an event from a legacy control
''' record.
''' </summary>
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService

#Region "Speaker and media state"

    ''' <summary>
    ''' True while the speaker client on host (all clients for "") is speaking. The speech object
    ''' checks a client that has been busy for a while with the client itself.
    ''' </summary>
    Public Function IsSpeakerBusy(ByVal host As String) As Boolean
        If gSpeech Is Nothing OrElse gSpeech.REMSpeech Is Nothing Then Return False
        Return gSpeech.REMSpeech.IsSpeaking(If(host, ""))
    End Function

    ''' <summary>
    ''' True while the media player of the speaker client on host is playing a file. The client
    ''' answers the media "is playing" query with a Boolean text; no client, or no answer, is False.
    ''' </summary>
    Friend Function MEDIAIsPlaying(ByVal host As String) As Boolean
        If gSpeech Is Nothing OrElse gSpeech.REMSpeech Is Nothing Then Return False
        Dim result As String = gSpeech.REMSpeech.MEDIAFunction(media_operation_values.MEDIA_OP_ISPLAYING, "", If(host, ""))
        Return String.Equals(If(result, "").Trim, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The connected speaker clients as "HOST:INSTANCE" pairs joined by commas ("" for none).
    ''' </summary>
    Public Function GetInstanceList() As String
        If gSpeech Is Nothing Then Return ""
        Return gSpeech.GetInstanceList()
    End Function

    ''' <summary>
    ''' The master volume (0 to 100) of the speaker client on host.
    ''' </summary>
    Public Function GetVolume(ByVal host As String) As Integer
        If gSpeech Is Nothing OrElse gSpeech.REMSpeech Is Nothing Then Return 0
        Return gSpeech.REMSpeech.GetVolume(If(host, ""))
    End Function

#End Region

#Region "Licence"

    ''' <summary>
    ''' The edition the licence reports.
    ''' </summary>
    Public Function GetHSEdition() As clsRegister.editions
        Return clsRegister.GetHSEdition()
    End Function

    ''' <summary>
    ''' The licence state of a product or plug-in, as the licence class reports it.
    ''' </summary>
    Friend Function GetRegistrationStatus(ByVal Product As String, Optional ByVal ShowMessage As Boolean = False, Optional ByVal Recheck As Boolean = False,
                                          Optional ByVal HSOwned As Boolean = False, Optional ByVal PluginID As String = "") As Enums.REGISTRATION_MODES
        Return clsRegister.GetRegistrationStatus(Product, ShowMessage, Recheck, HSOwned, PluginID)
    End Function

#End Region

#Region "System"

    ''' <summary>
    ''' The operating system the program runs on: 0 Windows, 1 Linux or another Unix, 2 macOS.
    ''' </summary>
    Public Function GetOSType() As Integer
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix
                Return 1
            Case PlatformID.MacOSX
                Return 2
            Case Else
                Return 0
        End Select
    End Function

#End Region

#Region "Devices"

    ''' <summary>
    ''' Removes every device and feature whose interface is IFaceName (case ignored); with an
    ''' instance given, only those of that instance. The matches are collected first and removed
    ''' afterwards, so the device list is not changed while it is walked.
    ''' </summary>
    Public Sub DeleteIODevices(ByVal IFaceName As String, ByVal Instance As String)
        If String.IsNullOrEmpty(IFaceName) Then Throw New ArgumentNullException(NameOf(IFaceName))
        If Instance Is Nothing Then Instance = ""

        Dim toRemove As New List(Of DeviceClass)
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()
        If dCE Is Nothing Then Exit Sub
        While Not dCE.Finished
            Dim dv As DeviceClass = dCE.GetNext
            If dv Is Nothing Then Continue While
            If Not String.Equals(dv.HSInterface, IFaceName, StringComparison.OrdinalIgnoreCase) Then Continue While
            If Instance <> "" AndAlso Not String.Equals(dv.HSInterfaceInstance, Instance, StringComparison.OrdinalIgnoreCase) Then Continue While
            toRemove.Add(dv)
        End While

        For Each dv As DeviceClass In toRemove
            RemoveDeviceFromHomeSeer(dv)
        Next
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Adds a "control a device" action to the event evRef that sets the device CC.Ref with the
    ''' control's value (and its label, and its text for a text control), after the event's other
    ''' actions, and saves the event. Returns the event's reference as text, or a text starting
    ''' with "Error" when the event or the device does not exist.
    ''' </summary>
    Public Function AddDeviceActionToEvent(ByVal evRef As Integer, ByVal CC As CAPI.CAPIControl) As String
        If CC Is Nothing Then Return "Error, no control was given"

        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return "Error, there is no event with the reference " & evRef.ToString

        Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(CC.Ref)
        If dv Is Nothing Then Return "Error, there is no device with the reference " & CC.Ref.ToString

        Dim da As New EvACT_DEVICE.clsDevAction
        da.dvRef = CC.Ref
        da.ControlValue = CC.ControlValue
        da.ControlLabel = CC.Label
        da.dvString = CC.ControlString

        Dim act As New EvACT_DEVICE
        act.DVAdd(da)
        act.evRef = ev.evRef
        ' A negative order appends the action after the event's current actions.
        act.Action_Order = -1
        ev.Actions.Add(act)

        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
        Return ev.evRef.ToString
    End Function

#End Region

End Class
