Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Fetches a URL for the API (hs.URLAction) and for the updater's remote lists, waiting at most
''' gRemoteTimeout seconds. The answer is the body of the response. A failure gives a text that
''' starts with "Unable to connect" (no connection to the host) or "Error" (with the reason, e.g.
''' "(404) Not Found" or "timed out"), which is what the updater looks for.
''' </summary>
Public Class hswebrequest

    ''' <summary>
    ''' url: the http or https address. action: the method (GET when empty). data: the body that
    ''' a method other than GET and HEAD sends (UTF-8; form data unless a Content-Type header is
    ''' given). headers: further header lines "Name: value", one a line. Quiet: a failure is only
    ''' returned, not also written to the log (the updater writes its own entry).
    ''' </summary>
    Public Function URLAction(ByVal url As String, ByVal action As String, ByVal data As String, ByVal headers As String, ByVal Quiet As Boolean) As String
        Dim result As String
        If url Is Nothing Then url = ""
        action = If(action, "").Trim.ToUpper
        If action = "" Then action = "GET"
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(url.Trim), HttpWebRequest)
            req.Method = action
            If gRemoteTimeout > 0 Then
                req.Timeout = gRemoteTimeout * 1000
                req.ReadWriteTimeout = gRemoteTimeout * 1000
            End If
            Dim contentType As String = ""
            If Not String.IsNullOrEmpty(headers) Then
                For Each line As String In headers.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim i As Integer = line.IndexOf(":"c)
                    If i <= 0 Then Continue For
                    Dim hname As String = line.Substring(0, i).Trim
                    Dim hvalue As String = line.Substring(i + 1).Trim
                    Select Case hname.ToLower
                        Case "content-type"
                            contentType = hvalue
                        Case "accept"
                            req.Accept = hvalue
                        Case "user-agent"
                            req.UserAgent = hvalue
                        Case "referer"
                            req.Referer = hvalue
                        Case "content-length", "host", "connection"
                            ' Set by the request itself.
                        Case Else
                            req.Headers.Set(hname, hvalue)
                    End Select
                Next
            End If
            If Not String.IsNullOrEmpty(data) AndAlso action <> "GET" AndAlso action <> "HEAD" Then
                Dim body As Byte() = Encoding.UTF8.GetBytes(data)
                req.ContentType = If(contentType = "", "application/x-www-form-urlencoded", contentType)
                req.ContentLength = body.Length
                Using rs As Stream = req.GetRequestStream()
                    rs.Write(body, 0, body.Length)
                End Using
            ElseIf contentType <> "" Then
                req.ContentType = contentType
            End If
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                result = ReadBody(resp)
            End Using
            Return result
        Catch ex As WebException
            Select Case ex.Status
                Case WebExceptionStatus.ConnectFailure, WebExceptionStatus.NameResolutionFailure, WebExceptionStatus.ProxyNameResolutionFailure
                    result = "Unable to connect to " & url & ": " & ex.Message
                Case WebExceptionStatus.Timeout
                    result = "Error: the request to " & url & " timed out."
                Case Else
                    result = "Error: " & ex.Message
            End Select
        Catch ex As Exception
            result = "Error: " & ex.Message
        End Try
        If Not Quiet Then WriteMon("Warning", "URLAction " & action & " " & url & ": " & result)
        Return result
    End Function

    ''' <summary>
    ''' The body of a response in its character set (UTF-8 when it names none or an unknown one).
    ''' </summary>
    Private Shared Function ReadBody(ByVal resp As HttpWebResponse) As String
        Dim enc As Encoding = Encoding.UTF8
        Try
            If Not String.IsNullOrEmpty(resp.CharacterSet) Then enc = Encoding.GetEncoding(resp.CharacterSet.Trim(""""c))
        Catch ex As Exception
            enc = Encoding.UTF8
        End Try
        Using sr As New StreamReader(resp.GetResponseStream(), enc)
            Return sr.ReadToEnd
        End Using
    End Function

End Class
