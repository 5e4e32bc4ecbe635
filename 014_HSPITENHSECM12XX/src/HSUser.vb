' Two page classes each build a complete raw HTTP/1.0 response whose HTML head holds a zero-second
' meta refresh, sending the browser to either a chart page or a packets page. Each exposes its
' link, link text and title as public fields. A small class pairs a user name with its rights.
Imports System.Text
Class ChartPage
    Public link As String = "Chart01.aspx"
    Public linktext As String = "ECM Charts"
    Public page_title As String = "tenHsEcm12xx Charts"
    Public Function GenPage(ByRef lnk As String) As String
        Dim sBuffer As New StringBuilder
        Dim stuff As New StringBuilder
        stuff.Append("<HEAD>" & vbCrLf)
        ' A delay of 0 makes the redirect immediate.
        stuff.Append("<meta http-equiv=""refresh"" content=""0;url=tenHsEcm12xx/Chart01.aspx"">" & vbCrLf)
        stuff.Append("</HEAD>" & vbCrLf)
        sBuffer.Append("HTTP/1.0 200 OK" & vbCrLf)
        sBuffer.Append("Server: Homeseer" & vbCrLf)
        ' An Expires date in the past marks the response as already stale, so clients should not
        ' cache the redirect.
        sBuffer.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
        sBuffer.Append("Content-Type: text/html" & vbCrLf)
        sBuffer.Append("Accept-Ranges: bytes" & vbCrLf)
        ' The length counts characters, which equal bytes here only because the body is plain
        ' ASCII; the empty line ends the headers.
        sBuffer.Append("Content-Length: " & stuff.Length & vbCrLf & vbCrLf)
        sBuffer.Append(stuff.ToString)
        Return sBuffer.ToString
    End Function
End Class

Class StatsPage
    Public link As String = "tenEcmPackets.aspx"
    Public linktext As String = "ECM Packets"
    Public page_title As String = "tenHsEcm12xx Packets"
    Public Function GenPage(ByRef lnk As String) As String
        Dim sBuffer As New StringBuilder
        Dim stuff As New StringBuilder
        stuff.Append("<HEAD>" & vbCrLf)
        ' Same layout as ChartPage; only the target page differs.
        stuff.Append("<meta http-equiv=""refresh"" content=""0;url=tenHsEcm12xx/tenEcmPackets.aspx"">" & vbCrLf)
        stuff.Append("</HEAD>" & vbCrLf)
        sBuffer.Append("HTTP/1.0 200 OK" & vbCrLf)
        sBuffer.Append("Server: Homeseer" & vbCrLf)
        sBuffer.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
        sBuffer.Append("Content-Type: text/html" & vbCrLf)
        sBuffer.Append("Accept-Ranges: bytes" & vbCrLf)
        sBuffer.Append("Content-Length: " & stuff.Length & vbCrLf & vbCrLf)
        sBuffer.Append(stuff.ToString)
        Return sBuffer.ToString
    End Function
End Class
'*************************
' this class hold info about a user
'*************************
Public Class HSUser
    Public UserName As String
    Public Rights As UserRight
End Class
