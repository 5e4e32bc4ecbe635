' Sends a text message as a push to an AutoRemote endpoint. Main URL-encodes Parms and appends it
' to the send URL that carries the key. SendPush issues the GET and returns the response body.
' Main treats any body other than "OK" as a failure and logs the URL with the key masked.
Imports System
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Web
Imports Scheduler
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Class SendToTablet
    Sub Main(ByVal Parms As Object)

        Const RowKey As String = "YOUR_AUTOREMOTE_KEY"

        Const TestRowKey As String = "YOUR_TEST_AUTOREMOTE_KEY"

        Dim BaseURL As String = "https://autoremotejoaomgcd.appspot.com/sendmessage?key=" & RowKey & "&message="
        ' This assignment replaces the one above, so requests carry TestRowKey, the same key
        ' masked in the log.
        BaseURL = "https://autoremotejoaomgcd.appspot.com/sendmessage?key=" & TestRowKey & "&message="
        '
        Dim message As String = Parms.ToString
        hs.WriteLog("SendToTablet", message)
        ' EscapeDataString encodes spaces and "&", so "SpeakCall From Ann" travels as
        ' "SpeakCall%20From%20Ann" and cannot break the query string.
        Dim rc As String = SendPush(BaseURL & Uri.EscapeDataString(message))
        If rc <> "OK" Then
            hs.WriteLog("SendToTablet", "Bad RC from SendPush: " & rc)
            hs.WriteLog("SendToTablet", "URL: " & BaseURL.Replace(TestRowKey, "***") & message)
        End If

    End Sub

    Function SendPush(ByVal sURL As String) As String
        Dim rc As String = ""
        Try
            Dim objRequest As HttpWebRequest = System.Net.WebRequest.Create(sURL)
            objRequest.ContentType = "text/html"
            objRequest.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            objRequest.Method = "GET"
            ' Ten-second limit, in milliseconds.
            objRequest.Timeout = 10000
            objRequest.AllowAutoRedirect = True

            Dim objResponse As HttpWebResponse = CType(objRequest.GetResponse(),
                    HttpWebResponse)

            Try
                Dim RemoteReturnCode As Integer = objResponse.StatusCode

                If RemoteReturnCode = 200 Then ' Successful Download, get the data
                    rc = New StreamReader(objResponse.GetResponseStream).ReadToEnd
                Else ' Failure
                    ' A non-200 status gives "Grab Error", and an exception gives "", so both fail
                    ' the "OK" check in Main.
                    Return "Grab Error"
                End If
                '
            Finally
                objResponse.Close()
            End Try
            ' complete


        Catch ex As Exception
            hs.WriteLog("SendToTablet", "HTTP Request Failed: " & ex.ToString)
        End Try

        Return (rc)

    End Function

End Class
