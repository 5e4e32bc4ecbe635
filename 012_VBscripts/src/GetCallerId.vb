' Looks up a caller name for a phone number through the OpenCNAM web API and writes the number and
' the result to the HomeSeer log. Main takes the first pipe-separated field of Parms as the
' number. GetFromOpenCNAM rejects anything not exactly 10 characters long, tries a request without
' credentials, and retries with the account query string only when the first attempt returns
' empty. SendOpenCNAM returns the response body on HTTP 200 and an empty string on every other
' outcome, logging most error codes.
Imports System
Imports System.Threading
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Class GetCallerId
    ''' <summary>
    ''' Parms with no "|" yields a single field, so the whole string is used as the number.
    ''' </summary>
    Sub Main(ByVal Parms As Object)
        'MainBrain\GetCallerId.vb

        Dim Pv As String() = Parms.ToString.Split(Convert.ToChar("|"))
        '
        HS.WriteLog("CallerId Test", "P=" & Pv(0).ToString & "  N=" & GetFromOpenCNAM(Pv(0)))
    End Sub

    Function GetFromOpenCNAM(ByVal PhoneNumber As String) As String
        '
        ' MainBrain/GetCallerID.vb
        '
        Dim sRc As String = "" ' So Far

        ' Length counts characters, not digits, so an 11-digit number with a leading 1 or a number
        ' with dashes is rejected here.
        If Not (PhoneNumber.Length = 10) Then
            HS.WriteLog("GetFromOpenCNAM", "Supplied parameter not 10 digits exactly: " & PhoneNumber.ToString)
            Return ("")
        End If
        ' there is a rate limit of 20 free requests per hour on the free account
        '
        sRc = SendOpenCNAM(PhoneNumber, False)
        ' Any empty result triggers the second, authenticated request, whether it came from a 404,
        ' a timeout or a rate limit, so a failed lookup costs two requests.
        If sRc = "" Then
            sRc = SendOpenCNAM(PhoneNumber, True)
        End If

        Return (sRc)
        '

    End Function


    Function SendOpenCNAM(ByVal sPhoneNumber As String, ByVal UseAuthentication As Boolean) As String
        Dim sRc As String = ""
        Dim data As String = ""
        '
        Dim objRequest As HttpWebRequest
        Dim objResponse As HttpWebResponse
        Dim RemoteReturnCode As Integer
        '
        '
        Dim BaseURL As String = " https://api.opencnam.com/v2/phone/"
        Dim AuthToken As String = "?account_sid=YOUR_ACCOUNT_SID&auth_token=YOUR_AUTH_TOKEN"
        '
        Dim sURL As String = BaseURL & sPhoneNumber
        ' Credentials go after the number, giving BaseURL, then for example "5555550123", then the
        ' "?account_sid=..." query.
        If UseAuthentication Then sURL = sURL & AuthToken
        '
        Try
            objRequest = System.Net.WebRequest.Create(sURL)
            objRequest.ContentType = "text/html"
            objRequest.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            objRequest.Method = "GET"
            ' Timeout is in milliseconds, so a reply slower than one second raises a WebException
            ' and falls to the generic branch below.
            objRequest.Timeout = 1000
            objRequest.AllowAutoRedirect = True
            '
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
            ' The inner Finally closes the response even when the non-200 path returns early.
            Try
                RemoteReturnCode = objResponse.StatusCode
                '
                If RemoteReturnCode = 200 Then ' Successful Download, get the data
                    data = New StreamReader(objResponse.GetResponseStream).ReadToEnd
                Else
                    Return "" ' just return failure
                End If
            Finally
                objResponse.Close()
            End Try
            '
        Catch ex As Net.WebException

            ' GetResponse throws a WebException for error statuses, so the code is found by
            ' searching the message for it in parentheses. A 404 returns empty without logging,
            ' and the logged URLs leave out the credential query.
            If ex.Message.Contains("(404)") Then
                Return ""
            ElseIf ex.Message.Contains("(401)") Then ' authorization failed due to lack of  tokens
                HS.WriteLog("SendOpenCNAM", "Authorization Failed, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(400)") Then ' invalid phone number
                HS.WriteLog("SendOpenCNAM", "Invalid Phone Number, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(403)") Then ' exceeded request limit
                HS.WriteLog("SendOpenCNAM", "Exceeded Request Limit, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(402)") Then ' Account is deliquent
                HS.WriteLog("SendOpenCNAM", "Account is Deliquent, URL: " & BaseURL & sPhoneNumber)
                Return ""
            Else
                HS.WriteLog("SendOpenCNAM", "HTTP Request Failed: " & ex.ToString)
                Return "" ' Failure
            End If
        End Try
        '
        Return (data)

    End Function

End Class
