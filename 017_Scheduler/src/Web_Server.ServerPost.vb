' Dispatches an HTTP POST once its whole body has arrived and sends the reply over the client's
' socket state. ServerPost first merges the URL query into the form data and parses the pairs into
' state.tPair. It then tries a chain of handlers in order, and the first one that claims the
' request ends the call: ASP.NET pages, registered page-builder pages (including file uploads),
' plug-in pages found by the first path segment, built-in pages, registered links, config links
' and scripts. If none of them claims the request, the last page is resent. Most paths reset
' state.lPairs to 0 so that the next request on the same state starts with no pairs.
#Region "Imports"
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Web.Security.AntiXss
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
#End Region

Partial Friend Class Web_Server

    ''' <summary>
    ''' Counter appended to the temp file name for uploads; it only grows, by one per upload, for
    ''' the life of this instance.
    ''' </summary>
    Private tempfilenumber As Integer
    Private server As UdpClient
    ''' <summary>
    ''' Shared page builder that ServerPost_BigCaseStatement resets and refills at the start of each
    ''' built-in post.
    ''' </summary>
    Friend Shared confPage As confPageBuilder

    ''' <summary>
    ''' The arguments are ByRef. The data argument can be rewritten here (the query is prepended, or
    ''' it is replaced by an upload pair's value), post is the raw request line, and authorized
    ''' gates the built-in and link handlers.
    ''' </summary>
    Private Sub ServerPost(ByRef state As StateObject, ByRef data As String, ByRef post As String, ByRef authorized As Boolean)
        'Handles the post page from the web server and calls the appropriate functions
        Dim post_data_is_a_file As Boolean = False
        Dim post_param As String = ""
        Dim page_handled As Boolean = False
        Dim hdr_location As String = ""
        Dim i, tPtr As Integer
        Dim post_line As String

        'For HTTP post requests need to check and see if there are url variables that need to be inserted
        '   before the post data.  This is to support ASP.NET web pages in addition to webmatrix
        If String.IsNullOrEmpty(state.boundary) Then
            i = InStr(1, post, "?")
            If i <> 0 Then
                ' InStr is 1-based, so a Mid length of tPtr-i-1 keeps the text between the '?' and
                ' the next space and leaves both out.
                tPtr = InStr(i, post, " ")
                If tPtr <> 0 Then
                    hdr_location = Mid(post, i + 1, tPtr - i - 1)
                Else
                    hdr_location = Mid(post, i + 1)
                End If

                ' A query with no '=' at all, such as "?refresh", is dropped so that it does not
                ' add a nameless pair.
                If InStr(1, hdr_location, "=") = 0 Then hdr_location = ""
            End If
            If hdr_location <> "" Then
                data = hdr_location & "&" & data
            End If
        End If
        'Collect the form data from the url
        GetFormData(data, state)
        ' The second space-separated token is the path. For example, "POST /x.html?y=1 HTTP/1.1"
        ' gives "/x.html?y=1".
        post_line = post.Split(" ")(1)

        ' strip out the query string part of the page before testing for extension
        ' otherwise we may not match the page name.
        If post_line.Contains("?") Then
            post_line = post_line.Substring(0, post_line.IndexOf("?"))
        End If

        ' The match is case-insensitive and can sit anywhere in the path. A match hands the whole
        ' request to handle_aspnet and ends the call.
        If InStr(UCase(post_line), ".ASPX") <> 0 Or InStr(UCase(post_line), ".AXD") <> 0 Or InStr(UCase(post_line), ".ASMX") <> 0 Then 'only use AspNet if necessary
            'For HTTP post requests need to check and see if there are url variables that need to be inserted
            '   before the post data.  This is to support ASP.NET web pages in addition to webmatrix
            If String.IsNullOrEmpty(state.boundary) AndAlso hdr_location = "" Then
                i = InStr(1, post, "?")
                If i <> 0 Then
                    tPtr = InStr(i, post, " ")
                    If tPtr <> 0 Then
                        hdr_location = Mid(post, i + 1, tPtr - i - 1)
                    Else
                        hdr_location = Mid(post, i + 1)
                    End If

                    If InStr(1, hdr_location, "=") = 0 Then hdr_location = ""
                End If
                If hdr_location <> "" Then
                    data = hdr_location & "&" & data
                End If
            End If
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Post: Calling ASP.NET Handler: " & post_line)
            handle_aspnet(state, post_line, data, "POST")
            ' The pair count is cleared so that the next request on this state does not see these
            ' pairs.
            state.lPairs = 0
            Exit Sub
        End If

        ' Drops the leading slash, so "/default" becomes "default".
        Dim page As String = post_line.Substring(1)

#Region "Page via HS dev via  RegLinks"
        Dim p As clsPageBuilder = Nothing
        ' Any .html page is routed to the page registered as "default", and the actual file name
        ' is kept in state.htmlpage for that page to use.
        If page.EndsWith(".html") Then
            state.htmlpage = page
            page = "default"
        End If
        p = clsPageBuilder.findRegisteredPage(page)
        If Not p Is Nothing Then
            p.PageUserName = state.UserName
            Dim originalFile As String = ""
            ' An upload is detected either by qqfile in the request line or by a form pair whose
            ' name starts with qqfile. In the second case that pair's value becomes the data, and
            ' the last matching pair wins.
            If post.Contains("qqfile") Then
                originalFile = post.Substring(post.IndexOf("qqfile"))
                post_data_is_a_file = True
            Else
                For Each kvp As Pair In state.tPair
                    If kvp.Name.StartsWith("qqfile") Then
                        originalFile = kvp.Name.Substring(kvp.Name.IndexOf("filename"))
                        data = kvp.Value
                        post_data_is_a_file = True
                    End If
                Next
            End If

            If post_data_is_a_file = True Then
                Try
                    Dim t As New aa(Nothing)
                    ' Keeps the text after the first '=' up to a space. For example,
                    ' "qqfile=photo.jpg HTTP/1.1" gives "photo.jpg".
                    originalFile = originalFile.Substring(originalFile.IndexOf("=") + 1)
                    If originalFile.IndexOf(" ") <> -1 Then
                        originalFile = originalFile.Substring(0, originalFile.IndexOf(" "))
                    End If
                    FixPath(gExePath & "/temp/tempfile" & tempfilenumber.ToString)
                    ' The counter advances once per processed upload.
                    tempfilenumber += 1


                    Dim sUrl As String = ""
                    ' Takes only the query of the request line. For example, "POST
                    ' /page?id=up1&x=2 HTTP/1.1" gives "id=up1&x=2".
                    sUrl = post
                    If post.Contains("?") Then
                        sUrl = post.Substring(post.IndexOf("?") + 1)
                    End If
                    If sUrl.Contains(" ") Then
                        sUrl = sUrl.Substring(0, sUrl.IndexOf(" "))
                    End If
                    ' The parsed query keys become the fields handed to the page, with the upload
                    ' details added below.
                    t.co = HttpUtility.ParseQueryString(sUrl)
                    ' The id value becomes the prefix of the added keys and is removed so that it
                    ' is not passed on itself. If there is no id, the keys become "_Status" and so
                    ' on.
                    Dim id As String = t.co.Item("id")
                    t.co.Remove("id")
                    'If post data was in chunks need to append the final bytes to the temp file
                    If state.post_array IsNot Nothing Then
                        AppendAllBytes(FixPath(gExePath & "\temp\" & "post" & state.file_index.ToString), state.post_array)
                        state.post_array = Nothing
                        state.post_array = New Byte() {}
                        state.post_data.Clear()

                    End If
                    'need to store path to file in a form request variable
                    t.co.Add(id & "_Status", "success")
                    ' The page sees, for example, "up1_Status=success", "up1_Temp_File=<path>" and
                    ' "up1_Original_File=photo.jpg".
                    t.co.Add(id & "_Temp_File", FixPath(gExePath & "\temp\" & "post" & state.file_index.ToString))
                    t.co.Add(id & "_Original_File", originalFile)
                    ' Each key is passed through t.cp, and the results are joined with '&' into
                    ' one postback string.
                    Dim DataFromPost = String.Join("&", Array.ConvertAll(Of String, String)(t.co.AllKeys, New Converter(Of String, String)(AddressOf t.cp)))
                    DataFromPost = DataFromPost.Replace("_ID598385", "")
                    tcpsend_data(state, p.postBackProc(state, DataFromPost))
                Catch ex As Exception
                    WriteMon("Error", "Processing upload file from web page: " & ex.Message & "->" & ex.StackTrace, "")
                    ' Any failure while preparing the upload jumps into the Else branch, so the
                    ' page's postBackProc still gets the raw data.
                    GoTo ContinueByProcessingDataFromPost
                End Try
            Else
ContinueByProcessingDataFromPost:
                data = data.Replace("_ID598385", "")
                ' state.Link is set only on this path, before the page handles the postback.
                state.Link = post_line
                tcpsend_data(state, p.postBackProc(state, data))
            End If
            ' A registered page always ends the call, whether or not it was an upload.
            Exit Sub
        Else
#End Region
#Region "Page Via HSPI Devices via RegLinks"
            Dim plugInName As String = ""
            Dim page_name As String = ""
            'Used to test if this is a reference to a plug-in page
            Try
                ' For example, "/MyPlugin/page" gives plugInName "MyPlugin" and page_name "page";
                ' the +2 skips both slashes. For "/x", the Substring throws, which leaves
                ' plugInName "x" and page_name "".
                plugInName = post_line.Split("/")(1)
                page_name = post_line.Substring(plugInName.Length + 2)
            Catch ex As Exception
            End Try

            If plugInName <> "" Then
                Dim pi As HomeSeer.PluginSdk.IPlugin = Nothing
                Try
                    ' A lookup that fails or returns no plug-in is swallowed, and dispatch goes on
                    ' with the built-in handlers.
                    pi = CType(gHSPI.GetV2PluginByID(plugInName).GetInterface, HomeSeer.PluginSdk.IPlugin)
                    If Not pi Is Nothing Then
                        tcpsend_data(state, pi.PostBackProc(page_name, data, state.UserName, state.UserRights))
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
            End If
#End Region

            i = 0
            ' A ref_page pair overrides the page taken from the URL, so a form can post to one
            ' path but be dispatched as another page. The first exact match ends the scan.
            While i <= state.lPairs - 1
                ' load  the reference page name from the post if it is there...
                If state.tPair(i).Name.Trim.ToLower = "ref_page" Then
                    post_line = state.tPair(i).Value.Trim
                    If post_line.EndsWith(vbLf) Then post_line = post_line.TrimEnd(vbLf)
                    ' this may cause empty lines if by odd chance lf and cr were reversed...
                    If Not post_line.EndsWith(vbCr) Then Exit While
                    post_line = post_line.TrimEnd(vbCr)
                    Exit While
                ElseIf state.tPair(i).Name.ToLower.Contains("ref_page") Then
                    If (gDebug And 512) = 512 Then
                        fDEBUG_SERVER("Possible ref page problem: Name/Value=[" & state.tPair(i).Name & "/" & state.tPair(i).Value & "]")
                    End If
                    WriteMon("Warning", "Possible web server page decoding error for page reference: [" & state.tPair(i).Name & "/" & state.tPair(i).Value & "]")
                End If
                i = i + 1
            End While


            'Check to see if bookmark is set
            i = 0
            While i <= state.lPairs - 1
                If state.tPair(i).Name = "bookmark" Then
                    ' Val reads the leading number and stops at the first non-digit, so "12abc"
                    ' gives 12 and a non-numeric value gives 0.
                    state.DevBookmark = Val(state.tPair(i).Value)
                    Exit While
                End If
                i = i + 1
            End While


            state.hdrs = New Collection


            Dim sFileName As String = ""
            If post_line Is Nothing Then post_line = ""
            If post_line.Trim <> "" Then
                ' Removes one leading slash or backslash, so "/conf_x" becomes "conf_x", which is
                ' the form the handlers below compare against.
                If post_line.StartsWith("/") Or post_line.StartsWith("\") Then post_line = Mid(post_line, 2)
                If Not authorized Then
                    ' An unauthorized post to a named page gets a Basic-auth challenge, the
                    ' connection is flagged for disconnect, and nothing else runs.
                    hdr_location = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
                    state.disconnect = 1
                    Send(state, hdr_location)
                    state.lPairs = 0
                    Exit Sub
                End If
                page_handled = False
                Try
                    ' Exceptions are swallowed. page_handled is set before the handler's Select
                    ' runs, so a handler that throws still counts as handled and the link checks
                    ' below are skipped.
                    ServerPost_BigCaseStatement(post_line, state, page_handled)
                Catch ex As Exception

                End Try
                ' The bookmark read above only lives through the built-in handlers.
                state.DevBookmark = 0
                ' The order is built-in pages, then registered links, then config links; the first
                ' one that sets page_handled ends the call.
                If Not page_handled Then
                    ServerPost_CheckRegLinks(post_line, page_handled, data, state)
                End If
                If Not page_handled Then
                    ServerPost_CheckConfigLinks(post_line, page_handled, data, state)
                End If
                If page_handled Then
                    Exit Sub
                End If
            End If
            Dim send_last_page As Boolean = True
            ' Searches the whole request line. The sum of the two InStr positions is nonzero if
            ' either extension appears.
            i = InStr(1, post.ToLower, ".asp") + InStr(1, post.ToLower, ".ash")
            If i = 0 Then i = InStr(1, post.ToLower, ".vbs") + InStr(1, post.ToLower, ".vbh")
            If i <> 0 Then
                ' Searches from position 6, just after "POST ". For example, "POST /x.asp
                ' HTTP/1.1" has its space at 12, so Mid(post, 6, 6) gives "/x.asp".
                i = InStr(6, post, " ")
                If i <> 0 Then
                    sFileName = Mid(post, 6, i - 6)
                Else
                    sFileName = Mid(post, 1, i + 3)
                    i = InStr(1, sFileName, "/") ' should fix running /default.asp
                    sFileName = Mid(sFileName, i)
                End If
                handle_script(state, sFileName, True)
                state.lPairs = 0
                Exit Sub
            End If

            If send_last_page Then
                ' An upload gets "ok". Other posts get back the last page recorded from a POST
                ' request line in ServerRead.
                If post_data_is_a_file Then
                    tcpsend_data(state, "ok")
                Else
                    ' A bare "/" becomes "/" plus the custom start page file name.
                    If gLastPage = "/" Then gLastPage += gCustomPageFile1
                    TCPSendFile(state, gLastPage, False, False)
                End If
            Else
                If post_data_is_a_file Then
                    tcpsend_data(state, "ok")
                Else
                    tcpsend_data(state, "<BODY> Unknown post/put request, data is " & data & " Page: " & post_line & "</BODY>")
                End If
            End If
            state.lPairs = 0
#Region "Page via HS Dev via RegLinksConf"
        End If
#End Region
    End Sub

    ''' <summary>
    ''' Finds the gRegConfLinks entry whose link equals the page. The reply is chosen in order: a
    ''' PagePut result holding an HTTP status line is sent raw; any other non-empty PagePut result
    ''' is wrapped in a page with a title bar; otherwise GenPage's output is used, sent raw if it
    ''' holds a status line and wrapped if not. Only the first matching entry is used.
    ''' </summary>
    Private Sub ServerPost_CheckConfigLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String, ByRef state As StateObject)
        Dim d As DictionaryEntry
        Dim wpg As RegLinks
        Dim tLink_pg As String = ""
        Dim result As String = ""
        Dim sGen As String = ""
        Dim p As clsPageBuilder

        ' With Resume Next, an entry whose wpdObj is missing or throws sets Err and is skipped by
        ' the test after Err.Clear.
        On Error Resume Next

        For Each d In gRegConfLinks
            wpg = CType(d.Value, RegLinks)
            If wpg Is Nothing Then Continue For
            Call Err.Clear()
            tLink_pg = wpg.wpdObj.link
            If Err.Number <> 0 Then Continue For
            If page = tLink_pg Then
                page_handled = True
                result = ""
                ' PagePut runs only when CheckUserAccess(1) is false. Otherwise the result stays
                ' "" and the reply comes from GenPage.
                If Not CheckUserAccess(1) Then
                    result = gHSPI.PagePut(wpg.wpdObj.plugInName, data, wpg.obj_ref)
                End If
                If result Is Nothing Then result = ""
                ' Finding "HTTP/1.0" or "HTTP/1.1" anywhere, in any case, marks the result as a
                ' full response that already carries headers.
                If result.ToUpper.Contains("HTTP/1.0") Or result.ToUpper.Contains("HTTP/1.1") Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->(ConfLinks)Returning RAW plug-in PagePut: " & tLink_pg)
                    tcp_start_send(state, result, True)
                    Exit Sub
                End If
                If Len(result) > 0 Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->(ConfLinks)Returning plug-in PagePut data: " & tLink_pg)
                    ' The builder is reset so that only the title bar and the plug-in's text form
                    ' the body.
                    p = New clsPageBuilder("temp")
                    p.reset()
                    p.AddBody(p.AddTitleBar(wpg.wpdObj.page_title, "", False) & result)
                    tcpsend_data(state, p.BuildPage)
                    Exit Sub
                End If
                ' GenPage is given gLastPage as the page it renders for.
                sGen = gHSPI.GenPage(wpg.wpdObj.plugInName, gLastPage, wpg.obj_ref)
                If sGen Is Nothing Then sGen = ""
                If sGen.ToUpper.Contains("HTTP/1.0") Or sGen.ToUpper.Contains("HTTP/1.1") Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data RAW: " & tLink_pg)
                    tcpsend_data(state, sGen)
                    Exit Sub
                End If

                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data COOKED: " & tLink_pg)
                p = New clsPageBuilder("temp")
                p.reset()
                p.AddBody(p.AddTitleBar(wpg.wpdObj.page_title, "", False) & sGen)
                tcpsend_data(state, p.BuildPage)
                Exit Sub
            End If


        Next
    End Sub

    ''' <summary>
    ''' Works like ServerPost_CheckConfigLinks but walks the gRegLinks list by index, skipping
    ''' Nothing entries. The first entry whose link equals the page produces the reply.
    ''' </summary>
    Private Sub ServerPost_CheckRegLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String, ByRef state As StateObject)
        Dim i As Integer
        Dim wpg As RegLinks
        Dim tLink_pg As String = ""
        Dim result As String = ""
        Dim sGen As String = ""
        Dim p As clsPageBuilder

        ' Resume Next also covers the matched branch, so a failing call there falls through to the
        ' next statement instead of raising.
        On Error Resume Next
        Call Err.Clear()


        For i = 0 To gRegLinks.Count - 1
            If gRegLinks(i) Is Nothing Then Continue For
            wpg = gRegLinks.Item(i)
            Call Err.Clear()
            tLink_pg = wpg.wpdObj.link
            If Err.Number <> 0 Then Continue For
            If page = tLink_pg Then
                page_handled = True
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Calling plug-in PagePut with data: " & tLink_pg)
                result = ""
                If Not CheckUserAccess(1) Then
                    result = gHSPI.PagePut(wpg.wpdObj.plugInName, data, wpg.obj_ref)
                End If
                If result Is Nothing Then result = ""
                If result.ToUpper.Contains("HTTP/1.0") Or result.ToUpper.Contains("HTTP/1.1") Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Returning RAW plug-in PagePut: " & tLink_pg)
                    tcp_start_send(state, result, True)
                    Exit Sub
                End If
                If Len(result) > 0 Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Returning plug-in PagePut data: " & tLink_pg)
                    p = New clsPageBuilder("temp")
                    p.reset()
                    p.AddBody(p.AddTitleBar(wpg.wpdObj.page_title, "", False) & result)
                    tcpsend_data(state, p.BuildPage)
                    Exit Sub
                End If
                sGen = gHSPI.GenPage(wpg.wpdObj.plugInName, gLastPage, wpg.obj_ref)
                If sGen Is Nothing Then sGen = ""
                If sGen.ToUpper.Contains("HTTP/1.0") Or sGen.ToUpper.Contains("HTTP/1.1") Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Empty PagePut Return, Returning plug-in GenPage data RAW: " & tLink_pg)
                    tcpsend_data(state, sGen)
                    Exit Sub
                End If

                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Empty PagePut Return, Returning plug-in GenPage data COOKED: " & tLink_pg)
                p = New clsPageBuilder("temp")
                p.reset()
                p.AddBody(p.AddTitleBar(wpg.wpdObj.page_title, "", False) & sGen)
                tcpsend_data(state, p.BuildPage)
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' confPage is reset and given a menu bar before the test, even when the page turns out not to
    ''' be built in. page_handled is set to True first and set back to False by Case Else, so names
    ''' that pass Server_Link_Exception but match no case fall through to the link checks.
    ''' </summary>
    Private Sub ServerPost_BigCaseStatement(ByRef page As String, ByRef state As StateObject, ByRef page_handled As Boolean)
        confPage.reset()
        confPage.AddMenuBar()
        If Server_Link_Exception(page) Then
            page_handled = True
            ' Dispatch uses the first four characters, case-sensitively; for example "repl?x"
            ' gives "repl". Server_Link_Exception lowercases, so "REPL" passes that test but lands
            ' in Case Else here.
            Select Case Mid(page, 1, 4)
                Case "blan"
                    tcpsend_data(state, "&nbsp;")
                Case "repl"
                    Dim tReplStr As String = HandleReplaceDevicePost(state)
                    tcpsend_data(state, Replace_Device(state, tReplStr))
                Case "hspw"
                    confPage.AddBody(PhoneWebPostHandle(confPage, state))
                    tcpsend_data(state, confPage.BuildPage)
                Case "stif"
                    ' the status page's control form (GetStatusPage_Control): on, off or dim the
                    ' device through the executive, then the device's row for the page's frame
                    Dim dv As Classes.DeviceClass = Nothing, cmd As Short = 0, level As Integer = 0, framed As Boolean = False
                    ' The last pair of each name wins, so a later action pair overrides an earlier
                    ' one. selectdim also carries the level.
                    For i As Integer = 0 To state.lPairs - 1
                        Select Case state.tPair(i).Name
                            Case "control_device" : dv = GetDeviceByRef(CInt(Val(state.tPair(i).Value)))
                            Case "action_on" : cmd = 2
                            Case "action_off" : cmd = 3
                            Case "selectdim" : cmd = 4 : level = CInt(Val(state.tPair(i).Value))
                            Case "IFrameRef" : framed = state.tPair(i).Value.Trim <> ""
                        End Select
                    Next
                    ' Nothing runs unless both a known device and an action were posted.
                    If dv IsNot Nothing AndAlso cmd <> 0 Then ExecCommand.Exec(dv, dv.hc, dv.dc, cmd, level, 0, 0, False, True, 0)
                    ' without devices to update (no IFrameRef) the page sends its header and head itself: its tail ends the answer
                    If framed Then tcpsend_data(state, GetStatusPage(state, True)) Else tcp_start_send(state, GetStatusPage(state, True), True)
                Case Else
                    page_handled = False
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a page name is served by the built-in handlers. The name is trimmed, then
    ''' loses at most one leading '/', one '\' and one '.', in that order, so "/.conf_x" becomes
    ''' "conf_x". Any four-character name qualifies; longer names qualify through the listed
    ''' prefixes or a '&amp;' or '?' as the fifth character. For example, "abcd?x" gives True,
    ''' "mail3" gives True and "mailx" gives False.
    ''' </summary>
    Private Function Server_Link_Exception(ByVal Link_Page As String) As Boolean
        Dim t As String
        Dim b As Boolean
        If Link_Page Is Nothing Then Link_Page = ""
        If Link_Page.Trim = "" Then Return False ' cant be an exc page
        ' This length test runs on the trimmed input before stripping. It is repeated below
        ' because stripping can make the name shorter.
        If Link_Page.Trim.Length < 4 Then Return False ' to add fix for runthisprogram.asp thru the server. or file.?page
        t = (Link_Page.Trim)
        If t.StartsWith("/") Then t = Mid(t, 2)
        If t.StartsWith("\") Then t = Mid(t, 2)
        If t.StartsWith(".") Then t = Mid(t, 2)
        If t.Length < 4 Then Return False ' need at least four chars...
        If t.Length = 4 Then Return True
        If t.Trim.ToLower = "code" Then Return True

        If t.ToLower.StartsWith("conf_") Then Return True
        If t.ToLower.StartsWith("even0") Then Return True
        If t.ToLower.StartsWith("deun") Then Return True
        If t.ToLower.StartsWith("dvop") Then Return True
        If t.ToLower.StartsWith("dvgp") Then Return True
        If t.ToLower.StartsWith("devc") Then Return True
        If t.ToLower.StartsWith("evop") Then Return True
        If t.ToLower.StartsWith("evcd") Then Return True
        If t.ToLower.StartsWith("evdr") Then Return True
        If t.ToLower.StartsWith("mnzw") Then Return True
        If t.ToLower.StartsWith("mnza") Then Return True
        If t.ToLower.StartsWith("mnzs") Then Return True
        If t.ToLower.Trim = "plug" Then Return True
        If t.ToLower.StartsWith("repl") Then Return True
        If t.ToLower.StartsWith("swlo") Then Return True
        If t.ToLower.Trim = "tool" Then Return True
        If t.ToLower.StartsWith("zwcf") Then Return True
        If t.ToLower.StartsWith("zwsn") Then Return True
        If t.ToLower.Trim = "zwho" Then Return True

        ' The name has at least five characters here, so Mid always returns one character.
        Select Case Mid(t, 5, 1).ToLower
            Case "&", "?" : Return True
        End Select
        ' deva#, evoc#, mail#, mrep#, mess#: the four letters followed by a digit
        b = False
        ' Asc 48 to 57 are the digits '0' to '9'.
        If Asc(Mid(t, 5, 1)) >= 48 And Asc(Mid(t, 5, 1)) <= 57 Then b = True
        If t.ToLower.StartsWith("deva") And b Then Return True
        If t.ToLower.StartsWith("evoc") And b Then Return True
        If t.ToLower.StartsWith("mail") And b Then Return True
        If t.ToLower.StartsWith("mrep") And b Then Return True
        If t.ToLower.StartsWith("mess") And b Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reads the form pairs in state.tPair, not cookies. The first pair named hseventnumber or
    ''' hsdevicenumber (in any case) wins, and Val gives 0 for a non-numeric value. The result is -1
    ''' when state is Nothing or neither pair exists.
    ''' </summary>
    Private Function GetEvDvNumber(ByRef state As StateObject) As Integer
        'will find the event or device number in the cookie
        Dim i As Integer

        GetEvDvNumber = -1
        If state Is Nothing Then Exit Function
        For i = 0 To state.lPairs - 1
            If state.tPair(i).Name.ToLower = "hseventnumber" Then
                GetEvDvNumber = CInt(Val(state.tPair(i).Value.Trim))
                Exit Function
            ElseIf state.tPair(i).Name.ToLower = "hsdevicenumber" Then
                GetEvDvNumber = CInt(Val(state.tPair(i).Value.Trim))
                Exit Function
            End If
        Next

        GetEvDvNumber = -1

    End Function

    ''' <summary>
    ''' Sends only a 200 header block with Content-Length 0.
    ''' </summary>
    Private Sub TCPSendDefaultHeader(ByRef state As StateObject, ByVal sRequest As String)
        ' Adds the default info regular HTML type page sent from the HS web server.
        ' Sends with true so it auto closes after this send.
        ' Note: The content will still need coming as the tcp_start_send() is called again.
        Dim sb As StringBuilder = New StringBuilder
        Dim contentType As String

        On Error Resume Next
        sb.Append("HTTP/1.0 200 OK" & vbCrLf)
        sb.Append("Server: HomeSeer" & vbCrLf)
        sb.Append("Cache-Control: no-cache" & vbCrLf)
        contentType = GetContentType(sRequest)
        ' The content type is appended with no CRLF of its own, so its line break has to come from
        ' GetContentType's result or it would run into the next header.
        sb.Append(contentType)
        sb.Append("Accept-Ranges: none" & vbCrLf)
        sb.Append("Content-Length: 0" & vbCrLf & vbCrLf)

        tcp_start_send(state, sb.ToString, True)
    End Sub

End Class
