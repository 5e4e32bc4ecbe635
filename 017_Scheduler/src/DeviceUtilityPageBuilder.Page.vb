' Builds the HTML of the device management page. GetPage reads the query string and returns one of
' three things: the bare device list (when the status page fetches it), a device's properties, or
' the full status page with its menu bar. The device list filters every device by the hidden flag
' and the user's selectors, then sorts them by the view's column, with name and ref as
' tie-breakers. The Configuration tab posts action edit_device with the device's ref, and its
' location lists are gathered from the locations used across all devices. The smaller helpers
' build per-pair forms, control-use lists and an image dialog, sharing the idindex and iUnique
' counters and the builder's divToUpdate and pageCommands collections.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The device management page: the page itself (status list or a device's properties), the
''' device list, the configuration tab, and the small pieces the other parts of the page use.
''' </summary>
Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>A user's saved sort of the device list (Config\UserSort.bin, JSON).</summary>
    Friend Class SortItems
        ''' <summary>
        ''' Both fields start as empty strings, so an instance that was never filled in reads as ""
        ''' rather than Nothing.
        ''' </summary>
        Public sSortN As String = ""
        Public sSortV As String = ""
    End Class

    ''' <summary>A control of a device with where it goes in the control grid.</summary>
    Friend Class ControlSort
        Public html As String = ""
        Public row As Integer
        Public col As Integer
        Public colspan As Integer
        Public done As Boolean

        ''' <summary>
        ''' A Nothing html is stored as "", so code that joins these pieces into the grid needs no
        ''' null check.
        ''' </summary>
        Public Sub New(ByVal html As String, ByVal row As Integer, ByVal col As Integer, ByVal colspan As Integer, ByVal done As Boolean)
            Me.html = If(html, "")
            Me.row = row
            Me.col = col
            Me.colspan = colspan
            Me.done = done
        End Sub
    End Class

    ''' <summary>A status pair or graphic pair with its position in the device's list of pairs.</summary>
    Friend Class clsSort
        Public index As Integer
        Public vsp As VSVGPairs.VSPair
        Public vgp As VSVGPairs.VGPair
    End Class

#Region "The page"

    ''' <summary>
    ''' The GET of the page: getmaincontent=yes gives the device list (loaded by the status page),
    ''' ref=N (or edit=1 without ref for a new device) the device's properties, otherwise the
    ''' status page. hidemarked=yes/no shows or hides the devices marked hidden, polldevices=yes
    ''' asks the plug-ins for the status of their devices first.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        ' A Nothing query string becomes an empty collection, so every key lookup below returns
        ' Nothing instead of throwing.
        Dim parts As Specialized.NameValueCollection = HttpUtility.ParseQueryString(If(queryString, ""))
        Dim user As String = If(state.UserName, "")

        ' An absent key gives Nothing, and VB's string "=" treats Nothing as "", so missing
        ' parameters simply fail these tests. This branch returns before hidemarked and
        ' polldevices are read, so those have no effect on a list fetch.
        If parts("getmaincontent") = "yes" Then
            ' When there is no view state yet, a fresh one is created and registered with
            ' gSelectors before the list is built.
            Dim VD As clsSelector.clsViewSortStateData = VD_temp
            If VD Is Nothing Then
                VD = New clsSelector.clsViewSortStateData
                gSelectors.SDAdd(VD)
            End If
            Return GetStatusPage_MainContent(user, VD)
        End If

        ' This runs only for full-page requests, because the list fetch above has already
        ' returned.
        Me.reset()
        UsesJqAll = True

        ' The choice is saved with SaveConfigSetting as well as set in memory. Any value other
        ' than yes or no leaves the current setting as it is.
        If parts("hidemarked") = "yes" Then
            gHideDevices = True
            SaveConfigSetting("BravoBex", "Settings", "gHideDevices", "True", False, "")
        ElseIf parts("hidemarked") = "no" Then
            gHideDevices = False
            SaveConfigSetting("BravoBex", "Settings", "gHideDevices", "False", False, "")
        End If

        ' Only devices with a non-empty HSInterface are polled. An exception from one plug-in is
        ' swallowed, so the other devices are still polled and the page still renders.
        If parts("polldevices") = "yes" Then
            For Each dv As DeviceClass In AllDevices()
                Try
                    If dv.HSInterface <> "" Then gHSPI.PollPluginDevice(dv)
                Catch ex As Exception
                End Try
            Next
        End If

        Dim body As New StringBuilder
        Dim ref As Integer = 0
        ' Val reads the leading number, so ref=12abc gives 12 and a non-numeric value gives 0. A
        ' number beyond the Integer range makes CInt throw.
        If parts("ref") IsNot Nothing Then ref = CInt(Val(parts("ref")))
        ' dvref is consulted only when ref is absent or parses to 0.
        If parts("dvref") IsNot Nothing AndAlso ref = 0 Then ref = CInt(Val(parts("dvref")))
        ' With edit=1, ref may stay 0; that is the case of a device being added rather than an
        ' existing one.
        If ref <> 0 OrElse parts("edit") = "1" Then
            backto = PAGE_NAME
            ' With no tab parameter, the properties open on the Configuration tab.
            Dim tab As String = If(parts("tab"), "Configuration")
            body.Append(DeviceProperties(ref, user, state.UserRights, tab, parts("plugin") IsNot Nothing, parts("newdev") = "true", If(parts("plugin"), "")))
        Else
            backto = PAGE_NAME
            body.Append(AddMenuBar())
            body.Append(GetStatusPage(state, parts))
        End If
        ' These two empty divs go on every full page as placeholders that dialogs built later can
        ' be written into.
        body.Append(DivStart("dyndialog", "", True, True, "", "", PAGE_NAME) & DivEnd())
        body.Append(DivStart("textinputdialog", "", True, True, "", "", PAGE_NAME) & DivEnd())
        AddBody(body.ToString)
        Return BuildPage()
    End Function

    ''' <summary>
    ''' The device list: a header row (the column names link to a sort) and one row per device
    ''' that the user's selectors match, sorted as the view says. Devices marked hidden are left
    ''' out while marked devices are hidden or for a user without full rights.
    ''' </summary>
    Private Function GetStatusPage_MainContent(ByVal UserName As String, ByRef VD As clsSelector.clsViewSortStateData) As String
        Dim stb As New StringBuilder
        ' VD is ByRef, so a view state created here is also handed back to the caller.
        If VD Is Nothing Then
            VD = New clsSelector.clsViewSortStateData
            gSelectors.SDAdd(VD)
        End If
        Dim devs As New List(Of DeviceClass)
        For Each dv As DeviceClass In AllDevices()
            ' A hidden device is dropped whenever hiding is on, or whenever the user lacks admin
            ' access. An admin therefore sees hidden devices only while gHideDevices is False.
            If CBool(dv.Misc And Enums.dvMISC.HIDDEN) AndAlso (gHideDevices OrElse Not CheckUserAccess(USER_ADMIN)) Then Continue For
            Try
                ' If the selector match throws, the Catch swallows it and execution falls through
                ' to devs.Add, so the device is kept, not dropped.
                If Not gSelectors.MatchesSelectors(dv, UserName) Then Continue For
            Catch ex As Exception
            End Try
            devs.Add(dv)
        Next

        ' The sort name is lower-cased so it matches the Case labels below; a Nothing name becomes
        ' "".
        Dim sortName As String = ""
        If VD.DeviceSort.Name IsNot Nothing Then sortName = VD.DeviceSort.Name.ToLower
        ' With no sort column, the order is forced to ascending regardless of bSortASC.
        Dim asc As Boolean = VD.bSortASC OrElse sortName = ""
        ' The comparer uses the chosen column first, then the name (case-insensitive), then the
        ' ref, so the order is fully determined. Unknown names, including "name", fall to Case
        ' Else with r = 0 and therefore sort by name and ref.
        devs.Sort(Function(a, b)
                      Dim r As Integer
                      Select Case sortName
                          Case "status" : r = a.HSdevValue.CompareTo(b.HSdevValue)
                          Case "location" : r = String.Compare(a.HSLocation, b.HSLocation, True)
                          Case "location2" : r = String.Compare(a.HSLocation2, b.HSLocation2, True)
                          Case "address" : r = String.Compare(a.HSAddress, b.HSAddress, True)
                          Case "type" : r = String.Compare(a.HSDevice_Type_String, b.HSDevice_Type_String, True)
                          Case "lastchange" : r = a.HSLast_Change.CompareTo(b.HSLast_Change)
                          Case Else : r = 0
                      End Select
                      If r = 0 Then r = String.Compare(a.HSName, b.HSName, True)
                      If r = 0 Then r = a.HSRef.CompareTo(b.HSRef)
                      ' Descending negates the whole result, tie-breakers included. For example,
                      ' on location descending, two Kitchen devices named A and B compare as -1,
                      ' which is negated to 1, so B comes first.
                      Return If(asc, r, -r)
                  End Function)

        ' gWideScreen only changes the CSS class of the table.
        If gWideScreen Then
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table_99_percent", Nothing, -1, -1))
        Else
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table", Nothing, -1, -1))
        End If
        stb.Append("<tr>")
        stb.Append(HeaderCell("", ""))
        If gEnableDeviceRefColumn Then stb.Append(HeaderCell("Ref", ""))
        If gColShowDeviceImage Then stb.Append(HeaderCell("", ""))
        stb.Append(HeaderCell("Status", "status"))
        stb.Append(HeaderCell("Category", ""))
        ' The order of the two location columns follows bLocationFirst, and the second one appears
        ' only when bUseLocation2 is set.
        If bLocationFirst Then
            stb.Append(HeaderCell(gLocLabel, "location"))
            If bUseLocation2 Then stb.Append(HeaderCell(gLocLabel2, "location2"))
        Else
            If bUseLocation2 Then stb.Append(HeaderCell(gLocLabel2, "location2"))
            stb.Append(HeaderCell(gLocLabel, "location"))
        End If
        stb.Append(HeaderCell("Name", "name"))
        If gColCode Then stb.Append(HeaderCell("Address", "address"))
        If gColType Then stb.Append(HeaderCell("Type", "type"))
        If gColLastChange Then stb.Append(HeaderCell("Last Change", "lastchange"))
        stb.Append(HeaderCell("Control", ""))
        stb.Append("</tr>" & vbCrLf)

        ' The row counter drives the alternating tablecell/tablecellalt classes. It advances even
        ' when a row fails, so the striping stays regular.
        Dim row As Integer = 0
        For Each dv As DeviceClass In devs
            Try
                stb.Append(GetStatusRow(dv, VD, If(row Mod 2 = 0, "tablecell", "tablecellalt")))
            Catch ex As Exception
                ' A device whose row throws gets a single cell spanning VD.NumCols instead,
                ' holding its HTML-encoded name and the error message. The rest of the table still
                ' renders.
                stb.Append("<tr><td colspan='" & VD.NumCols.ToString & "'>" & HttpUtility.HtmlEncode(dv.HSName & ": " & ex.Message) & "</td></tr>" & vbCrLf)
            End Try
            row += 1
        Next
        ' An empty result still yields a complete table with one spanning "No devices" row.
        If devs.Count = 0 Then
            stb.Append("<tr><td class='tablecell' colspan='" & VD.NumCols.ToString & "'>No devices</td></tr>" & vbCrLf)
        End If
        stb.Append("</table>" & vbCrLf)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' A header with no sort key is a plain cell.
    ''' </summary>
    Private Shared Function HeaderCell(ByVal text As String, ByVal sortby As String) As String
        If sortby = "" Then Return Web_UI_Util.HTML_StartCell("tablecolumn", 1) & If(text, "") & "</td>"
        ' A sortable header gets two links: the name sorts ascending and the ▼ sorts with
        ' sortorder=dec. For example, HeaderCell("Type","type") links to
        ' deviceutility?sortby=type&sortorder=asc and to the same URL with sortorder=dec.
        Return Web_UI_Util.HTML_StartCell("tablecolumn", 1) &
            "<a href='deviceutility?sortby=" & sortby & "&sortorder=asc'>" & HttpUtility.HtmlEncode(If(text, "")) & "</a>" &
            " <a href='deviceutility?sortby=" & sortby & "&sortorder=dec'>&#9660;</a></td>"
    End Function

#End Region

#Region "Device properties"

    ''' <summary>
    ''' The Configuration tab of a device: its name, locations, voice command and the flags, each
    ''' posted (action edit_device, with the device's ref) when it changes, and the buttons Done,
    ''' Delete (and Cancel for a device being added).
    ''' </summary>
    Private Function DeviceConfig(ByRef dv As DeviceClass, ByVal AddingDevice As Boolean, ByVal user As String) As String
        Dim stb As New StringBuilder
        ' For a Nothing device, this message text is returned in place of the form.
        If dv Is Nothing Then Return "Bad or missing device reference was passed to this page."
        ' The form id carries the device's ref, so the form names a single device.
        Dim formId As String = "devconfig_" & dv.HSRef.ToString
        stb.Append(FormStart(formId, formId, "post", ""))
        ' The hidden action and ref fields are what tell the post handler which device to change.
        stb.Append("<input name='action' value='edit_device' type='hidden'>")
        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
        stb.Append(HTML_StartTable(0, 2, 100, "", "full_width_table"))

        ' name
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & "Name" & "</td>" & HTML_StartCell("tablecell", 1))
        Dim tbName As New clsJQuery.jqTextBox("devname", "text", dv.HSName, PAGE_NAME, 40, True)
        ' Controls share plain names such as devname, but each id gets a _ref suffix.
        tbName.id = "devname_" & dv.HSRef.ToString
        stb.Append(tbName.Build)
        stb.Append("</td></tr>" & vbCrLf)

        ' locations
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & HttpUtility.HtmlEncode(gLocLabel) & "</td>" & HTML_StartCell("tablecell", 1))
        ' The location list sits in a div with a fixed id, next to a button for adding a new
        ' location.
        stb.Append(DivStart("locationdroplist", "") & locationDropListDiv(dv, user) & DivEnd())
        Dim bLoc As New clsJQuery.jqButton("but_new_location", "New " & gLocLabel, PAGE_NAME, True)
        stb.Append(bLoc.Build)
        stb.Append("</td></tr>" & vbCrLf)
        ' The second-location row is built only when bUseLocation2 is set.
        If bUseLocation2 Then
            stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & HttpUtility.HtmlEncode(gLocLabel2) & "</td>" & HTML_StartCell("tablecell", 1))
            stb.Append(DivStart("location2droplist", "") & location2DropListDiv(dv, user) & DivEnd())
            Dim bLoc2 As New clsJQuery.jqButton("but_new_location2", "New " & gLocLabel2, PAGE_NAME, True)
            stb.Append(bLoc2.Build)
            stb.Append("</td></tr>" & vbCrLf)
        End If

        ' voice command
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & "Voice Command" & "</td>" & HTML_StartCell("tablecell", 1))
        Dim tbVoice As New clsJQuery.jqTextBox("voice_command_text", "text", dv.HSVoiceCommand, PAGE_NAME, 40, True)
        stb.Append(tbVoice.Build)
        stb.Append("</td></tr>" & vbCrLf)

        ' note
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & "Note" & "</td>" & HTML_StartCell("tablecell", 1))
        ' The note link is wrapped in a div whose id carries the device's ref.
        stb.Append(DivStart("noteimage_" & dv.HSRef.ToString, "") & BuildUserNoteSpan(dv) & DivEnd())
        stb.Append("</td></tr>" & vbCrLf)

        ' the flags
        Dim flags As New List(Of String()) From {
            New String() {"dvmisc_statusonly", "Status Only (no controls)", If(dv.dvMISC_Check(Enums.dvMISC.STATUS_ONLY), "1", "")},
            New String() {"dvmisc_dimmable", "Dimmable", If(dv.HSCan_Dim, "1", "")},
            New String() {"hide_device", "Hide from view", If(dv.dvMISC_Check(Enums.dvMISC.HIDDEN), "1", "")},
            New String() {"hide_device_mobile", "Hide from mobile", If(dv.dvMISC_Check(Enums.dvMISC.HIDE_IN_MOBILE), "1", "")},
            New String() {"no_logging", "Do not log changes", If(dv.dvMISC_Check(Enums.dvMISC.NO_LOG), "1", "")},
            New String() {"voice_command", "Voice command", If(dv.dvMISC_Check(Enums.dvMISC.AUTO_VOICE_COMMAND), "1", "")},
            New String() {"voice_confirm", "Confirm voice command", If(dv.dvMISC_Check(Enums.dvMISC.CONFIRM_VOICE_COMMAND), "1", "")},
            New String() {"is_light", "Is a light", If(dv.dvMISC_Check(Enums.dvMISC.IS_LIGHT), "1", "")},
            New String() {"include_pf", "Include in power failure recovery", If(dv.dvMISC_Check(Enums.dvMISC.INCLUDE_POWERFAIL), "1", "")},
            New String() {"use_popup", "Controls in a pop-up", If(dv.dvMISC_Check(Enums.dvMISC.CONTROL_POPUP), "1", "")},
            New String() {"no_lastchange_update", "Setting the value does not change Last Change", If(dv.dvMISC_Check(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE), "1", "")}}
        ' Each entry is {control name, label, "1" when set or "" when not}. Dimmable reads
        ' HSCan_Dim, while the other entries read dvMISC bits.
        For Each f As String() In flags
            stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & f(1) & "</td>" & HTML_StartCell("tablecell", 1))
            ' Each checkbox is named by its flag and given the id name_ref, and it starts checked
            ' when the third element is "1".
            Dim cb As New clsJQuery.jqCheckBox(f(0), "", PAGE_NAME, True, True)
            cb.id = f(0) & "_" & dv.HSRef.ToString
            cb.checked = (f(2) = "1")
            stb.Append(cb.Build)
            stb.Append("</td></tr>" & vbCrLf)
        Next

        ' images
        Dim imgLarge As String = ""
        ' Errors from GetDeviceImagePaths are swallowed, so the image buttons are built either
        ' way.
        Dim imgSmall As String = ""
        Try
            GetDeviceImagePaths(dv, imgLarge, imgSmall, False, False)
        Catch ex As Exception
        End Try
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 1) & "Images" & "</td>" & HTML_StartCell("tablecell", 1))
        Dim bImgL As New clsJQuery.jqButton("deveditdeviceimagelarge", "Large image...", PAGE_NAME, True)
        stb.Append(bImgL.Build & " ")
        Dim bImgS As New clsJQuery.jqButton("deveditdeviceimagesmall", "Small image...", PAGE_NAME, True)
        stb.Append(bImgS.Build)
        stb.Append("</td></tr>" & vbCrLf)

        ' buttons
        stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 2))
        Dim bDone As New clsJQuery.jqButton("devdone", "Done", PAGE_NAME, True)
        stb.Append(bDone.Build & " ")
        ' Cancel is offered only while a device is being added; Done and Delete always appear.
        If AddingDevice Then
            Dim bCancel As New clsJQuery.jqButton("devcancel", "Cancel", PAGE_NAME, True)
            stb.Append(bCancel.Build & " ")
        End If
        Dim bDel As New clsJQuery.jqButton("devdelete", "Delete", PAGE_NAME, True)
        stb.Append(bDel.Build)
        stb.Append("</td></tr>" & vbCrLf)

        stb.Append("</table>" & vbCrLf)
        stb.Append(FormEnd())
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Collects the distinct first or second location of every device, with Nothing counted as "".
    ''' </summary>
    Private Shared Function LocationNames(ByVal second As Boolean) As List(Of String)
        Dim l As New List(Of String)
        For Each d As DeviceClass In AllDevices()
            Dim s As String = If(second, d.HSLocation2, d.HSLocation)
            If s Is Nothing Then s = ""
            ' Duplicates are detected with a case-sensitive Contains, so "Kitchen" and "kitchen"
            ' both end up in the list.
            If Not l.Contains(s) Then l.Add(s)
        Next
        ' The sort ignores case, so differently cased names land next to each other.
        l.Sort(StringComparer.OrdinalIgnoreCase)
        Return l
    End Function

    Private Function LocationDropList(ByVal dv As DeviceClass, ByVal name As String, ByVal current As String, ByVal second As Boolean) As String
        Dim dl As New clsJQuery.jqDropList(name, PAGE_NAME, True)
        dl.id = name & "_" & dv.HSRef.ToString
        Dim names As List(Of String) = LocationNames(second)
        ' The device's own location is appended after the sort, so a value no device uses shows up
        ' last. For example, {"", "Den", "Kitchen"} with current "Porch" lists Porch at the end.
        If Not names.Contains(If(current, "")) Then names.Add(If(current, ""))
        For Each s As String In names
            ' The item equal to the current value (Nothing counted as "") is the one marked
            ' selected.
            dl.AddItem(s, s, s = If(current, ""))
        Next
        Return dl.Build
    End Function

    ''' <summary>The drop list of the first location (posted with the device form).</summary>
    Private Function locationDropListDiv(ByRef dv As DeviceClass, ByVal user As String) As String
        ' Returns "" for a Nothing device; the second-location list below does the same.
        If dv Is Nothing Then Return ""
        Return LocationDropList(dv, "location", dv.HSLocation, False)
    End Function

    ''' <summary>The drop list of the second location (posted with the device form).</summary>
    Private Function location2DropListDiv(ByRef dv As DeviceClass, ByVal user As String) As String
        If dv Is Nothing Then Return ""
        Return LocationDropList(dv, "location2", dv.HSLocation2, True)
    End Function

    ''' <summary>
    ''' The device's note: the start of the text (or "Add note") as a link that opens the note
    ''' dialog (button "note_" &amp; ref).
    ''' </summary>
    Private Function BuildUserNoteSpan(ByRef dv As DeviceClass) As String
        If dv Is Nothing Then Return ""
        Dim note As String = If(dv.HSUserNote, "")
        ' A blank or whitespace-only note shows "Add note". A note over 40 characters shows its
        ' first 40 followed by "...", so a 50-character note loses its last 10 characters.
        Dim shown As String = If(note.Trim = "", "Add note", If(note.Length > 40, note.Substring(0, 40) & "...", note))
        ' The shown text is HTML-encoded before it becomes the button label.
        Dim b As New clsJQuery.jqButton("note_" & dv.HSRef.ToString, HttpUtility.HtmlEncode(shown), PAGE_NAME, False)
        b.hyperlink = True
        ' The tooltip holds the full note, including any part cut from the label.
        b.toolTip = note
        Return b.Build
    End Function

    ''' <summary>
    ''' Opens a dialog to choose an image file under html/images (the file tree is answered by
    ''' this page's post with dir=); the chosen path is posted with the given values.
    ''' </summary>
    Private Function BuildAndShowFileSelectionDialog(ByVal path As String, ByVal dialogDIV As String, ByVal page As String,
                                                     ByVal values As clsPageBuilder.clsKeyValueCollection, ByVal size_width As String, ByVal size_height As String,
                                                     ByVal enablesizing As Boolean, ByVal small As Boolean) As String
        Dim stb As New StringBuilder
        ' The tree is started only when the fileTree plug-in is loaded, with its root at
        ' html/images/ and this page answering its requests. A click strips the first 'html/' from
        ' the path, so html/images/a.png becomes images/a.png, and then fills the path box and the
        ' preview.
        stb.Append("<script type='text/javascript'>$(function(){if($.fn.fileTree){$('#files').fileTree({root:'html/images/',script:'" & page & "'},function(file){" &
                   "file=file.replace('html/','');$('#_filepath').val(file);$('#image').attr('src',file);});}});</script>" & vbCrLf)
        stb.Append(FormStart("fileselectiondialog", "controlform", "post", ""))
        ' Each supplied key/value pair is carried along as an encoded hidden input, so it is
        ' posted back together with the chosen path.
        If values IsNot Nothing Then
            For Each kv As clsPageBuilder.clsKeyValue In values.col
                stb.Append("<input name='" & HttpUtility.HtmlAttributeEncode(kv.Key) & "' value='" & HttpUtility.HtmlAttributeEncode(kv.Value) & "' type='hidden'>")
            Next
        End If
        stb.Append(If(small, "Small", "Large") & " image:<br>" & vbCrLf)
        stb.Append("<input id='_filepath' name='path' size='50' value='" & HttpUtility.HtmlAttributeEncode(If(path, "")) & "'>")
        ' The size inputs appear only when enablesizing is set, but the preview image below uses
        ' size_width and size_height in every case.
        If enablesizing Then
            stb.Append("<br>Image Width:<br><input id='_sizewidth' name='sizewidth' value='" & HttpUtility.HtmlAttributeEncode(size_width) & "'>")
            stb.Append("<br>Image Height:<br><input id='_sizeheight' name='sizeheight' value='" & HttpUtility.HtmlAttributeEncode(size_height) & "'>")
        End If
        stb.Append("<br><br><img id='image' class='filetree-image' height='" & HttpUtility.HtmlAttributeEncode(size_height) & "' width='" & HttpUtility.HtmlAttributeEncode(size_width) & "' src='" & HttpUtility.HtmlAttributeEncode(If(path, "")) & "'/><br><br>")
        stb.Append(DivStart("files", "class='filetreeview'") & DivEnd())
        stb.Append(clsJQuery.AddDialog(dialogDIV, "", 0, True, page, "", "Select Image", "Submit", -1, -1, False, False, False))
        stb.Append(FormEnd())
        ' The dialog markup is not returned. It is added to divToUpdate under dialogDIV, and an
        ' opendialog command is added for that div, so callers must rely on those collections
        ' rather than the empty return value.
        Me.divToUpdate.Add(dialogDIV, stb.ToString)
        Me.pageCommands.Add("opendialog", dialogDIV)
        Return ""
    End Function

#End Region

#Region "Status graphics pieces"

    ''' <summary>
    ''' A table cell holding a small form (ref, index and action) with a text box named
    ''' action_index that posts the form when it changes; label is shown before it.
    ''' </summary>
    Private Function AddCell(ByVal label As String, ByVal action As String, ByVal value As String, ByVal index As Integer, ByVal dv As DeviceClass,
                             ByVal size As Integer, Optional ByVal pair As VSVGPairs.VSPair = Nothing) As String
        Dim stb As New StringBuilder
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.NONE, True))
        ' Every cell gets its own form, numbered from idindex, and the counter is advanced
        ' straight after so the next cell's form id differs.
        stb.Append(FormStart("deviceutility_form" & idindex.ToString, "controlform"))
        idindex += 1
        stb.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
        stb.Append("<input name='action' value='" & HttpUtility.HtmlAttributeEncode(action) & "' type='hidden'>")
        stb.Append("<input name='index' value='" & index.ToString & "' type='hidden'>")
        ' controluse is posted only when a pair is given, as the enum's numeric value.
        If pair IsNot Nothing Then
            stb.Append("<input name='controluse' value='" & CInt(pair.ControlUse).ToString & "' type='hidden'>")
        End If
        If Not String.IsNullOrEmpty(label) Then stb.Append(label & " ")
        ' The text box is named action_index, and its id adds the device's ref. For example,
        ' action "value" with index 2 on device 15 gives name value_2 and id value_2_15.
        Dim tb As New clsJQuery.jqTextBox(action & "_" & index.ToString, "text", If(value, ""), PAGE_NAME, size, True)
        tb.id = action & "_" & index.ToString & "_" & dv.HSRef.ToString
        stb.Append(tb.Build)
        stb.Append(FormEnd())
        stb.Append("</td>")
        Return stb.ToString
    End Function

    ''' <summary>The choice of what a control pair is used for (posted as controluse).</summary>
    Private Function BuildControlUseDropList(ByVal pair As VSVGPairs.VSPair, ByVal index As Integer) As clsJQuery.jqDropList
        Dim dl As New clsJQuery.jqDropList("controluse_" & index.ToString, PAGE_NAME, True)
        ' The shared iUnique counter makes each list's id distinct even when the same index
        ' recurs.
        dl.id = "controluse_" & index.ToString & "_" & iUnique.ToString
        iUnique += 1
        ' One item is added per ePairControlUse member. Its text is the member name with
        ' underscores turned into spaces, and its value is the member's numeric value.
        For Each v As ePairControlUse In [Enum].GetValues(GetType(ePairControlUse))
            ' An item is selected only when a pair is given and its ControlUse equals that member,
            ' so a Nothing pair leaves no item selected.
            dl.AddItem([Enum].GetName(GetType(ePairControlUse), v).Replace("_", " "), CInt(v).ToString, pair IsNot Nothing AndAlso pair.ControlUse = v)
        Next
        Return dl
    End Function

    ''' <summary>
    ''' A long word cut into pieces of at most len characters with line breaks, so it can wrap.
    ''' </summary>
    Private Shared Function BreakString(ByVal s As String, ByVal len As Integer) As String
        ' Nothing returns "". A len below 1, or a string no longer than len, comes back unchanged.
        If s Is Nothing Then Return ""
        If len < 1 OrElse s.Length <= len Then Return s
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < s.Length
            ' A "<br>" goes before every piece except the first, so "ABCDEFGHIJ" with len 4
            ' becomes "ABCD<br>EFGH<br>IJ".
            If i > 0 Then sb.Append("<br>")
            sb.Append(s.Substring(i, Math.Min(len, s.Length - i)))
            i += len
        End While
        Return sb.ToString
    End Function

#End Region

End Class
