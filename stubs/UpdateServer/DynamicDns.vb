' Stand-in for the dynamic-DNS service and the "what is my address" service that the program's
' dynamic-DNS update uses: GET /nic/update?hostname=<name>&myip=<address> with basic authentication
' answers in the service's words: "good <address>" when the name gets a new address, "nochg <address>"
' when it has it already, "badauth" for an unknown account or a wrong password, "notfqdn" without a
' name. An account named by a licence ID (user MYDDNS<licence>) is refused ("badauth"): the stand-in
' confirms no licence. Only the accounts the caller adds (Accounts) are known. GET / or /checkip
' answers "Current IP Address: <WanAddress>".
Option Strict On

Imports System.Net
Imports System.Text

Partial Public Class UpdateServer

    ''' <summary>The accounts of the dynamic-DNS service: user name and password.</summary>
    Public ReadOnly Property Accounts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The addresses the names have now.</summary>
    Public ReadOnly Property Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The address the check-IP answer gives.</summary>
    Public Property WanAddress As String = "203.0.113.10"

    Private Function AnswerDynamicDns(ByVal ctx As HttpListenerContext, ByVal path As String) As Boolean
        Dim lower As String = path.ToLowerInvariant
        If lower = "/" OrElse lower = "/checkip" Then
            AnswerText(ctx, 200, "<html><head><title>Current IP Check</title></head><body>Current IP Address: " & WanAddress & "</body></html>")
            Return True
        End If
        If lower <> "/nic/update" Then Return False

        Dim auth As String = ctx.Request.Headers("Authorization")
        If auth Is Nothing OrElse Not auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""Dynamic DNS""")
            AnswerText(ctx, 401, "badauth")
            Return True
        End If
        Dim userPass As String = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim))
        Dim colon As Integer = userPass.IndexOf(":"c)
        Dim user As String = If(colon < 0, userPass, userPass.Substring(0, colon))
        Dim pass As String = If(colon < 0, "", userPass.Substring(colon + 1))
        Dim known As String = Nothing
        If user.StartsWith("MYDDNS", StringComparison.OrdinalIgnoreCase) OrElse Not Accounts.TryGetValue(user, known) OrElse known <> pass Then
            AnswerText(ctx, 200, "badauth")
            Return True
        End If

        Dim host As String = ctx.Request.QueryString("hostname")
        Dim ip As String = ctx.Request.QueryString("myip")
        If String.IsNullOrEmpty(host) Then
            AnswerText(ctx, 200, "notfqdn")
            Return True
        End If
        If String.IsNullOrEmpty(ip) Then ip = ctx.Request.RemoteEndPoint.Address.ToString
        Dim now As String = Nothing
        SyncLock Names
            If Names.TryGetValue(host, now) AndAlso now = ip Then
                AnswerText(ctx, 200, "nochg " & ip)
            Else
                Names(host) = ip
                AnswerText(ctx, 200, "good " & ip)
            End If
        End SyncLock
        Return True
    End Function

End Class
