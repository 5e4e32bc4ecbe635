' Stand-in for the USB phone-line box's own device object (the COM object that the program's
' w2cdll wraps). Initialize opens its loopback control port (ControlPort, 0 = any free port);
' the commands given to it are reported there, and "EVENT code data text" from the port raises
' OnHiPhoneEvent with the text as the caller-id buffer.
Public Class CHiPhoneObject

    Public Enum DeviceSwitchingModeConsts
        Phone_Line = 0
        Phone_AudioStream = 1
        Line_AudioStream = 2
    End Enum

    Public Enum CallerID_MesgType
        CID_MSGTYPE_SDMF = 4
        CID_MSGTYPE_MDMF = 128
    End Enum

    Public Enum CallerID_Flags
        CID_FLAG_Normal_Message = 0
        CID_FLAG_Private = 1
        CID_FLAG_Out_Of_Area = 2
    End Enum

    Public Class HiPhoneDeviceInfo
        Public WaveInID As Integer
        Public WaveOutID As Integer
    End Class

    Public Event OnHiPhoneEvent(ByVal dwEventCode As Integer, ByVal dwEventData As Integer, ByVal pBuff As String)

    Private WithEvents mPort As New DeviceControlPort("CHiPhoneObject")
    Private mMode As DeviceSwitchingModeConsts = DeviceSwitchingModeConsts.Phone_Line

    ''' <summary>The control port to open on Initialize (0 = any free port).</summary>
    Public ControlPort As Integer
    Public ReadOnly DeviceInfo As New HiPhoneDeviceInfo
    ''' <summary>The raw caller-id bytes of the last event.</summary>
    Public m_CID_Native_Buffer As Byte() = New Byte() {}

    Public ReadOnly Property Port As DeviceControlPort
        Get
            Return mPort
        End Get
    End Property

    Public Sub Initialize()
        ControlPort = mPort.Start(ControlPort)
        mPort.Report("INITIALIZE")
    End Sub

    Public Sub Shutdown()
        mPort.Report("SHUTDOWN")
        mPort.Stop()
    End Sub

    Public Sub FlushEvents()
    End Sub

    Public Property DeviceSwitchingMode As DeviceSwitchingModeConsts
        Get
            Return mMode
        End Get
        Set(value As DeviceSwitchingModeConsts)
            mMode = value
            mPort.Report("SWITCH " & value.ToString)
        End Set
    End Property

    Public Sub GenerateCallerID(ByVal mesgType As CallerID_MesgType, ByVal name As String, ByVal number As String, ByVal flags As CallerID_Flags, ByVal onHook As Boolean)
        mPort.Report("LOCALCID " & name & "|" & number)
    End Sub

    Public Sub SetVMW(ByVal onOff As Boolean)
        mPort.Report("VMWI " & onOff.ToString)
    End Sub

    Public Sub Dial(ByVal number As String)
        mPort.Report("DIAL " & number)
    End Sub

    Public Sub Command(ByVal code As Integer, ByVal data As Integer)
        mPort.Report("COMMAND " & code.ToString & " " & data.ToString)
    End Sub

    Public Sub HangUp(ByVal mode As Integer)
        mPort.Report("HANGUP")
    End Sub

    Private Sub mPort_CommandReceived(ByVal command As String, ByVal argument As String, ByRef reply As String) Handles mPort.CommandReceived
        If command <> "EVENT" Then Return
        Dim p As String() = argument.Split(New Char() {" "c}, 3)
        Dim code, data As Integer
        If p.Length < 2 OrElse Not Integer.TryParse(p(0), code) OrElse Not Integer.TryParse(p(1), data) Then
            reply = "ERR EVENT code data [text]"
            Return
        End If
        Dim text As String = If(p.Length > 2, p(2), "")
        m_CID_Native_Buffer = System.Text.Encoding.ASCII.GetBytes(text)
        RaiseEvent OnHiPhoneEvent(code, data, text)
        reply = "OK EVENT"
    End Sub
End Class
