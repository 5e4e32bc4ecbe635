Imports System.Text
Imports System.Web

Namespace PageBuilderAndMenu

    ''' <summary>
    ''' The base of the web UI's page classes. A page class is created once with its page name and
    ''' then serves that name: GetPage builds the page for a GET, postBackProc answers the posts
    ''' that the page's controls (clsJQuery widgets, forms, the refresh timer) send back to
    ''' "/" &amp; PageName.
    ''' A postback answers with the queued updates (RenderUpdates): a JSON array of
    ''' [kind, key, value] triples, kind "div" (replace the inner html of the element with id key),
    ''' "prop" (change an attribute or property of element key, value like "addattr=disabled=disabled")
    ''' or "cmd" (a page command such as newpage, refresh, popmessage, opendialog, executefunction).
    ''' The script that sends posts and applies the answer is clsJQuery.HelperScript.
    ''' </summary>
    Public Class clsPageBuilder

        ''' <summary>
        ''' The page commands a postback answers with. Keys are the command names.
        ''' </summary>
        Public Enum CommandString
            REFRESH
            newpage
            newpagetab
            popmessage
            popwarningmessage
            popsuccessmessage
            opendialog
            executefunction
            starttimer
            starttimerrunonce
            stoptimer
            slidingtabopen
            slidingtabclose
            data
        End Enum

        ''' <summary>
        ''' Rights of a web user as bits of Users.Rights: settings means administrator (2), control
        ''' means a normal user (8).
        ''' </summary>
        <Flags()>
        Public Enum eDeviceEditorUserRights As Integer
            eDER_Settings = 2
            eDER_Control = 8
        End Enum

        ''' <summary>
        ''' One key with its value.
        ''' </summary>
        Public Class clsKeyValue
            Public Key As String = ""
            Public Value As String = ""

            Public Sub New()
            End Sub

            Public Sub New(ByVal key As String, ByVal value As String)
                Me.Key = key
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' An ordered list of key/value pairs. A key may be added more than once (for example
        ''' several "executefunction" commands); the order of adding is kept.
        ''' </summary>
        Public Class clsKeyValueCollection
            Public col As New List(Of clsKeyValue)

            Public Sub Add(ByVal key As String, ByVal value As String)
                SyncLock col
                    col.Add(New clsKeyValue(key, value))
                End SyncLock
            End Sub

            Public ReadOnly Property Count As Integer
                Get
                    Return col.Count
                End Get
            End Property

            Public Sub Clear()
                SyncLock col
                    col.Clear()
                End SyncLock
            End Sub
        End Class

        Private Shared RegisteredPages As New Dictionary(Of String, clsPageBuilder)(StringComparer.OrdinalIgnoreCase)

        Private mPageName As String = ""
        Private HeaderParts As New StringBuilder
        Private BodyParts As New StringBuilder
        Private ScriptParts As New StringBuilder

        ''' <summary>Commands for the browser, sent with the next postback answer.</summary>
        Public pageCommands As New clsKeyValueCollection
        ''' <summary>Element id and the html that replaces its content, sent with the next postback answer.</summary>
        Public divToUpdate As New clsKeyValueCollection
        ''' <summary>Element id and an attribute/property change, sent with the next postback answer.</summary>
        Public propertySet As New clsKeyValueCollection

        ''' <summary>The user the current request is made for.</summary>
        Public PageUserName As String = ""
        ''' <summary>The user-agent header line of the current request, when the server sets it.</summary>
        Public Browser As String = ""
        ''' <summary>The content type the page is sent with.</summary>
        Public ContentType As String = "text/html"
        ''' <summary>How often the page's AJAX handlers post back, in milliseconds (0 = never).</summary>
        Public RefreshIntervalMilliSeconds As Integer = 0
        ''' <summary>When True the AJAX handlers are registered but their timer is not started.</summary>
        Public TimerStartsDisabled As Boolean
        ''' <summary>When True BuildPage adds no footer.</summary>
        Public suppressDefaultFooter As Boolean

        ' Which client scripts and styles BuildPage links in.
        Public UsesJqAll As Boolean = True
        Public UsesJqTabs As Boolean
        Public UsesjqBlockUI As Boolean
        Public UsesjqDynSpinner As Boolean
        Public UsesjqTimeSpanPicker As Boolean
        Public UsesjqCheckBox As Boolean

        Public Sub New(ByVal pagename As String)
            If pagename Is Nothing Then pagename = ""
            mPageName = pagename
            If pagename <> "" Then
                SyncLock RegisteredPages
                    RegisteredPages(pagename) = Me
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' The page created last for this name, or Nothing.
        ''' </summary>
        Public Shared Function findRegisteredPage(ByVal pagename As String) As clsPageBuilder
            If pagename Is Nothing Then Return Nothing
            pagename = pagename.Trim
            If pagename.StartsWith("/") Then pagename = pagename.Substring(1)
            Dim p As clsPageBuilder = Nothing
            SyncLock RegisteredPages
                If RegisteredPages.TryGetValue(pagename, p) Then Return p
            End SyncLock
            Return Nothing
        End Function

        Public ReadOnly Property PageName As String
            Get
                Return mPageName
            End Get
        End Property

        ''' <summary>
        ''' Builds the page from what has been added with AddHeader/AddBody/AddScript.
        ''' </summary>
        Public Overridable Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
            If state IsNot Nothing Then PageUserName = state.UserName
            Return BuildPage()
        End Function

        ''' <summary>
        ''' Answers a postback with the updates queued by the page (see RenderUpdates).
        ''' </summary>
        Public Overridable Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Return RenderUpdates()
        End Function

        ''' <summary>
        ''' Returns the queued div updates, property changes and page commands (in that order, so
        ''' that a dialog's content is in place before an "opendialog") as a JSON array of
        ''' [kind, key, value] and clears the queues.
        ''' </summary>
        Public Function RenderUpdates() As String
            Dim items As New List(Of String())
            TakeQueued(divToUpdate, "div", items)
            TakeQueued(propertySet, "prop", items)
            TakeQueued(pageCommands, "cmd", items)
            If items.Count = 0 Then Return ""
            Return Newtonsoft.Json.JsonConvert.SerializeObject(items)
        End Function

        Private Shared Sub TakeQueued(ByVal c As clsKeyValueCollection, ByVal kind As String, ByVal items As List(Of String()))
            SyncLock c.col
                For Each kv As clsKeyValue In c.col
                    If kv Is Nothing Then Continue For
                    items.Add(New String() {kind, If(kv.Key, ""), If(kv.Value, "")})
                Next
                c.col.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Starts a new page: clears the added header, body and scripts and the queued updates.
        ''' </summary>
        Public Sub reset()
            HeaderParts.Clear()
            BodyParts.Clear()
            ScriptParts.Clear()
            pageCommands.Clear()
            divToUpdate.Clear()
            propertySet.Clear()
            suppressDefaultFooter = False
        End Sub

        ''' <summary>Html placed at the top of the page body, before the body parts.</summary>
        Public Sub AddHeader(ByVal html As String)
            HeaderParts.Append(html)
        End Sub

        Public Sub AddBody(ByVal html As String)
            BodyParts.Append(html)
        End Sub

        ''' <summary>Script (with its script tags) placed in the page head.</summary>
        Public Sub AddScript(ByVal script As String)
            ScriptParts.Append(script)
        End Sub

        ''' <summary>
        ''' The complete html page: head with the client scripts and styles the page uses, then the
        ''' header, the body and (unless suppressDefaultFooter) the footer.
        ''' </summary>
        Public Function BuildPage() As String
            Dim sb As New StringBuilder
            sb.Append("<!DOCTYPE html>" & vbCrLf)
            sb.Append("<html>" & vbCrLf & "<head>" & vbCrLf)
            sb.Append("<meta http-equiv='Content-Type' content='text/html; charset=utf-8'>" & vbCrLf)
            sb.Append("<title>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct & " " & mPageName) & "</title>" & vbCrLf)
            sb.Append(PageHead())
            sb.Append(clsJQuery.HelperScript())
            sb.Append(ScriptParts.ToString)
            sb.Append("</head>" & vbCrLf & "<body>" & vbCrLf)
            sb.Append(HeaderParts.ToString)
            sb.Append(BodyParts.ToString)
            If Not suppressDefaultFooter Then sb.Append(Web_UI_Util.PageFooter(False, ""))
            sb.Append("</body>" & vbCrLf & "</html>" & vbCrLf)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' The links to the style sheets and client scripts (served from the html folder).
        ''' </summary>
        Private Function PageHead() As String
            Dim sb As New StringBuilder
            sb.Append(Web_UI_Util.AppendStyleSheets(PageUserName))
            sb.Append(ScriptTag("/js/jquery.min.js"))
            sb.Append(ScriptTag("/js/jquery-ui.min.js"))
            If UsesJqAll Or UsesjqBlockUI Then sb.Append(ScriptTag("/js/jquery.blockUI.js"))
            If UsesJqAll Then
                sb.Append(StyleTag("/css/jquery.multiselect.css"))
                sb.Append(ScriptTag("/js/jquery.multiselect.js"))
                sb.Append(StyleTag("/css/jqueryFileTree.css"))
                sb.Append(ScriptTag("/js/jqueryFileTree.js"))
            End If
            Return sb.ToString
        End Function

        Private Shared Function ScriptTag(ByVal src As String) As String
            Return "<script type='text/javascript' src='" & src & "'></script>" & vbCrLf
        End Function

        Friend Shared Function StyleTag(ByVal href As String) As String
            Return "<link rel='stylesheet' type='text/css' href='" & href & "'>" & vbCrLf
        End Function

        ''' <summary>
        ''' The bar at the top of a page: product, page title and user, followed by the menu bar
        ''' when AddMenu is True.
        ''' </summary>
        Public Function AddTitleBar(ByVal title As String, ByVal user As String, Optional ByVal AddMenu As Boolean = True) As String
            Dim sb As New StringBuilder
            sb.Append("<table class='titlebar' width='100%' cellpadding='0' cellspacing='0'><tr>" & vbCrLf)
            sb.Append("<td class='titlebar_product'>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct) & "</td>" & vbCrLf)
            sb.Append("<td class='titlebar_title'>" & If(title, "") & "</td>" & vbCrLf)
            sb.Append("<td class='titlebar_user' align='right'>")
            If Not String.IsNullOrEmpty(user) Then sb.Append("User: " & HttpUtility.HtmlEncode(user))
            sb.Append("</td>" & vbCrLf & "</tr></table>" & vbCrLf)
            If AddMenu Then sb.Append(AddMenuBar())
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Links to the built-in pages.
        ''' </summary>
        Public Function AddMenuBar() As String
            Dim sb As New StringBuilder
            sb.Append("<div class='menubar'>")
            Dim items As String(,) = {{"/", "Home"}, {"/deviceutility", "Devices"}, {"/events", "Events"}, {"/Energy", "Energy"},
                                      {"/interfaces", "Interfaces"}, {"/categories", "Categories"}, {"/tools", "Tools"}, {"/About", "About"}}
            For i As Integer = 0 To items.GetUpperBound(0)
                sb.Append("<a class='menuitem' href='" & items(i, 0) & "'>" & items(i, 1) & "</a> ")
            Next
            sb.Append("</div>" & vbCrLf)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' A script that posts Data to the page every RefreshIntervalMilliSeconds (as set when
        ''' this is called) and applies the answer. Data is sent as text; when it starts with "$("
        ''' it is a client expression whose value is posted (e.g. "$('#devicelist').text()").
        ''' </summary>
        Public Function AddAjaxHandlerPost(ByVal Data As String, ByVal page As String) As String
            If Data Is Nothing Then Data = ""
            Dim expr As String
            If Data.Trim.StartsWith("$(") Then
                expr = Data
            Else
                expr = clsJQuery.JsStr(Data)
            End If
            Dim sb As New StringBuilder
            sb.Append(clsJQuery.HelperScript())
            sb.Append("<script type='text/javascript'>" & vbCrLf)
            sb.Append("hsPB.addTimerPost(" & clsJQuery.JsStr(page) & ", function(){return " & expr & ";}, " &
                      RefreshIntervalMilliSeconds.ToString & ", " & If(TimerStartsDisabled, "true", "false") & ");" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            Return sb.ToString
        End Function

        Public Shared Function FormStart(ByVal id As String, ByVal name As String, Optional ByVal method As String = "post", Optional ByVal attributes As String = "") As String
            If String.IsNullOrEmpty(method) Then method = "post"
            Dim s As String = "<form id='" & HttpUtility.HtmlAttributeEncode(id) & "' name='" & HttpUtility.HtmlAttributeEncode(name) &
                "' method='" & HttpUtility.HtmlAttributeEncode(method) & "' onsubmit='return false;'"
            If Not String.IsNullOrEmpty(attributes) Then s &= " " & attributes
            Return s & ">" & vbCrLf
        End Function

        Public Shared Function FormEnd() As String
            Return "</form>" & vbCrLf
        End Function

        Public Shared Function DivStart(ByVal id As String) As String
            Return DivStart(id, "")
        End Function

        ''' <summary>A div with the id and the given attributes (e.g. "class='errormessage'").</summary>
        Public Shared Function DivStart(ByVal id As String, ByVal attributes As String) As String
            Dim s As String = "<div id='" & HttpUtility.HtmlAttributeEncode(id) & "'"
            If Not String.IsNullOrEmpty(attributes) Then s &= " " & attributes
            Return s & ">" & vbCrLf
        End Function

        ''' <summary>
        ''' A div; with dialog True it is a hidden jQuery UI dialog (title, modal) that is opened
        ''' with the "opendialog" command.
        ''' </summary>
        Public Shared Function DivStart(ByVal id As String, ByVal attributes As String, ByVal dialog As Boolean, ByVal modal As Boolean,
                                        ByVal title As String, ByVal className As String, ByVal page As String) As String
            Return clsJQuery.DivStart(id, attributes, dialog, modal, title, className, page)
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>" & vbCrLf
        End Function

        Public Shared Function SpanStart(ByVal id As String, ByVal attributes As String) As String
            Dim s As String = "<span id='" & HttpUtility.HtmlAttributeEncode(id) & "'"
            If Not String.IsNullOrEmpty(attributes) Then s &= " " & attributes
            Return s & ">"
        End Function

        Public Shared Function SpanEnd() As String
            Return "</span>"
        End Function

    End Class

End Namespace
