' Stand-in for the USB phone-line box's driver (the box sits between the telephone line and a local
' handset). Besides the line (PhoneLineDriver) it drives the local handset through w2c: raw box
' commands (ring on/off times, ring, stop) and caller id sent to the handset.
Public Class hiphone
    Inherits PhoneLineDriver

    Public ReadOnly w2c As HiPhoneHandset

    Public Sub New()
        MyBase.New("hiphone")
        w2c = New HiPhoneHandset(Me)
    End Sub

    Friend Sub ReportHandset(ByVal text As String)
        Report(text)
    End Sub
End Class

''' <summary>The box's local-handset command channel (reported over the control port).</summary>
Public Class HiPhoneHandset
    Private ReadOnly mBox As hiphone

    Friend Sub New(ByVal box As hiphone)
        mBox = box
    End Sub

    ''' <summary>Sends a raw command to the box. Returns 0.</summary>
    Public Function SendCommand(ByVal command As Integer, ByVal data As Integer) As Integer
        mBox.ReportHandset("W2C " & command.ToString & " " & data.ToString)
        Return 0
    End Function

    ''' <summary>Sends caller id (on hook) to the local handset. Returns 0.</summary>
    Public Function send_cid_info(ByVal name As String, ByVal number As String) As Integer
        mBox.ReportHandset("LOCALCID " & name & "|" & number)
        Return 0
    End Function
End Class
