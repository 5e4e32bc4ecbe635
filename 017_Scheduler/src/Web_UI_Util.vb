Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace Classes

    ''' <summary>Horizontal alignment of a table cell or row (0 = none given).</summary>
    Public Enum HTML_Align As Integer
        blank = 0
        NONE = 0
        RIGHT = 1
        CENTER = 2
        LEFT = 3
    End Enum

    ''' <summary>Vertical alignment of a table cell or row (0 = none given).</summary>
    Public Enum HTML_VertAlign As Integer
        blank = 0
        NONE = 0
        TOP = 1
        MIDDLE = 2
        BOTTOM = 3
    End Enum

    ''' <summary>Alignment of a table (0 = none given).</summary>
    Public Enum HTML_TableAlign As Integer
        blank = 0
        NONE = 0
        LEFT = 1
        CENTER = 2
        RIGHT = 3
    End Enum

End Namespace

''' <summary>
''' The html helpers of the web UI: table cells and rows, classic form fields (posted with their
''' form), links, the legacy page title and footer, and the web server's run status.
''' A class with shared members (callers write Web_UI_Util.X, import it, or use the names
''' unqualified through the project-level import of Scheduler.Web_UI_Util). The helpers that
''' some files call as Global_Utils.X are also in Global_Utils (Global_Utils.Web.vb), which
''' passes them on to these.
''' </summary>
Friend NotInheritable Class Web_UI_Util

    Private Sub New()
    End Sub

#Region "Web server status"

    ''' <summary>Set by the web server's listener when it is running or failed to start.</summary>
    Public Shared RunStatus As Web_Server.run_status_values
    ''' <summary>The socket error code of a failed start.</summary>
    Public Shared ServerErrorCode As Integer

#End Region

#Region "Tables"

    ''' <summary>Row classes by row index (odd, even); index trbggrey is the grey row.</summary>
    Public Shared trclass() As String = {"tablerowodd", "tableroweven", "tablerowgrey"}
    Public Const trbggrey As Integer = 2
    Public Const gcEndCell As String = "</td>"
    Public Const gcEndRow As String = "</tr>" & vbCrLf

    ''' <summary>The row class for a running row number (alternating).</summary>
    Public Shared Function TROddEven(ByVal row As Integer) As String
        Return trclass(Math.Abs(row) Mod 2)
    End Function

    Private Shared Function AlignText(ByVal align As HTML_Align) As String
        Select Case align
            Case HTML_Align.LEFT : Return "left"
            Case HTML_Align.CENTER : Return "center"
            Case HTML_Align.RIGHT : Return "right"
        End Select
        Return ""
    End Function

    Private Shared Function VAlignText(ByVal valign As HTML_VertAlign) As String
        Select Case valign
            Case HTML_VertAlign.TOP : Return "top"
            Case HTML_VertAlign.MIDDLE : Return "middle"
            Case HTML_VertAlign.BOTTOM : Return "bottom"
        End Select
        Return ""
    End Function

    ''' <summary>Style text, or attribute text when it holds "=" (e.g. "style='x'").</summary>
    Private Shared Function StyleOrAttributes(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        If s.Contains("=") Then Return " " & s
        Return " style='" & HttpUtility.HtmlAttributeEncode(s) & "'"
    End Function

    ''' <summary>Opens a table cell: class, column span, alignment, no-wrap, width in percent, style, vertical alignment, height, id.</summary>
    Public Shared Function HTML_StartCell(Optional ByVal className As String = "", Optional ByVal colspan As Integer = 1, Optional ByVal align As HTML_Align = HTML_Align.NONE,
                                          Optional ByVal nowrap As Boolean = False, Optional ByVal width As Integer = 0, Optional ByVal style As String = "",
                                          Optional ByVal valign As HTML_VertAlign = HTML_VertAlign.NONE, Optional ByVal height As Integer = 0, Optional ByVal id As String = "") As String
        Dim s As New StringBuilder("<td")
        If Not String.IsNullOrEmpty(id) Then s.Append(" id='" & HttpUtility.HtmlAttributeEncode(id) & "'")
        If Not String.IsNullOrEmpty(className) Then s.Append(" class='" & HttpUtility.HtmlAttributeEncode(className) & "'")
        If colspan > 1 Then s.Append(" colspan='" & colspan.ToString & "'")
        Dim a As String = AlignText(align)
        If a <> "" Then s.Append(" align='" & a & "'")
        Dim v As String = VAlignText(valign)
        If v <> "" Then s.Append(" valign='" & v & "'")
        If nowrap Then s.Append(" nowrap")
        If width > 0 Then s.Append(" width='" & width.ToString & "%'")
        If height > 0 Then s.Append(" height='" & height.ToString & "'")
        s.Append(StyleOrAttributes(style))
        s.Append(">")
        Return s.ToString
    End Function

    ''' <summary>Opens a table cell with a width (in percent when percent is True, else in pixels).</summary>
    Public Shared Function HTML_StartCellW(ByVal className As String, ByVal colspan As Integer, ByVal width As Integer, ByVal align As HTML_Align,
                                           Optional ByVal nowrap As Boolean = False, Optional ByVal percent As Boolean = False) As String
        Dim s As String = HTML_StartCell(className, colspan, align, nowrap)
        If width > 0 Then s = s.Substring(0, s.Length - 1) & " width='" & width.ToString & If(percent, "%", "") & "'>"
        Return s
    End Function

    Public Shared Function HTML_StartRow(Optional ByVal className As String = "", Optional ByVal style As String = "", Optional ByVal align As HTML_Align = HTML_Align.NONE,
                                         Optional ByVal id As String = "", Optional ByVal valign As HTML_VertAlign = HTML_VertAlign.NONE) As String
        Dim s As New StringBuilder("<tr")
        If Not String.IsNullOrEmpty(id) Then s.Append(" id='" & HttpUtility.HtmlAttributeEncode(id) & "'")
        If Not String.IsNullOrEmpty(className) Then s.Append(" class='" & HttpUtility.HtmlAttributeEncode(className) & "'")
        Dim a As String = AlignText(align)
        If a <> "" Then s.Append(" align='" & a & "'")
        Dim v As String = VAlignText(valign)
        If v <> "" Then s.Append(" valign='" & v & "'")
        s.Append(StyleOrAttributes(style))
        s.Append(">" & vbCrLf)
        Return s.ToString
    End Function

    ''' <summary>Opens a table: border, cell padding, width in percent, style, class, alignment, cell spacing, height (-1/0 = not given).</summary>
    Public Shared Function HTML_StartTable(Optional ByVal border As Integer = 0, Optional ByVal cellpadding As Integer = 0, Optional ByVal width As Integer = 0,
                                           Optional ByVal style As String = "", Optional ByVal className As String = "", Optional ByVal align As HTML_TableAlign = HTML_TableAlign.NONE,
                                           Optional ByVal cellspacing As Integer = -1, Optional ByVal height As Integer = -1) As String
        Dim s As New StringBuilder("<table")
        If Not String.IsNullOrEmpty(className) Then s.Append(" class='" & HttpUtility.HtmlAttributeEncode(className) & "'")
        If border >= 0 Then s.Append(" border='" & border.ToString & "'")
        If cellpadding >= 0 Then s.Append(" cellpadding='" & cellpadding.ToString & "'")
        If cellspacing >= 0 Then s.Append(" cellspacing='" & cellspacing.ToString & "'")
        If width > 0 Then s.Append(" width='" & width.ToString & "%'")
        If height > 0 Then s.Append(" height='" & height.ToString & "'")
        Select Case align
            Case HTML_TableAlign.LEFT : s.Append(" align='left'")
            Case HTML_TableAlign.CENTER : s.Append(" align='center'")
            Case HTML_TableAlign.RIGHT : s.Append(" align='right'")
        End Select
        s.Append(StyleOrAttributes(style))
        s.Append(">" & vbCrLf)
        Return s.ToString
    End Function

    Public Shared Function HTML_StartTableAlign(ByVal border As Integer, ByVal cellpadding As Integer, ByVal width As Integer, ByVal align As Integer) As String
        Return HTML_StartTable(border, cellpadding, width, "", "", CType(align, HTML_TableAlign))
    End Function

#End Region

#Region "Text"

    Public Shared Function AddNBSP(ByVal count As Integer) As String
        Dim s As New StringBuilder
        For i As Integer = 1 To count
            s.Append("&nbsp;")
        Next
        Return s.ToString
    End Function

    ''' <summary>Opens a font tag (color, size, class); the caller closes it with "&lt;/font&gt;".</summary>
    Public Shared Function HTML_Font(ByVal color As String, ByVal size As String, ByVal className As String) As String
        Dim s As String = "<font"
        If Not String.IsNullOrEmpty(color) Then s &= " color='" & HttpUtility.HtmlAttributeEncode(color) & "'"
        If Not String.IsNullOrEmpty(size) Then s &= " size='" & HttpUtility.HtmlAttributeEncode(size) & "'"
        If Not String.IsNullOrEmpty(className) Then s &= " class='" & HttpUtility.HtmlAttributeEncode(className) & "'"
        Return s & ">"
    End Function

    Public Shared Function HTML_StartFont(ByVal color As String) As String
        Return HTML_Font(color, "", "")
    End Function

    Public Shared Function HTML_Graphic(ByVal file As String, ByVal width As Integer, ByVal height As Integer) As String
        Dim s As String = "<img src='" & HttpUtility.HtmlAttributeEncode(If(file, "")) & "' alt='' border='0'"
        If width > 0 Then s &= " width='" & width.ToString & "'"
        If height > 0 Then s &= " height='" & height.ToString & "'"
        Return s & ">"
    End Function

    ''' <summary>Content in a span with the id (shown: False hides it; nowrap: kept on one line).</summary>
    Public Shared Function HTML_WrapSpan(ByVal id As String, ByVal content As String, Optional ByVal shown As Boolean = True, Optional ByVal nowrap As Boolean = False) As String
        Dim st As String = ""
        If Not shown Then st &= "display:none;"
        If nowrap Then st &= "white-space:nowrap;"
        Return "<span id='" & HttpUtility.HtmlAttributeEncode(id) & "'" & If(st = "", "", " style='" & st & "'") & ">" & content & "</span>"
    End Function

    ''' <summary>A configuration byte read as an integer, as 0..255.</summary>
    Public Shared Function CITB(ByVal value As Integer) As Integer
        Return value And &HFF
    End Function

#End Region

#Region "Links"

    ''' <summary>A link showing text, or image when one is given.</summary>
    Public Shared Function AddLink(ByVal url As String, ByVal text As String, Optional ByVal image As String = Nothing, Optional ByVal width As Integer = 0,
                                   Optional ByVal height As Integer = 0, Optional ByVal className As String = "", Optional ByVal target As String = "") As String
        Dim s As New StringBuilder("<a href='" & HttpUtility.HtmlAttributeEncode(If(url, "")) & "'")
        If Not String.IsNullOrEmpty(className) Then s.Append(" class='" & HttpUtility.HtmlAttributeEncode(className) & "'")
        If Not String.IsNullOrEmpty(target) Then s.Append(" target='" & HttpUtility.HtmlAttributeEncode(target) & "'")
        s.Append(">")
        If Not String.IsNullOrEmpty(image) Then
            s.Append("<img src='" & HttpUtility.HtmlAttributeEncode(image) & "' alt='" & HttpUtility.HtmlAttributeEncode(If(text, "")) & "' border='0'")
            If width > 0 Then s.Append(" width='" & width.ToString & "'")
            If height > 0 Then s.Append(" height='" & height.ToString & "'")
            s.Append(">")
        End If
        s.Append(If(text, ""))
        s.Append("</a>")
        Return s.ToString
    End Function

    ''' <summary>A menu link, marked as the current one when selected.</summary>
    Public Shared Function AddFuncLink(ByVal url As String, ByVal text As String, ByVal selected As Boolean) As String
        Return "<a class='" & If(selected, "funclinkselected", "funclink") & "' href='" & HttpUtility.HtmlAttributeEncode(If(url, "")) & "'>" & If(text, "") & "</a>&nbsp;"
    End Function

    ''' <summary>
    ''' A link with an image (imageBase &amp; ".gif", imageBase &amp; "_h.gif" while the pointer is on it);
    ''' the text is shown in color, or hoverColor while the pointer is on it.
    ''' </summary>
    Public Shared Function LinkGraphicButton(ByVal href As String, ByVal imageName As String, ByVal imageBase As String, ByVal text As String,
                                             ByVal width As Integer, ByVal height As Integer, ByVal color As String, ByVal hoverColor As String) As String
        Dim s As New StringBuilder
        Dim img As String = If(imageBase, "") & ".gif"
        Dim imgH As String = If(imageBase, "") & "_h.gif"
        s.Append("<a href='" & HttpUtility.HtmlAttributeEncode(If(href, "")) & "' style='color:#" & HttpUtility.HtmlAttributeEncode(color) & "'")
        s.Append(" onmouseover=""this.style.color='#" & HttpUtility.HtmlAttributeEncode(hoverColor) & "';var i=document.getElementById('" & HttpUtility.HtmlAttributeEncode(imageName) & "');if(i){i.src='" & HttpUtility.HtmlAttributeEncode(imgH) & "';}""")
        s.Append(" onmouseout=""this.style.color='#" & HttpUtility.HtmlAttributeEncode(color) & "';var i=document.getElementById('" & HttpUtility.HtmlAttributeEncode(imageName) & "');if(i){i.src='" & HttpUtility.HtmlAttributeEncode(img) & "';}"">")
        s.Append("<img id='" & HttpUtility.HtmlAttributeEncode(imageName) & "' name='" & HttpUtility.HtmlAttributeEncode(imageName) & "' src='" & HttpUtility.HtmlAttributeEncode(img) & "' alt='" & HttpUtility.HtmlAttributeEncode(If(text, "")) & "' border='0'")
        If width > 0 Then s.Append(" width='" & width.ToString & "'")
        If height > 0 Then s.Append(" height='" & height.ToString & "'")
        s.Append("><br>" & If(text, "") & "</a>")
        Return s.ToString
    End Function

#End Region

#Region "Classic form fields (sent when their form is submitted)"

    Public Shared Function HTML_StartForm(Optional ByVal name As String = "") As String
        Dim s As String = "<form method='post'"
        If Not String.IsNullOrEmpty(name) Then s &= " name='" & HttpUtility.HtmlAttributeEncode(name) & "' id='" & HttpUtility.HtmlAttributeEncode(name) & "'"
        Return s & ">" & vbCrLf
    End Function

    Public Shared Function AddHidden(ByVal name As String, ByVal value As String) As String
        Return "<input type='hidden' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "")) & "'>"
    End Function

    Private Shared Function LabelPrefix(ByVal label As String) As String
        If String.IsNullOrEmpty(label) Then Return ""
        Return label & " "
    End Function

    Public Shared Function FormTextBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal size As Integer) As String
        Return LabelPrefix(label) & "<input type='text' class='formtextbox' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' id='" & HttpUtility.HtmlAttributeEncode(If(name, "")) &
            "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "")) & "'" & If(size > 0, " size='" & size.ToString & "'", "") & ">"
    End Function

    Public Shared Function FormPasswordTextBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal size As Integer) As String
        Return LabelPrefix(label) & "<input type='password' class='formtextbox' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) &
            "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "")) & "'" & If(size > 0, " size='" & size.ToString & "'", "") & ">"
    End Function

    Public Shared Function FormTextArea(ByVal label As String, ByVal name As String, ByVal value As String, ByVal rows As Integer, ByVal cols As Integer,
                                        Optional ByVal [readOnly] As Boolean = False) As String
        Return LabelPrefix(label) & "<textarea class='formtextarea' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' id='" & HttpUtility.HtmlAttributeEncode(If(name, "")) &
            "' rows='" & rows.ToString & "' cols='" & cols.ToString & "'" & If([readOnly], " readonly='readonly'", "") & ">" & HttpUtility.HtmlEncode(If(value, "")) & "</textarea>"
    End Function

    ''' <summary>A button: a submit button of its form (submit True) or a plain button running onClick.</summary>
    Public Shared Function FormButton(ByVal name As String, ByVal value As String, Optional ByVal toolTip As String = "", Optional ByVal onClick As String = "",
                                      Optional ByVal className As String = "formbutton", Optional ByVal submit As Boolean = True, Optional ByVal width As Integer = -1) As String
        Dim s As New StringBuilder
        s.Append("<input type='" & If(submit, "submit", "button") & "' class='" & HttpUtility.HtmlAttributeEncode(If(String.IsNullOrEmpty(className), "formbutton", className)) & "'")
        s.Append(" name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "").Replace(vbTab, " ")) & "'")
        If Not String.IsNullOrEmpty(toolTip) Then s.Append(" title='" & HttpUtility.HtmlAttributeEncode(toolTip.Replace(vbTab, " ")) & "'")
        If Not String.IsNullOrEmpty(onClick) Then s.Append(" onclick=""" & HttpUtility.HtmlAttributeEncode(onClick) & """")
        If width > 0 Then s.Append(" style='width:" & width.ToString & "px'")
        s.Append(">")
        Return s.ToString
    End Function

    ''' <summary>An image that submits its form with name=value.</summary>
    Public Shared Function FormGraphicInputButton(ByVal name As String, ByVal image As String, ByVal value As String, ByVal alt As String, Optional ByVal onClick As String = "") As String
        Dim s As String = "<input type='image' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' src='" & HttpUtility.HtmlAttributeEncode(If(image, "").Replace("\", "/")) &
            "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "")) & "' alt='" & HttpUtility.HtmlAttributeEncode(If(alt, "")) & "' title='" & HttpUtility.HtmlAttributeEncode(If(alt, "")) & "'"
        If Not String.IsNullOrEmpty(onClick) Then s &= " onclick=""" & HttpUtility.HtmlAttributeEncode(onClick) & """"
        Return s & ">"
    End Function

    ''' <summary>A check box sending value when ticked; with submitOnChange a click submits the form.</summary>
    Public Shared Function FormCheckBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal checked As Boolean, Optional ByVal submitOnChange As Boolean = False) As String
        Return "<input type='checkbox' class='formcheckbox' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "")) & "'" &
            If(checked, " checked", "") & If(submitOnChange, " onclick='this.form.submit();'", "") & ">" & If(label, "")
    End Function

    Public Shared Function FormRadio(ByVal label As String, ByVal name As String, ByVal value As String, ByVal checked As Boolean, Optional ByVal submitOnChange As Boolean = False) As String
        Return LabelPrefix(label) & "<input type='radio' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' value='" & HttpUtility.HtmlAttributeEncode(If(value, "").Trim) & "'" &
            If(checked, " checked", "") & If(submitOnChange, " onclick='this.form.submit();'", "") & ">"
    End Function

    ''' <summary>A button that opens url.</summary>
    Public Shared Function FormLinkButton(ByVal url As String, ByVal label As String, Optional ByVal width As Integer = -1) As String
        Return "<input type='button' class='formbutton' value='" & HttpUtility.HtmlAttributeEncode(If(label, "")) & "'" & If(width > 0, " style='width:" & width.ToString & "px'", "") &
            " onclick=""location.href='" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(If(url, ""))) & "';"">"
    End Function

    ''' <summary>
    ''' An image button of the configuration menu: imageBase &amp; "h.gif" when it is the current page,
    ''' imageBase &amp; "n.gif" otherwise; it submits its form with name=label.
    ''' </summary>
    Public Shared Function FormConfButton(ByVal name As String, ByVal imageName As String, ByVal imageBase As String, ByVal label As String,
                                          ByVal selected As Boolean, ByVal height As Integer, ByVal width As Integer) As String
        Dim img As String = If(imageBase, "") & If(selected, "h", "n") & ".gif"
        Return "<input type='image' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' id='" & HttpUtility.HtmlAttributeEncode(If(imageName, "")) & "' src='" & HttpUtility.HtmlAttributeEncode(img) &
            "' value='" & HttpUtility.HtmlAttributeEncode(If(label, "")) & "' alt='" & HttpUtility.HtmlAttributeEncode(If(label, "")) & "' title='" & HttpUtility.HtmlAttributeEncode(If(label, "")) & "'" &
            If(height > 0, " height='" & height.ToString & "'", "") & If(width > 0, " width='" & width.ToString & "'", "") & ">"
    End Function

    ''' <summary>A submit button of an infrared command: name carries the command index, the button shows label.</summary>
    Public Shared Function FormIRButton(ByVal name As String, ByVal label As String) As String
        Return "<input type='submit' class='formbutton' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' value='" & HttpUtility.HtmlAttributeEncode(If(label, "")) & "'>"
    End Function

    ''' <summary>
    ''' A drop list of the first count options with the option at index selected chosen; onChange
    ''' submits the form. With inCells the label and list are two table cells (nowrap: no
    ''' wrapping), otherwise the label is followed by the list; width in pixels when above 0.
    ''' </summary>
    Public Shared Function FormDropDownEx(ByVal label As String, ByVal name As String, ByVal options() As Pair, ByVal count As Integer, ByVal selected As Integer,
                                          ByVal onChange As Boolean, ByVal size As Integer, ByVal inCells As Boolean, ByVal nowrap As Boolean, ByVal width As Integer) As String
        Dim s As New StringBuilder
        Dim td As String = "<td" & If(nowrap, " nowrap", "") & ">"
        If inCells Then s.Append(td & If(label, "") & "</td>" & td) Else s.Append(LabelPrefix(label))
        s.Append("<select class='formdropdown' name='" & HttpUtility.HtmlAttributeEncode(If(name, "")) & "' size='" & Math.Max(size, 1).ToString & "'")
        If width > 0 Then s.Append(" style='width:" & width.ToString & "px'")
        If onChange Then s.Append(" onchange='this.form.submit();'")
        s.Append(">" & vbCrLf)
        If options IsNot Nothing Then
            For i As Integer = 0 To Math.Min(count, options.Length) - 1
                s.Append("<option value='" & HttpUtility.HtmlAttributeEncode(If(options(i).Value, "")) & "'" & If(i = selected, " selected", "") & ">" & If(options(i).Name, "") & "</option>" & vbCrLf)
            Next
        End If
        s.Append("</select>")
        If inCells Then s.Append("</td>")
        Return s.ToString
    End Function

    ' The fields of a plug-in's action/trigger parameters. noNewLinePrev: the previous field asked
    ' to stay on the line; noNewLine: this one does (the caller adds the line breaks);
    ' expandColumns: the field takes the full width.
    Public Shared Function FormCheckBoxEx(ByVal label As String, ByVal name As String, ByVal value As String, ByVal checked As Boolean,
                                          ByVal noNewLinePrev As Boolean, ByVal noNewLine As Boolean, ByVal expandColumns As Boolean) As String
        Return "<span class='plugfield'" & If(expandColumns, " style='display:block'", "") & ">" & FormCheckBox(label, name, value, checked) & "</span>"
    End Function

    Public Shared Function FormTextBoxEx(ByVal label As String, ByVal name As String, ByVal value As String, ByVal width As Integer,
                                         ByVal noNewLinePrev As Boolean, ByVal noNewLine As Boolean, ByVal password As Boolean, ByVal expandColumns As Boolean) As String
        Dim box As String = If(password, FormPasswordTextBox(label, name, value, width), FormTextBox(label, name, value, width))
        Return "<span class='plugfield'" & If(expandColumns, " style='display:block'", "") & ">" & box & "</span>"
    End Function

    Public Shared Function FormPlugTextArea(ByVal label As String, ByVal name As String, ByVal value As String, ByVal width As Integer, ByVal rows As Integer,
                                            ByVal noNewLinePrev As Boolean, ByVal noNewLine As Boolean, ByVal expandColumns As Boolean) As String
        Return "<span class='plugfield'" & If(expandColumns, " style='display:block'", "") & ">" & FormTextArea(label, name, value, Math.Max(rows, 2), Math.Max(width, 10)) & "</span>"
    End Function

#End Region

#Region "Page title and footer"

    ''' <summary>The style sheets of the pages (the user's choice has no effect yet).</summary>
    Public Shared Function AppendStyleSheets(ByVal user As String) As String
        Return PageBuilderAndMenu.clsPageBuilder.StyleTag("/css/jquery-ui.min.css") & PageBuilderAndMenu.clsPageBuilder.StyleTag("/css/site.css")
    End Function

    ''' <summary>The start of a legacy page: document head with onLoad script, then the title bar.</summary>
    Public Shared Function PageTitle(ByVal title As String, ByRef state As StateObject) As String
        Return PageTitle(title, state, "", "", False, False, False, False, False)
    End Function

    Public Shared Function PageTitle(ByVal title As String, ByRef state As StateObject, ByVal headExtra As String, ByVal onLoad As String,
                                     ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean) As String
        Dim user As String = If(state Is Nothing, "", state.UserName)
        Return DocumentStart(title, headExtra, onLoad, user) & TitleBar(title, user, "logotable")
    End Function

    ''' <summary>
    ''' The title bar; when page is Nothing the document start (head, style sheets) comes first,
    ''' otherwise the page builder writes the document and only the bar is returned.
    ''' </summary>
    Public Shared Function PageTitle(ByVal headExtra As String, ByVal title As String, ByVal user As String, ByVal onLoad As String, ByVal s5 As String,
                                     ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean,
                                     ByVal tableClass As String, ByVal page As PageBuilderAndMenu.clsPageBuilder) As String
        If page IsNot Nothing Then Return TitleBar(title, user, tableClass)
        Return DocumentStart(title, headExtra, onLoad, user) & TitleBar(title, user, tableClass)
    End Function

    Private Shared Function DocumentStart(ByVal title As String, ByVal headExtra As String, ByVal onLoad As String, ByVal user As String) As String
        Dim s As New StringBuilder
        s.Append("<!DOCTYPE html>" & vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf)
        s.Append("<meta http-equiv='Content-Type' content='text/html; charset=utf-8'>" & vbCrLf)
        s.Append("<title>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct & " " & StripTags(title)) & "</title>" & vbCrLf)
        s.Append(AppendStyleSheets(user))
        s.Append("<script type='text/javascript' src='/js/jquery.min.js'></script>" & vbCrLf)
        s.Append(If(headExtra, ""))
        s.Append("</head>" & vbCrLf)
        s.Append("<body" & If(String.IsNullOrEmpty(onLoad), "", " onload=""" & HttpUtility.HtmlAttributeEncode(onLoad) & """") & ">" & vbCrLf)
        Return s.ToString
    End Function

    Private Shared Function StripTags(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
    End Function

    Private Shared Function TitleBar(ByVal title As String, ByVal user As String, ByVal tableClass As String) As String
        Dim s As New StringBuilder
        s.Append("<table class='" & HttpUtility.HtmlAttributeEncode(If(String.IsNullOrEmpty(tableClass), "logotable", tableClass)) & "' width='100%' cellpadding='0' cellspacing='0'><tr>")
        s.Append("<td class='titlebar_product'>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct) & "</td>")
        s.Append("<td class='titlebar_title'>" & If(title, "") & "</td>")
        s.Append("<td class='titlebar_user' align='right'>" & If(String.IsNullOrEmpty(user), "", "User: " & HttpUtility.HtmlEncode(user)) & "</td>")
        s.Append("</tr></table>" & vbCrLf)
        Return s.ToString
    End Function

    ''' <summary>A page header with only the title (no menu), e.g. above a plug-in list.</summary>
    Public Shared Function JustHS3Header(ByVal title As String) As String
        Return TitleBar(title, "", "logotable")
    End Function

    ''' <summary>The footer of a page: product and version (showTime adds the server time), then extra.</summary>
    Public Shared Function PageFooter(Optional ByVal showTime As Boolean = False, Optional ByVal extra As String = "") As String
        Dim s As New StringBuilder
        s.Append("<div class='pagefooter'>" & HttpUtility.HtmlEncode(Global_Vars.sOEMProduct))
        Try
            s.Append(" " & HttpUtility.HtmlEncode(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
        Catch ex As Exception
        End Try
        If showTime Then s.Append(" &nbsp; " & HttpUtility.HtmlEncode(Date.Now.ToString))
        s.Append("</div>" & vbCrLf)
        s.Append(If(extra, ""))
        Return s.ToString
    End Function

#End Region

#Region "Timers, counters and selectors"

    ''' <summary>
    ''' Fields to add a new timer ("NewTimer" &amp; unique) and, when current names one, to rename it
    ''' ("TimerRename" &amp; unique). A change posts the field to page (with its form when submitForm).
    ''' </summary>
    Public Shared Function TimerOverlay(ByVal unique As String, Optional ByVal current As String = "", Optional ByVal page As String = "", Optional ByVal submitForm As Boolean = True) As String
        Return NameOverlay("Timer", unique, current, page, submitForm)
    End Function

    ''' <summary>As TimerOverlay for counters ("NewCounter", "CounterRename").</summary>
    Public Shared Function CounterOverlay(ByVal unique As String, Optional ByVal current As String = "", Optional ByVal page As String = "", Optional ByVal submitForm As Boolean = True) As String
        Return NameOverlay("Counter", unique, current, page, submitForm)
    End Function

    Private Shared Function NameOverlay(ByVal kind As String, ByVal unique As String, ByVal current As String, ByVal page As String, ByVal submitForm As Boolean) As String
        Dim s As New StringBuilder
        s.Append("<div class='overlay_" & kind.ToLower & "'>")
        Dim t As New clsJQuery.jqTextBox("New" & kind & unique, "text", "", page, 25, submitForm)
        t.label = "New " & kind & ":"
        s.Append(t.Build)
        If Not String.IsNullOrEmpty(current) Then
            Dim r As New clsJQuery.jqTextBox(kind & "Rename" & unique, "text", current, page, 25, submitForm)
            r.label = " Rename " & HttpUtility.HtmlEncode(current) & " to:"
            s.Append(r.Build)
        End If
        s.Append("</div>")
        Return s.ToString
    End Function

    ''' <summary>
    ''' The filter lists of a status page: locations, second locations (when used) and device
    ''' types, preset from the user's saved selector. Closing a list posts "set_location_",
    ''' "set_location2_" or "type_filter_" &amp; dataKey &amp; ".close" with the chosen entries joined by "|".
    ''' </summary>
    Public Shared Function GetStatusPage_Selectors(ByVal user As String, ByVal dataKey As Integer, ByVal which As clsSelector.D_or_E, ByVal page As String) As String
        Dim locs As New SortedList
        Dim locs2 As New SortedList
        Dim types As New SortedList
        Try
            SetLocationsList(locs, locs2, types, user, True)
        Catch ex As Exception
        End Try
        Dim sel As clsSelector.clsSelectorData = Nothing
        Try
            sel = gSelectors.GetSelector(user, which)
        Catch ex As Exception
            sel = Nothing
        End Try
        Dim s As New StringBuilder
        s.Append(SelectorList("set_location_" & dataKey.ToString, gLocLabel, locs, If(sel Is Nothing, Nothing, sel.Select1), page))
        If bUseLocation2 Then s.Append(SelectorList("set_location2_" & dataKey.ToString, gLocLabel2, locs2, If(sel Is Nothing, Nothing, sel.Select2), page))
        s.Append(SelectorList("type_filter_" & dataKey.ToString, "Type", types, If(sel Is Nothing, Nothing, sel.Select4), page))
        Return s.ToString
    End Function

    Private Shared Function SelectorList(ByVal name As String, ByVal label As String, ByVal entries As SortedList, ByVal chosen() As String, ByVal page As String) As String
        Dim ms As New clsJQuery.jqMultiSelect(name, page, True)
        ms.label = label
        Dim all As Boolean = chosen Is Nothing OrElse chosen.Length = 0
        For Each de As DictionaryEntry In entries
            Dim v As String = CStr(de.Key)
            Dim isSel As Boolean
            If all Then
                isSel = (v = "All")
            Else
                isSel = Array.IndexOf(chosen, v) >= 0
            End If
            ms.AddItem(CStr(de.Value), v, isSel)
        Next
        Return "<span class='selector'>" & ms.Build & "</span> "
    End Function

#End Region

End Class
