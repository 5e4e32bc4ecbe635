' Builds and sends HTTP responses by hand over a raw socket connection, with each connection's
' data held in a StateObject and every write going through Send. TCPSendFile maps a request path
' to a file under the html folder and rejects paths outside that folder. It answers
' If-Modified-Since and Range headers for some file types and runs .html files through
' TemplateFile before sending. When anything fails, it falls back to an error page. The header
' helpers read state.returnErrorCode and state.content_type and raise state.disconnect.
' TemplateFile and TemplateFileNew write shared session, user and query values in
' Global_UtilsHS4.functions, so they run under templateLock.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Net.Sockets
Imports HomeSeerAPI
Imports System.Text
Imports Scriban
Imports System.IO

Partial Friend Class Web_Server
    ''' <summary>
    ''' Paths already reported missing by TCPSendFile; a warning is logged only the first time a
    ''' path is seen, and entries are only ever added.
    ''' </summary>
    Private errorPages As List(Of String)
    ''' <summary>
    ''' Both template functions lock on this object. SyncLock on Nothing throws, so it must hold an
    ''' object before any template call.
    ''' </summary>
    Private templateLock As Object

    ''' <summary>
    ''' Shared encoding used to URL-decode request paths, to name the charset in headers and, in
    ''' tcpsend_data, to turn the body into bytes, so the declared charset matches the bytes sent.
    ''' </summary>
    Public Shared WebEncoding As Encoding
