'=====================================================================================================================
Public Class SendToAlexa
    Public Sub Main(ByVal Parms As Object)
        Dim aString(10) As String
        aString(0) = ""     'initializes the variable
        If Parms.ToString.Contains("|") Then
            aString = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            aString(0) = Parms.ToString
        End If

        Dim AccessCode As String = "YOUR_NOTIFYME_ACCESS_CODE"
        ' Only the first pipe-separated field is announced; any later fields are ignored.
        Dim NotifyText As String = aString(0)
        Dim notifyMEDomain As String = "https://api.notifymyecho.com"
        ' The text is percent-encoded so spaces, ampersands and the like stay inside the
        ' notification parameter.
        Dim notifyMEURL As String = "/v1/NotifyMe?notification=" & System.Uri.EscapeDataString(NotifyText) & "&accessCode=" & AccessCode
        ' The request goes over HTTPS on port 443, and the service's reply is logged as-is.
        Dim notifyMEResult As String = hs.GetURL(notifyMEDomain, notifyMEURL, True, 443, False)
        hs.WriteLog("SendToAlexa", notifyMEResult)
    End Sub
End Class
'=====================================================================================================================