#Region "cached files"
#End Region

    ''' <summary>
    ''' Expects the upper-cased request name that TCPSendFile passes in. EndsWith is case-sensitive
    ''' here, so lower-case input falls to the default branch. It matches by suffix with no dot
    ''' check, so "X.JS" and "XJS" both hit the JS branch. It returns complete header lines, each
    ''' ending in CRLF, ready to append. The first matching branch wins.
    ''' </summary>
    Private Function GetContentType(ByVal sRequest As String) As String
        Dim contenttype As New System.Text.StringBuilder()
        ' Image, audio and video types also get two fixed DLNA streaming headers after
        ' Content-Type; text types get only the Content-Type line.
        If sRequest.EndsWith("GIF") Then
            contenttype.Append("Content-Type: image/gif" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=GIF_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JPG") Or sRequest.EndsWith("JPEG") Then
            contenttype.Append("Content-Type: image/jpeg" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=JPEG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("PNG") Then
            contenttype.Append("Content-Type: image/png" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=PNG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SVG") Then
            contenttype.Append("Content-Type: image/svg+xml" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=PNG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("HTM") Or sRequest.EndsWith("HTML") Then
            contenttype.Append("Content-Type: text/html" & vbCrLf)
        ElseIf sRequest.EndsWith("WML") Then
            contenttype.Append("Content-Type: text/vnd.wap.wml" & vbCrLf)
        ElseIf sRequest.EndsWith("WBMP") Then
            contenttype.Append("Content-Type: image/vnd.wap.wbmp" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLC") Or sRequest.EndsWith("WSC") Then
            contenttype.Append("Content-Type: application/vnd.wap.wmlc" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLS") Or sRequest.EndsWith("WMLSCRIPT") Or sRequest.EndsWith("WS") Then
            contenttype.Append("Content-Type: text/vnd.wap.wmlscript" & vbCrLf)
        ElseIf sRequest.EndsWith("WAV") Then
            contenttype.Append("Content-Type: audio/x-wav" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SWF") Then
            contenttype.Append("Content-Type: application/x-shockwave-flash" & vbCrLf)
        ElseIf sRequest.EndsWith("SPF") Then
            contenttype.Append("Content-Type: application/futuresplash" & vbCrLf)
        ElseIf sRequest.EndsWith("CSS") Then
            contenttype.Append("Content-Type: text/css" & vbCrLf)
        ElseIf sRequest.EndsWith("MP3") Then
            contenttype.Append("Content-Type: audio/mpeg" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=MP3;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MPG") Then
            contenttype.Append("Content-Type: video/mpeg" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: :DLNA.ORG_PN=MPEG1;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("AVI") Then
            contenttype.Append("Content-Type: video/avi" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MP4") Then
            contenttype.Append("Content-Type: video/mp4" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMV") Then
            contenttype.Append("Content-Type: video/x-ms-wmv" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMVMED_BASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMA") Then
            contenttype.Append("Content-Type: audio/x-ms-wma" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMABASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("OGG") Then
            contenttype.Append("Content-Type: audio/ogg" & vbCrLf)
            contenttype.Append("contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            contenttype.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JS") Then
            contenttype.Append("Content-Type: application/javascript" & vbCrLf)
        ElseIf sRequest.EndsWith("ICO") Then
            contenttype.Append("Content-Type: image/x-ico" & vbCrLf)
        Else 'default
            ' Any name that matched no branch gets this generic Content-Type line.
            contenttype.Append("Content-Type: application/" & vbCrLf)
        End If

        Return contenttype.ToString
    End Function
    ''' <summary>
    ''' Redirects with an HTML page that holds a zero-delay meta refresh, not a 3xx status. The
    ''' status line comes from tcpsend_data, so it is 200 unless state.returnErrorCode is set.
    ''' </summary>
    Private Sub TCPSendRedirect(ByRef state As StateObject, ByRef redirect As String)
        Dim send_buf As New System.Text.StringBuilder()
        Dim html As String = ""

        On Error Resume Next
        html = "<html><head>"

        html += "<META HTTP-EQUIV=REFRESH CONTENT=""0;URL=" & redirect & """>"
        html += "</head><body></body></html>"

        tcpsend_data(state, html.ToString())
    End Sub
    ''' <summary>
    ''' Sends a whole response: the header block first, then the encoded body. Content-Length counts
    ''' encoded bytes, not characters. For example, a 3-character string with one two-byte UTF-8
    ''' character gives 4.
    ''' </summary>
    Friend Sub tcpsend_data(ByRef state As StateObject, ByRef data As String, Optional content_type As String = "text/html")
        Dim s As New System.Text.StringBuilder
        Dim errcode As String = "200 OK"
        Dim mydata_bytes() As Byte

        ' Whatever the caller stores here goes verbatim after "HTTP/1.0 ", so it must hold both
        ' code and reason, as in the "404 Not Found" that TCPSendFile sets.
        If (state.returnErrorCode <> "") Then
            errcode = state.returnErrorCode
        End If

        s.Append("HTTP/1.0 " + errcode + vbCrLf)
        s.Append("Server: HomeSeer" + vbCrLf)
        s.Append("Cache-Control: no-cache" + vbCrLf)
        s.Append("Access-Control-Allow-Origin: *" + vbCrLf)
        s.Append("Content-Type: " + content_type + "; charset=" & WebEncoding.WebName & vbCrLf)
        s.Append("Accept-Ranges: none" + vbCrLf)

        ' The body is encoded before the header is finished so that Content-Length matches the
        ' bytes actually written.
        mydata_bytes = WebEncoding.GetBytes(data)
        s.Append("Content-Length: " + mydata_bytes.Length.ToString + vbCrLf + vbCrLf)

        ' Raised once for the header-plus-body pair, the same way TCPSendFile does before its two
        ' sends.
        state.disconnect += 1
        Send(state, s.ToString())
        Send(state, mydata_bytes, mydata_bytes.Length)

    End Sub
    ''' <summary>
    ''' Sends only the status line and headers, with no Content-Length, ending in the blank line.
    ''' The body must follow through later tcp_start_send calls. Passing False raises
    ''' state.disconnect.
    ''' </summary>
    Friend Sub tcpsend_header(ByRef state As StateObject, ByRef mime_type As String)
        Dim s As New System.Text.StringBuilder
        Dim errcode As String = "200 OK"

        If (state.returnErrorCode <> "") Then
            errcode = state.returnErrorCode
        End If

        s.Append("HTTP/1.0 " + errcode + vbCrLf)
        s.Append("Server: HomeSeer" + vbCrLf)
        s.Append("Cache-Control: no-cache" + vbCrLf)
        s.Append("Access-Control-Allow-Origin: *" + vbCrLf)
        s.Append("Content-Type: " + mime_type + "; charset=" & WebEncoding.WebName & vbCrLf)
        s.Append("Accept-Ranges: none" + vbCrLf + vbCrLf)
        tcp_start_send(state, s.ToString(), False)

    End Sub
    'Push a string to the client via TCP
    Sub tcp_start_send_script(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)
        ' state.content_type works as a one-shot flag. When it is set, a header block is sent
        ' before st and the field is then cleared. For example, a first call with "text/html"
        ' sends headers plus st, and a second call sends only st.
        Dim s As New System.Text.StringBuilder
        Dim ct As String = ""
        Dim errcode As String = "200 OK"

        If (state.content_type <> "") Then
            If (state.returnErrorCode <> "") Then
                errcode = state.returnErrorCode
            End If

            ct = state.content_type

            s.Append("HTTP/1.0 " + errcode + vbCrLf)
            s.Append("Server: HomeSeer" + vbCrLf)
            s.Append("Cache-Control: no-cache" + vbCrLf)
            s.Append("Content-Type: " + ct + "; charset=" & WebEncoding.WebName & vbCrLf + vbCrLf)
            tcp_start_send(state, s.ToString(), False)
            ' Clearing the field here is what stops later chunks of the same response from getting
            ' a second header block.
            state.content_type = ""
        End If

        tcp_start_send(state, st, disconnect)

    End Sub
    'Push a string to the client via TCP
    Sub tcp_start_send_binarywrite(ByRef state As StateObject, ByRef st() As Byte, ByRef disconnect As Boolean)
        ' Same one-shot header logic as the string version, but the charset is named from
        ' Encoding.Default rather than WebEncoding.
        Dim s As New System.Text.StringBuilder
        Dim ct As String = ""
        Dim errcode As String = "200 OK"

        If (state.content_type <> "") Then
            If (state.returnErrorCode <> "") Then
                errcode = state.returnErrorCode
            End If

            ct = state.content_type

            s.Append("HTTP/1.0 " + errcode + vbCrLf)
            s.Append("Server: HomeSeer" + vbCrLf)
            s.Append("Cache-Control: no-cache" + vbCrLf)
            s.Append("Content-Type: " + ct + "; charset=" & System.Text.Encoding.Default.WebName & vbCrLf + vbCrLf)
            tcp_start_send(state, s.ToString(), False)
            state.content_type = ""
        End If

        tcp_start_send(state, st, disconnect)

    End Sub
    'Push a string to the client via TCP
    Public Sub tcp_start_send(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)
        ' Returns without sending, and without touching the counter, when there is no state, when
        ' the text is empty or when the server is stopped.
        If (state Is Nothing) Then
            Return
        End If

        If (st = "") Then
            Return
        End If

        If gHTTPServerRunning = False Then Exit Sub

        ' The counter rises only when the caller passes False; calls marked True leave it
        ' unchanged.
        If Not disconnect Then state.disconnect = state.disconnect + 1
        Send(state, st)
    End Sub
    'Push binary data to the client via TCP
    Sub tcp_start_send(ByRef state As StateObject, ByRef st() As Byte, ByRef disconnect As Boolean)
        ' Any error here, including one from Send, is ignored. A Nothing array is skipped, but a
        ' zero-length array still reaches Send with length 0.
        On Error Resume Next
        If state Is Nothing Then
            Return
        End If

        If st Is Nothing Then
            Return
        End If

        If gHTTPServerRunning = False Then Exit Sub
        If Not disconnect Then state.disconnect = state.disconnect + 1

        Send(state, st, st.Length)
    End Sub
    ''' <summary>
    ''' Resolves the path, checks it, answers conditional and range requests, reads the file,
    ''' templates .html files and sends headers then body. Every failure jumps to returnBadRequest.
    ''' absolute_path skips both the html-root join and the containment checks. headeronly sends the
    ''' header block but no body.
    ''' </summary>
    Public Sub TCPSendFile(ByRef state As StateObject, ByRef fname As String, Optional ByVal headeronly As Boolean = False, Optional ByVal absolute_path As Boolean = False)
        Dim tail_result As Integer
        Dim b_partialcontent As Boolean
        Dim partial_data() As Byte
        Dim Partial_Bytes_To_Send As Integer
        Dim filePath As String = ""
        Dim content_type As New System.Text.StringBuilder
        Dim c As String = fname.ToLower
        ' c holds the upper-cased request name; the extension tests below and in GetContentType
        ' compare against upper-case literals.
        c = fname.ToUpper

        Try

            If absolute_path = True Then
                filePath = fname
            Else
                ' fname is appended straight after "\html", so it is expected to start with a
                ' separator. Decoding comes after the join, so "/my%20page.html" becomes
                ' "...\html/my page.html" before the slashes are flipped.
                filePath = gExePath & "\html" & fname
                filePath = HttpUtility.UrlDecode(filePath, WebEncoding)
                filePath = FixPath(filePath.Replace("/", "\"))

                ' When gWebAllowFileAccess is 0, any parent-directory segment is rejected
                ' outright, before the stricter full-path check below.
                If (InStr(1, filePath, "../") <> 0 Or InStr(1, filePath, "..\") <> 0) And gWebAllowFileAccess = 0 Then
                    GoTo returnBadRequest
                End If

                ' Strips the query part. Because this runs after decoding, an encoded "%3F" also
                ' cuts the path here.
                If filePath.Contains("?") Then
                    filePath = filePath.Substring(0, filePath.IndexOf("?"))
                End If

                If gWebAllowFileAccess = 0 Then
                    ' Both paths are made absolute, and the root gets a trailing separator so a
                    ' sibling folder passes no prefix test. With root "C:\app\html\", a request
                    ' resolving to "C:\app\html2\x" is rejected. Case is ignored in the
                    ' comparison.
                    Dim htmlRoot As String = Path.GetFullPath(FixPath(gExePath & "\html")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                    If Not Path.GetFullPath(filePath).StartsWith(htmlRoot, StringComparison.OrdinalIgnoreCase) Then
                        GoTo returnBadRequest
                    End If
                End If
            End If

            ' A missing file is logged through errorPages only the first time, and is always
            ' answered as a bad request.
            If Not File.Exists(filePath) Then
                If Not errorPages.Contains(filePath) Then
                    WriteMon("Warning", "File does not exist: " & filePath, "", 0, "HomeSeer", 0, True)
                    errorPages.Add(filePath)
                End If
                GoTo returnBadRequest
            End If

        Catch ex As Exception
            ' Any exception during resolution, such as GetFullPath rejecting the characters in a
            ' path, is treated as a bad request.
            WriteMon("ERROR", "InTCPSendFile: " & ex.Message, "", 0, "HomeSeer", 0, True)
            GoTo returnBadRequest
        End Try

        ' If this is a cache-able file, is the browser checking to see if it
        ' needs to reacquire the file? If the file's timestamp hasn't
        ' changed, return 304 (Not Modified) instead of 200. See if there
        ' is a chance we don't need to freshly send the file to the client.
        'header 'If-Modified-Since: Thu, 06 Jan 2011 02:48:26 GMT; length=3951
        Dim mytime As Date
        ' range is filled only inside the loop below, so only requests that enter it can get
        ' partial content; everything else is sent whole.
        Dim range As String = ""

        ' Contains rather than EndsWith, so any upper-cased path holding ".JS", ".CSS" or ".MP4"
        ' qualifies, ".JSON" included. mytime is set only in this branch.
        If c.Contains(".JS") Or c.Contains(".CSS") Or c.Contains(".MP4") Then
            mytime = File.GetLastWriteTime(filePath)

            For Each hdr_line As String In state.hdrs
                If (hdr_line.ToLower.Contains("if-modified-since")) Then
                    Dim testitime, nfiletime As Date
                    testitime = Now
                    Try
                        ' Takes the text after the first colon and drops anything from ";" on,
                        ' such as the length suffix in the sample header above.
                        Dim imsValue As String = hdr_line.Substring(hdr_line.IndexOf(":") + 1)
                        If imsValue.Contains(";") Then imsValue = imsValue.Substring(0, imsValue.IndexOf(";"))
                        ' A value Date.Parse cannot read skips only this header, and the loop goes
                        ' on.
                        testitime = Date.Parse(imsValue)
                    Catch ex As Exception
                        'unreadable date, send the file
                        Continue For
                    End Try

                    ' Both times are cut to whole seconds so fractions do not block a match. A
                    ' file written at 10:00:00.700 against a header of 10:00:00 compares equal and
                    ' gets 304.
                    nfiletime = New Date(testitime.Year, testitime.Month, testitime.Day, testitime.Hour, testitime.Minute, testitime.Second)

                    ' Only a strictly newer file is sent. Equal or older gives a header-only
                    ' reply, and the method returns at once.
                    If (New Date(mytime.Year, mytime.Month, mytime.Day, mytime.Hour, mytime.Minute, mytime.Second) > nfiletime) Then
                        'file is newer than the client's copy, send it
                        Continue For
                    Else

                        ' send Not Modified Header response.
                        content_type.Append("HTTP/1.1 304 OK" & vbCrLf)
                        content_type.Append("Server: HomeSeer" + vbCrLf + vbCrLf)
                        ' Passing True leaves the counter unchanged for this bodiless reply.
                        tcp_start_send(state, content_type.ToString, True)
                        Exit Sub
                    End If
                ElseIf (hdr_line.ToLower.Contains("range")) Then
                    ' The whole header line is kept here and parsed only after the file has been
                    ' read.
                    range = hdr_line

                End If
            Next
        End If

        Dim contents() As Byte
        Dim contents_string As String = ""
        Try
            ' The whole file is read into memory, even when only a range will be sent.
            contents = My.Computer.FileSystem.ReadAllBytes(filePath)
        Catch ex As Exception
            WriteMon("Error reading file " & filePath & ":", ex.Message, "", 0, "HomeSeer", 0, True)

            GoTo returnBadRequest
        End Try

        ' A zero-byte file does not jump to sendContents; it falls into returnBadRequest and is
        ' answered as an error.
        If contents.Length >= 1 Then
            Dim extension = Path.GetExtension(filePath).ToLower()
            ' Only ".html" is templated, not ".htm". The text goes through Encoding.Default both
            ' ways, and the later Content-Length uses the re-encoded bytes. The empty query string
            ' means templates see no query values.
            If Path.GetExtension(filePath).ToLower() = ".html" Then
                contents_string = Encoding.Default.GetString(contents)
                contents_string = TemplateFile(state, contents_string, "")
                contents = Encoding.Default.GetBytes(contents_string)
            End If
            GoTo sendContents
        End If

' There are three outcomes here. If error.html exists and a "default" page builder is registered,
' the builder renders the error page with status 404 Not Found. If error.html exists but no
' builder is found, a fixed error page is sent. Otherwise a plain page with the encoded name and
' the tail file is sent.
returnBadRequest:
        Try
            If File.Exists(FixPath(gExePath & "\html\error.html")) Then
                Dim errorPageBuilder As PageBuilderAndMenu.clsPageBuilder = PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
                If errorPageBuilder IsNot Nothing Then
                    ' The builder gets the user and the raw User-Agent header line before
                    ' rendering.
                    errorPageBuilder.PageUserName = state.UserName

                    For Each line As String In state.hdrs
                        If (line.ToLower.StartsWith("user-agent")) Then
                            errorPageBuilder.Browser = line
                            Exit For
                        End If
                    Next
                    ' Pointing Link and htmlpage at error.html makes the builder render that page,
                    ' and "errorcode=404" is passed to it.
                    state.Link = "error.html"
                    state.htmlpage = "error.html"
                    Dim scribanpage As String = ""
                    Try
                        scribanpage = errorPageBuilder.GetPage(state, "errorcode=404")
                    Catch ex As Exception
                        scribanpage = "Error generating page: " & ex.Message
                    End Try

                    content_type.Append("HTTP/1.0 404 OK" & vbCrLf)
                    content_type.Append("Server: HomeSeer" + vbCrLf + vbCrLf)
                    ' tcpsend_data reads this value, so its status line becomes "HTTP/1.0 404 Not
                    ' Found".
                    state.returnErrorCode = "404 Not Found"
                    tcpsend_data(state, scribanpage, errorPageBuilder.ContentType)

                    Exit Sub
                Else
                    content_type.Append("HTTP/1.0 500 OK" & vbCrLf)
                    content_type.Append("Server: HomeSeer" + vbCrLf + vbCrLf)
                    content_type.Append("<HTML><h2>404 Bad Request: Internal server error</h2></HTML>" & vbCrLf)
                    tcp_start_send(state, content_type.ToString(), True)
                    Exit Sub
                End If
            End If
            content_type.Append("HTTP/1.0 404 OK" & vbCrLf)
            content_type.Append("Server: HomeSeer" + vbCrLf + vbCrLf)
            ' The requested name is HTML-encoded before it is echoed into the page.
            content_type.Append("<HTML><h2>404 Bad Request: " & HttpUtility.HtmlEncode(fname) & "</h2></HTML>" & vbCrLf)
            content_type.Append(TextFileToString(sOEM & "tail.htm", False, tail_result, False))
            tcp_start_send(state, content_type.ToString(), True)
            fDEBUG_TRACE("Exit TCPSendFile->BAD REQUEST " & fname)
        Catch ex As Exception
        End Try
        ' Keeps the error path from falling through into sendContents.
        Exit Sub

sendContents:
        If range <> "" Then
            Try
                ' Takes the text after "=" and splits it on "-". For a 1000-byte file,
                ' "bytes=100-199" gives 100 bytes and "Content-Range: bytes 100-199/1000", and
                ' "bytes=500-" gives bytes 500 to 999. A parse or copy exception falls back to a
                ' full 200 reply.
                range = range.Substring(range.IndexOf("=") + 1)
                Dim rng() As String = range.Split("-")
                Dim byrange_start As Integer = Convert.ToInt32(rng(0))
                Dim byrange_end As Integer
                If rng(1) <> "" Then
                    byrange_end = Convert.ToInt32(rng(1))
                    ' The end is clamped to the last byte index, so "bytes=900-5000" on 1000 bytes
                    ' sends 100 bytes.
                    If byrange_end > contents.Length - 1 Then byrange_end = contents.Length - 1
                    Partial_Bytes_To_Send = byrange_end - byrange_start + 1
                    ' Lengths below zero or above the file size are forced to zero.
                    If Partial_Bytes_To_Send < 0 Then
                        Partial_Bytes_To_Send = 0
                    ElseIf Partial_Bytes_To_Send > contents.Length Then
                        Partial_Bytes_To_Send = 0
                    End If


                    If Partial_Bytes_To_Send >= 0 Then
                        ReDim partial_data(Partial_Bytes_To_Send - 1)
                        Array.Copy(contents, byrange_start, partial_data, 0, Partial_Bytes_To_Send)
                    End If

                    b_partialcontent = True
                Else
                    byrange_end = (contents.Length - 1)
                    ' "bytes=0-" leaves b_partialcontent False, so the whole array is sent, still
                    ' under a 206 status that covers the full range.
                    If byrange_start = 0 Then
                        Partial_Bytes_To_Send = contents.Length
                    Else
                        Partial_Bytes_To_Send = contents.Length - byrange_start

                        If Partial_Bytes_To_Send >= 0 Then
                            ReDim partial_data(Partial_Bytes_To_Send - 1)
                            Array.Copy(contents, byrange_start, partial_data, 0, Partial_Bytes_To_Send)

                        End If

                        b_partialcontent = True
                    End If
                End If
                content_type.Append("HTTP/1.1 206 OK" & vbCrLf)
                content_type.Append("Content-Range: bytes " & byrange_start.ToString & "-" & byrange_end.ToString & "/" & contents.Length.ToString & vbCrLf)
                content_type.Append("Content-Length: " & Partial_Bytes_To_Send.ToString & vbCrLf)
            Catch ex As Exception
                content_type.Append("HTTP/1.1 200 OK" & vbCrLf)
                content_type.Append("Content-Length: " & contents.Length.ToString & vbCrLf)
            End Try
        Else
            content_type.Append("HTTP/1.1 200 OK" & vbCrLf)
            content_type.Append("Content-Length: " & contents.Length.ToString & vbCrLf)
        End If

        content_type.Append("Server: HomeSeer" + vbCrLf)
        ' JS and CSS get private caching and a UTC Last-Modified from mytime. Images are cached
        ' only when gAllowBrowserImageCaching is set, with a fixed far-off Expires. Every other
        ' file, MP4 included, gets no-cache.
        If c.Contains(".JS") Or c.Contains(".CSS") Then
            content_type.Append("Cache-Control: private" + vbCrLf)
            content_type.Append("Last-Modified: " & mytime.ToUniversalTime.ToString("dd MMM yyyy HH:mm:ss ") & "GMT" & vbCrLf)
        ElseIf gAllowBrowserImageCaching AndAlso (c.Contains(".JPG") Or c.Contains(".PNG") Or c.Contains(".GIF") Or c.Contains(".SVG")) Then
            content_type.Append("Cache-Control: private" + vbCrLf)
            content_type.Append("Expires: Sun, 10 Jan 2040 19:20:00 GMT" & vbCrLf)
        Else
            content_type.Append("Cache-Control: no-cache" + vbCrLf)
            content_type.Append("Connection: keep-alive" + vbCrLf)
        End If

        content_type.Append(GetContentType(c))
        ' Advertises byte ranges here, unlike tcpsend_data and tcpsend_header, which send
        ' "Accept-Ranges: none".
        content_type.Append("Accept-Ranges: bytes" + vbCrLf + vbCrLf)

        If b_partialcontent Then
            Console.WriteLine("range buffer size: " & partial_data.Length.ToString)
        End If

        ' Raised once for the header and body sends that follow, as in tcpsend_data.
        state.disconnect = state.disconnect + 1
        Send(state, content_type.ToString())

        ' If this is a header-only request, we do not want to send the file body
        If headeronly = True Then Exit Sub
        ' The body is either the range slice or the whole file, never both.
        If b_partialcontent Then
            Send(state, partial_data, partial_data.Length)
        Else
            Send(state, contents, contents.Length)
        End If
    End Sub
    ''' <summary>
    ''' Resolves the session and user like TemplateFile, but renders through ParseHTMLTags instead
    ''' of Scriban. A session cookie that is not an integer leaves current_session at whatever value
    ''' it already held. On an exception it logs and returns the input unchanged.
    ''' </summary>
    Public Function TemplateFileNew(ByRef state As StateObject, ByVal stFileContents As String) As String
        SyncLock templateLock
            Try
                Dim cookie As String = GetCookieByName(state, "session")

                If cookie = "" Then
                    'create new session 
                    Global_UtilsHS4.functions.current_session = Global_UtilsHS4.functions.NewSession()
                Else
                    Try
                        Global_UtilsHS4.functions.current_session = Convert.ToInt32(cookie)
                    Catch ex As Exception

                    End Try
                End If
                Global_UtilsHS4.functions.user = state.UserName
                Return ParseHTMLTags(state, stFileContents)
            Catch ex As Exception
                WriteMon("Warning", "Problem parsing HTML: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End SyncLock
        Return stFileContents
    End Function
    ''' <summary>
    ''' Each pass replaces the first "{{includefileraw name}}" marker with the verbatim text of
    ''' html\name. The 16 skipped characters are the length of "{{includefileraw". For example,
    ''' "a{{includefileraw x.js}}b" becomes "a" + file + "b". The loop repeats while markers remain,
    ''' so included files can nest further markers.
    ''' </summary>
    Public Function IncludeRawFiles(ByVal source_text As String) As String
        Try
            Dim returntext As String = source_text
            Do

                If returntext.Contains("{{includefileraw") Then
                    Dim startpart As String = returntext.Substring(0, returntext.IndexOf("{{includefileraw"))
                    Dim endpart As String = returntext.Substring(returntext.IndexOf("{{includefileraw"))
                    Dim mainpart As String = endpart
                    ' endpart starts after the first "}}" that follows the marker.
                    endpart = endpart.Substring(endpart.IndexOf("}}") + 2)
                    mainpart = mainpart.Substring(16, mainpart.IndexOf("}}") - 16).Trim()
                    Dim filecontents As String = File.ReadAllText(FixPath(gExePath & "\html\" & mainpart))
                    Dim wholenewfile As New StringBuilder
                    wholenewfile.Append(startpart)
                    wholenewfile.Append(filecontents)
                    wholenewfile.Append(endpart)
                    returntext = wholenewfile.ToString()

                Else
                    ' Text with no marker comes back as passed in.
                    Return source_text
                End If
            Loop While returntext.Contains("{{includefileraw")
            Return returntext
        Catch ex As Exception
            ' Any failure, such as a missing file or no closing braces, returns the original text
            ' and drops every substitution already made.
            Console.WriteLine("Error in IncludeRawFiles: " & ex.Message)
        End Try
        Return source_text
    End Function
    ''' <summary>
    ''' Runs under templateLock. It adds a filter entry for a new user and loads the shared queries
    ''' from querystring. It then inlines raw includes, sets the session and user, parses with
    ''' Scriban and renders with the context from GetDefautlTemplate. A parse error is logged and
    ''' its first message prefixed, but rendering is still tried.
    ''' </summary>
    Public Function TemplateFile(ByRef state As StateObject, ByVal stFileContents As String, ByVal querystring As String) As String
        SyncLock templateLock
            Dim mytext As String = ""
            Try
                If state.UserName <> "" Then
                    If Global_UtilsHS4.functions.FiltersList.ContainsKey(state.UserName) = False Then
                        Dim temp As New Global_UtilsHS4.functions.filterssave
                        temp.user = state.UserName
                        Try
                            Global_UtilsHS4.functions.FiltersList.TryAdd(state.UserName, temp)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Cleared on every call so one request's parameters never reach the next request's
                ' render.
                Global_UtilsHS4.functions.queries.Clear()
                If querystring <> "" Then
                    Dim scoll As System.Collections.Specialized.NameValueCollection = Nothing
                    scoll = System.Web.HttpUtility.ParseQueryString(querystring)
                    Try
                        If Not (scoll Is Nothing) AndAlso scoll.Count > 0 Then
                            ' NameValueCollection already joins repeated keys, so "a=1&a=2" stores
                            ' "1,2" under "a". The Remove before Add keeps Add from failing on a
                            ' key that is already present.
                            For Each key As String In scoll
                                If Global_UtilsHS4.functions.queries.ContainsKey(key) Then
                                    Global_UtilsHS4.functions.queries.Remove(key)
                                End If
                                Global_UtilsHS4.functions.queries.Add(key, scoll(key))
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                End If

                'allow for raw file includes, needed for editor
                stFileContents = IncludeRawFiles(stFileContents)


                Dim cookie As String = GetCookieByName(state, "session")

                If cookie = "" Then
                    'create new session 
                    Global_UtilsHS4.functions.current_session = Global_UtilsHS4.functions.NewSession()
                Else
                    Try
                        Global_UtilsHS4.functions.current_session = Convert.ToInt32(cookie)
                    Catch ex As Exception

                    End Try
                End If

                ' Create a simple template
                Dim template As Scriban.Template = Scriban.Template.Parse(stFileContents)

                ' The parse error text goes into mytext and is later prefixed to the returned
                ' page, so the client sees it.
                If template.HasErrors Then
                    mytext = "Template parse error: " & template.Messages(0).Message
                    WriteMon("Error", "Template parse error: " & template.Messages(0).Message, "", 0, "HomeSeer", 0, True)
                End If
                Global_UtilsHS4.functions.user = state.UserName

                Dim context = GetDefautlTemplate(state)
                If context IsNot Nothing Then
                    ' Caps loop iterations inside a template. Scriban throws when a loop runs past
                    ' the cap, and the catch below prefixes that message. With no context, the
                    ' unrendered text is returned.
                    context.LoopLimit = 10000
                    stFileContents = template.Render(context)
                End If

            Catch ex As Exception
                mytext &= "Problem parsing HTML: " & ex.Message
                WriteMon("Warning", "Problem parsing HTML: " & ex.Message & " Querystring: " & querystring, "", 0, "HomeSeer", 0, True)
            End Try
            ' On success with no parse error, mytext is empty and only the rendered page is
            ' returned.
            Return mytext & stFileContents

        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a bare HTML page with a banner cell colored by clr, followed by info. All three
    ''' arguments go into the HTML without encoding, and the result comes back as a String in an
    ''' untyped Object return.
    ''' </summary>
    Friend Function PageError(ByRef Error_Renamed As String, ByRef clr As String, ByRef info As String)
        Dim PE As New StringBuilder

        ' Routine to display error pages
        On Error Resume Next

        PE.Append("<html><head></head><body>")

        PE.Append("<p><table width=""100%"" border=""2"" cellspacing=""0"" cellpadding=""30"">")
        PE.Append("<tr><td bgcolor=""" & clr & """ align=""center"">")
        PE.Append("<b><font size=""7"">" & Error_Renamed & "</font></b>")
        PE.Append("</td></tr></table></p>")

        PE.Append("<center>")
        PE.Append(info)

        PE.Append("</body></html>")

        Return PE.ToString()
    End Function
End Class
