' Builds the HTML page that lists events and streams it to the client. It first settles which
' group or remembered device to show. It then writes the client scripts for selecting events and
' running bulk operations, and sorts every event into either a trigger-type view or a name-sorted
' view, with one row per event from GetEventsPage_EventRow. Selection state lives in module-level
' values outside this function (gSelectedGroupWeb with two history slots, gDVRef, FullEvList), so
' each call both reads and updates what earlier requests left there. The header and the rows go
' out through gWebServer.tcp_start_send as they are built, while the bottom form, the hidden
' operation panels, the onLoad script and the footer are returned as a string. In the browser,
' checkbox clicks build a comma list in evlsform.evoplinklist, the operation dropdown copies it
' into the chosen panel's form, and that form posts the list with an evop code.
Imports System.Text
Imports Scheduler.Classes

Partial Module Web_UI_Events

    ''' <summary>
    ''' state is passed ByRef and supplies the request's name/value pairs (tPair), the user name for
    ''' the saved sort setting and the bookmark to jump to; it is also the target of every send.
    ''' DVRef only takes effect when UseDVRef is True; otherwise the page uses whatever gDVRef
    ''' already holds. The function returns the remaining page markup, or an empty string when the
    ''' guest check has already sent a complete page.
    ''' </summary>
    Friend Function GetEventsPage(ByRef state As StateObject, Optional ByVal url As String = "", Optional ByVal DVRef As DeviceClass = Nothing, Optional ByVal UseDVRef As Boolean = False) As String
        ' page_data is the build buffer and, after the first send, also the per-chunk send buffer.
        ' strbm_date collects the section anchors that were actually written, and sortList holds
        ' the events keyed for the chosen view.
        Dim page_data As New StringBuilder
        Dim body_data As String
        Dim l_bDateTrigHeader As Boolean = False
        Dim evName As String
        Dim DV As DeviceClass = Nothing
        Dim ev As EventClass = Nothing
        Dim evEnum As clsEventEnumeration
        Dim strDummy As String = ""
        Dim strTDData As String = ""
        Dim strTriggerHeader As String = ""
        Dim strbm_date As String = ""
        Dim strLocEvent As String = ""
        Dim blTTSortOpt As Boolean = False
        Dim l_loc As Integer
        Dim boolGroupTF As Boolean
        Dim bTTShow As Boolean = True
        Dim sortList As SortedList = New SortedList
        Dim strSort As String = ""
        Dim lastPIevtgrp As String = ""

        ' On Error Resume Next covers the whole function, so a statement that throws is skipped
        ' and execution continues. This is why Err is cleared before the device lookups. It is
        ' also why a failed sort-key calculation keeps the earlier key value, and why a duplicate
        ' sortList key silently drops that event from the page.
        On Error Resume Next

        ' gDVRef is replaced only when a device is passed and UseDVRef is True. A call without
        ' those keeps the device chosen by an earlier request, and the group dropdown and the
        ' device-reference filters below still use it.
        If DVRef IsNot Nothing Then
            If UseDVRef Then
                gDVRef = DVRef
            End If
        End If

        ' FullEvList starts empty for each page. Whatever it holds when the bottom form is built
        ' becomes the hidden fullevlist field that checkemall splits on commas.
        FullEvList = ""

        ' Spaces are stripped so that "asort = 1" still matches. The search uses a lower-cased
        ' copy but Mid reads strDummy itself; both strings have the same length, so the position
        ' carries over. l_loc is 1-based, and 0 means there is no asort parameter.
        If Len(url.Trim) > 0 Then
            strDummy = Replace(url, " ", "")
            l_loc = InStr(strDummy.ToLower, "asort")
        Else
            l_loc = 0
        End If

        bTTShow = True

        ' An asort parameter overrides the saved preference (bTTShow False). The digit sits six
        ' characters after the start of "asort", just past "asort=". For "evls&asort=1", InStr
        ' gives 6, Mid reads position 12, Val gives 1 and the sorted view is chosen; any other
        ' character, or none, selects the trigger view.
        If (l_loc > 0) Then
            bTTShow = False
            If Val(Mid(strDummy, l_loc + 6, 1)) = 1 Then
                blTTSortOpt = True
            Else
                blTTSortOpt = False
            End If
        End If

        ' SetGroupsList runs before gGroupsList is read below, both for validating the selection
        ' and for building the dropdown.
        SetGroupsList()

        Dim bAllGroups As Boolean = False
        ' Scans the request pairs for "group". Several occurrences are allowed and each later one
        ' overwrites gSelectedGroupWeb. The exception is "All Groups", which stops the scan at
        ' once and sets bAllGroups so the dropdown later selects that slot.
        If state.tPair Is Nothing Then
            'do nothing
        Else
            ' l_loc is reused, first as the pair count and then as the loop index over
            ' state.tPair.
            l_loc = state.tPair.Length
            If l_loc > 0 Then
                For l_loc = 0 To UBound(state.tPair)
                    If (state.tPair(l_loc).Name = "group") Then
                        gSelectedGroupWeb = state.tPair(l_loc).Value
                        If gSelectedGroupWeb = "All Groups" Then
                            bAllGroups = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Checks the selected group against the values of gGroupsList, ignoring case and
        ' surrounding spaces. "(Device Reference)" is accepted only while gDVRef holds a device.
        ' An unknown name falls back to the previous group, then to the one before it, and finally
        ' to "All Groups".
        If gSelectedGroupWeb = "All Groups" Then
            bAllGroups = True
        ElseIf gSelectedGroupWeb = "(Device Reference)" And gDVRef IsNot Nothing Then
            boolGroupTF = True
        Else
            boolGroupTF = False
            For Each kvp As DictionaryEntry In gGroupsList
                strDummy = kvp.Value
                If strDummy.ToUpper = gSelectedGroupWeb.Trim.ToUpper Then
                    boolGroupTF = True
                    Exit For
                End If
            Next

            If Not boolGroupTF Then
                'check previous group
                For Each kvp As DictionaryEntry In gGroupsList
                    strDummy = kvp.Value
                    If strDummy.ToUpper = gSelectedGroupWebPrev.Trim.ToUpper Then
                        boolGroupTF = True
                        gSelectedGroupWeb = gSelectedGroupWebPrev
                        Exit For
                    End If
                Next

                If Not boolGroupTF Then
                    'check previous previous group
                    For Each kvp As DictionaryEntry In gGroupsList
                        strDummy = kvp.Value
                        If strDummy.ToUpper = gSelectedGroupWebPrevPrev.Trim.ToUpper Then
                            boolGroupTF = True
                            gSelectedGroupWeb = gSelectedGroupWebPrevPrev
                            Exit For
                        End If
                    Next

                    If Not boolGroupTF Then
                        'set to default group "All Groups"
                        gSelectedGroupWeb = "All Groups"
                    End If
                End If
            End If
        End If

        ' Seeds both history slots with the current group on the first call, or whenever the
        ' previous slot is empty, so the fallbacks above have something to compare against next
        ' time.
        If gSelectedGroupWebPrev Is Nothing OrElse gSelectedGroupWebPrev.Trim = "" Then
            gSelectedGroupWebPrev = gSelectedGroupWeb
            gSelectedGroupWebPrevPrev = gSelectedGroupWeb
        End If

        ' Shifts the two-slot history when a different named group is chosen. For example, Prev
        ' "Lights" and PrevPrev "Garage" with a new choice "Pool" gives PrevPrev "Lights" and Prev
        ' "Pool". "All Groups" never enters the history, so a later fallback restores the last
        ' specific group.
        If (gSelectedGroupWeb <> gSelectedGroupWebPrev) And (gSelectedGroupWeb <> "All Groups") Then
            gSelectedGroupWebPrevPrev = gSelectedGroupWebPrev
            gSelectedGroupWebPrev = gSelectedGroupWeb
        End If

        ' bColor alternates between 0 and 1 and picks the striped row class through trclass. It
        ' flips only when a row is actually written.
        Dim bColor As Integer = 0
        ' buildList keeps evlsform.evoplinklist as a comma-separated list of checked checkbox
        ' values. Checking appends the value, with no leading comma when the list is empty;
        ' unchecking removes the first matching entry. For example, "3,7,9" with 7 unchecked
        ' becomes "3,9". This list is the selection that selOpBox hands to the operation forms.
        page_data.Append("<script>" & vbCrLf)
        page_data.Append("function buildList(strItem)" & vbCrLf)
        page_data.Append("{" & vbCrLf)
        page_data.Append("    intCheck = strItem.checked;" & vbCrLf)
        page_data.Append("    if (intCheck) {" & vbCrLf)
        page_data.Append("        strAddValue = strItem.value;" & vbCrLf)
        page_data.Append("        strValue = document.evlsform.evoplinklist.value;" & vbCrLf)
        page_data.Append("        if (strValue.length == 0) {" & vbCrLf)
        page_data.Append("" & vbTab & "        document.evlsform.evoplinklist.value=strAddValue;" & vbCrLf)
        page_data.Append("        } else {" & vbCrLf)
        page_data.Append("" & vbTab & "        document.evlsform.evoplinklist.value=strValue + ',' + strAddValue;" & vbCrLf)
        page_data.Append("        }" & vbCrLf)
        page_data.Append("    } else {" & vbCrLf)
        page_data.Append("        strRemValue = strItem.value;" & vbCrLf)
        page_data.Append("        intRemLen = strRemValue.length" & vbCrLf)
        page_data.Append("        strValue = document.evlsform.evoplinklist.value;" & vbCrLf)
        page_data.Append("        arrList = strValue.split(',');" & vbCrLf)
        page_data.Append("        for (intLoc1 = 0; intLoc1 < arrList.length; intLoc1++) {" & vbCrLf)
        page_data.Append("" & vbTab & "        if (arrList[intLoc1] == strRemValue) { arrList.splice(intLoc1,1); break; }" & vbCrLf)
        page_data.Append("        }" & vbCrLf)
        page_data.Append("        strNewValue = arrList.join(',');" & vbCrLf)
        page_data.Append("        document.evlsform.evoplinklist.value = strNewValue" & vbCrLf)
        page_data.Append("    }" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("</script>" & vbCrLf)

        ' closespans hides the move, disable, copy, export and delete panels. It is passed to
        ' PageTitle below as script text.
        page_data.Append("<script>" & vbCrLf)
        page_data.Append("function closespans()" & vbCrLf)
        page_data.Append("{" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("</script>" & vbCrLf)

        ' selOpBox shows exactly one operation panel for MOVE, COPY, EXPORT, DELETE, DISABLE or
        ' ENABLE and hides the rest. It copies the current selection list into that panel's own
        ' evoplinklist field, so the list is posted with that panel's form. The blank option
        ' (value ' ') hides every panel and copies nothing. Because the copy happens only when the
        ' dropdown changes, boxes ticked afterwards reach the panel only when the operation is
        ' chosen again.
        page_data.Append("<script>" & vbCrLf)
        page_data.Append("function selOpBox(opMode, devlist)" & vbCrLf)
        page_data.Append("{" & vbCrLf)
        page_data.Append("if(opMode=='MOVE') {" & vbCrLf)
        page_data.Append("    document.evopmove.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode=='COPY') {" & vbCrLf)
        page_data.Append("" & vbTab & "document.evopcopy.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode=='EXPORT') {" & vbCrLf)
        page_data.Append("" & vbTab & "document.evopexport.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode=='DELETE') {" & vbCrLf)
        page_data.Append("" & vbTab & "document.evopdelete.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode=='DISABLE') {" & vbCrLf)
        page_data.Append("" & vbTab & "document.evopdisable.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode=='ENABLE') {" & vbCrLf)
        page_data.Append("" & vbTab & "document.evopenable.evoplinklist.value = devlist;" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("if(opMode==' ') {" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondelete.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionmove.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactiondisable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionenable.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactioncopy.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "opactionexport.style.display='none';" & vbCrLf)
        page_data.Append("" & vbTab & "}" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("</script>" & vbCrLf)

        ' checkemall mirrors the guideform chkALL box onto every event checkbox. For each id in
        ' the fullevlist field it expects a form named chkOPForm plus the id, holding a checkbox
        ' named chkOP plus the id, and it builds that property path as a string for eval. Checking
        ' runs buildList for each box so the selection list grows; unchecking clears the whole
        ' list at once instead of removing entries one by one.
        page_data.Append("<script>" & vbCrLf)
        page_data.Append("function checkemall()" & vbCrLf)
        page_data.Append("{" & vbCrLf)
        page_data.Append("    var bCheckAll;" & vbCrLf)
        page_data.Append("    bCheckAll = document.guideform.chkALL.checked;" & vbCrLf)
        page_data.Append("    var strFull;" & vbCrLf)
        page_data.Append("    strFull = document.evlsform.fullevlist.value;" & vbCrLf)
        page_data.Append("    var strEval;" & vbCrLf)
        page_data.Append("    strArr = strFull.split(',');" & vbCrLf)
        page_data.Append("   " & vbTab & "if(!strArr)" & vbCrLf)
        page_data.Append("         return;" & vbCrLf)
        page_data.Append("    for(var i = 0; i < strArr.length; i++)" & vbCrLf)
        page_data.Append("    {" & vbCrLf)
        page_data.Append("        strEval = 'document.chkOPForm' + strArr[i] + '.chkOP' + strArr[i] + '.checked = bCheckAll;';" & vbCrLf)
        page_data.Append("        eval(strEval);" & vbCrLf)
        page_data.Append("        strEval = 'buildList(document.chkOPForm' + strArr[i] + '.chkOP' + strArr[i] + ');';" & vbCrLf)
        page_data.Append("        if(bCheckAll)" & vbCrLf)
        page_data.Append("            eval(strEval);" & vbCrLf)
        page_data.Append("        else" & vbCrLf)
        page_data.Append("            document.evlsform.evoplinklist.value = '';" & vbCrLf)
        page_data.Append("    }" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("</script>" & vbCrLf)

        ' FP_preloadImgs loads the given image URLs into a document-level array. FP_swapImg takes
        ' id/source pairs from its third argument on, saves each element's old src in $src and
        ' sets the new one. FP_getObjectByID finds an element by id or name and falls back to a
        ' recursive walk through child nodes and form elements.
        page_data.Append("<script language=""JavaScript"">" & vbCrLf)
        page_data.Append("function FP_preloadImgs() {//v1.0" & vbCrLf)
        page_data.Append("var d=document,a=arguments; if(!d.FP_imgs) d.FP_imgs=new Array();" & vbCrLf)
        page_data.Append(" for(var i=0; i<a.length; i++) { d.FP_imgs[i]=new Image; d.FP_imgs[i].src=a[i]; }" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("function FP_swapImg() {//v1.0" & vbCrLf)
        page_data.Append(" var doc=document,args=arguments,elm,n; doc.$imgSwaps=new Array(); for(n=2; n<args.length;" & vbCrLf)
        page_data.Append(" n+=2) { elm=FP_getObjectByID(args[n]); if(elm) { doc.$imgSwaps[doc.$imgSwaps.length]=elm;" & vbCrLf)
        page_data.Append(" elm.$src=elm.src; elm.src=args[n+1]; } }" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("function FP_getObjectByID(id,o) {//v1.0" & vbCrLf)
        page_data.Append(" var c,el,els,f,m,n; if(!o)o=document; if(o.getElementById) el=o.getElementById(id);" & vbCrLf)
        page_data.Append(" else if(o.layers) c=o.layers; else if(o.all) el=o.all[id]; if(el) return el;" & vbCrLf)
        page_data.Append(" if(o.id==id || o.name==id) return o; if(o.childNodes) c=o.childNodes; if(c)" & vbCrLf)
        page_data.Append(" for(n=0; n<c.length; n++) { el=FP_getObjectByID(id,c[n]); if(el) return el; }" & vbCrLf)
        page_data.Append(" f=o.forms; if(f) for(n=0; n<f.length; n++) { els=f[n].elements;" & vbCrLf)
        page_data.Append(" for(m=0; m<els.length; m++){ el=FP_getObjectByID(id,els[m]); if(el) return el; } }" & vbCrLf)
        page_data.Append(" return null;" & vbCrLf)
        page_data.Append("}" & vbCrLf)
        page_data.Append("</script>" & vbCrLf)

        ' The title names the selected group, or names the device when the device view was
        ' explicitly requested. closespans() is handed to PageTitle alongside it.
        If gDVRef Is Nothing Or Not UseDVRef Then
            page_data.Append(Web_UI_Util.PageTitle("Events - " & gSelectedGroupWeb, state, "", " closespans(); ", False, False, False, False, False))
        Else
            page_data.Append(Web_UI_Util.PageTitle("Events Referencing " & DeviceName(gDVRef), state, "", " closespans(); ", False, False, False, False, False))
        End If
        page_data.Append("<img border=""0"" src=""/images/BravoBex/5-x-5_trans_spacer.gif"">")
        page_data.Append("<br>" & vbCrLf)
        page_data.Append(AddFuncLink("/even0&edit=1", "Add Event", False))

        ' Without an asort parameter, the view comes from the per-user setting EventSortAlpha_
        ' plus the user name, stored as the text of a Boolean and converted implicitly. The
        ' setting is saved on every call, so an asort choice from the URL becomes that user's
        ' default.
        If bTTShow Then
            blTTSortOpt = GetSettingWithFile("", "Display", "EventSortAlpha_" & state.UserName, "False", "").Trim()
        End If
        SaveSettingWithFile("", "Display", "EventSortAlpha_" & state.UserName, blTTSortOpt.ToString, "")

        ' The toggle link offers the view that is not current: asort=1 asks for the name-sorted
        ' view and asort=0 for the trigger view. In the device view the link targets evdr and
        ' carries the device's ref, so the same device stays selected.
        If gDVRef Is Nothing Or Not UseDVRef Then
            If Not blTTSortOpt Then
                page_data.Append(AddFuncLink("/evls&asort=1", "Sorted View", False))
            Else
                page_data.Append(AddFuncLink("/evls&asort=0", "Trigger View", False))
            End If
        Else
            If Not blTTSortOpt Then
                page_data.Append(AddFuncLink("/evdr?asort=1&dvRef=" & gDVRef.ref.ToString, "Sorted View", False))
            Else
                page_data.Append(AddFuncLink("/evdr?asort=0&dvRef=" & gDVRef.ref.ToString, "Trigger View", False))
            End If
        End If

        page_data.Append(AddFuncLink("#EvBottom", "Bottom", False))

        ' When guests may not view events and CheckUserAccess(1) is true, a complete short page is
        ' sent here and an empty string is returned, leaving the caller nothing more to send. This
        ' check runs after the sort setting has already been saved.
        If Not gGuestAccessEvents And CheckUserAccess(1) Then
            page_data.Append("<p><b>Guests are not authorized to view events</b></p>")
            gWebServer.tcpsend_header(state, "text/html")
            page_data.Append(PageFooter(False))

            gWebServer.tcp_start_send(state, page_data.ToString, True)

            Return ("")
        End If

        ' lpage holds the dropdown entries. Dim lpage(n) gives n+1 slots, 0 to n. Slot 0 is always
        ' "All Groups", the groups fill from slot 1, and one more slot may be added for the device
        ' reference. sel_group_loc starts at 0, which is the "All Groups" slot.
        Dim devgroupcnt As Integer = gGroupsList.Count
        Dim lpage(devgroupcnt) As Global_Enums.pair
        Dim allgloc As Short = 0
        Dim sel_group_loc As Integer

        lpage(0).Name = "All Groups"
        lpage(0).Value = "evls?group=All Groups"
        allgloc = 0
        evName = ""
        l_loc = 1
        boolGroupTF = False
        ' Copies group names in gGroupsList order into slots from 1, leaving out "All Groups" and
        ' "(Device Reference)", which have fixed places. Each left-out name leaves one trailing
        ' slot unused, and the dropdown below shows slots 0 to devgroupcnt-1. Option values are
        ' relative links such as "evls?group=Lights". They serve both for navigation and as the
        ' posted move or copy target.
        For Each kvp As DictionaryEntry In gGroupsList

            evName = kvp.Value
            If evName <> "All Groups" And evName.Trim <> "(Device Reference)" Then
                lpage(l_loc).Name = evName
                lpage(l_loc).Value = "evls?group=" & evName
                If lpage(l_loc).Name = "All Groups" Then
                    allgloc = l_loc
                End If
                ' This is an exact, case-sensitive match against the checked selection.
                ' boolGroupTF was reset above and now records whether the selection has a dropdown
                ' slot.
                If lpage(l_loc).Name = gSelectedGroupWeb Then
                    sel_group_loc = l_loc
                    boolGroupTF = True
                End If
                l_loc = l_loc + 1
            End If

        Next

        ' If the selection has no slot, the previous group is tried; when it is found, it becomes
        ' the selection and its slot is preselected.
        If Not boolGroupTF Then
            'check previous group
            For l_loc = 1 To UBound(lpage)
                If lpage(l_loc).Name = gSelectedGroupWebPrev Then
                    sel_group_loc = l_loc
                    gSelectedGroupWeb = lpage(l_loc).Name
                    Exit For
                End If
            Next
        End If

        ' An empty selection, or an explicit "All Groups" request, selects the "All Groups" slot.
        If (gSelectedGroupWeb = "") Or bAllGroups Then
            gSelectedGroupWeb = "All Groups"
            sel_group_loc = allgloc
        End If

        ' While a device is remembered, one slot is added at index devgroupcnt (ReDim Preserve
        ' keeps the group entries), and its link goes to evdr with the device ref. For example,
        ' with devgroupcnt 5 the entry lands in slot 5 and devgroupcnt becomes 6, so the dropdown
        ' loop from 0 to 5 includes it. The slot is preselected when the caller asked for the
        ' device view or when the device reference is the current group.
        If Not gDVRef Is Nothing Then
            Dim intDVRefIdx As Integer = devgroupcnt
            ReDim Preserve lpage(devgroupcnt + 1)
            lpage(devgroupcnt).Name = "(Device Reference)"
            lpage(devgroupcnt).Value = "evdr?group=(Device Reference)&dvRef=" & gDVRef.ref.ToString
            If UseDVRef Or gSelectedGroupWeb = "(Device Reference)" Then
                allgloc = intDVRefIdx
                sel_group_loc = intDVRefIdx
            End If
            devgroupcnt = devgroupcnt + 1
        End If

        ' Offers /evcd to leave the device-reference view, shown only while that view is the
        ' selected group.
        If gSelectedGroupWeb = "(Device Reference)" Then
            page_data.Append(AddFuncLink("/evcd", "Clear Dev Ref", False))
        End If

        page_data.Append("<a name=""EvTop""></a>")
        ' guideform carries the select-all checkbox read by checkemall and the group dropdown,
        ' whose onChange navigates straight to the chosen option's value. The hidden ref_page
        ' holds evls or evdr depending on the view.
        page_data.Append("<form name=""guideform"">")
        If gDVRef Is Nothing Or Not UseDVRef Then
            page_data.Append(AddHidden("ref_page", "evls"))
        Else
            page_data.Append(AddHidden("ref_page", "evdr"))
        End If
        page_data.Append("<input class=""formcheckbox"" type=""checkbox"" name=""chkALL"" value="" "" onClick=""checkemall();"">")
        page_data.Append("&nbsp;")
        page_data.Append("<SELECT class=""formdropdown"" name=""guidelinks"" onChange=""window.location=document.guideform.guidelinks.options[document.guideform.guidelinks.selectedIndex].value"">")
        For l_loc = 0 To devgroupcnt - 1
            If l_loc = sel_group_loc Then
                page_data.Append("<OPTION SELECTED value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name)
            Else
                page_data.Append("<OPTION value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name)
            End If
        Next
        page_data.Append("</select>")
        page_data.Append("</form>" & vbCrLf)

        ' These bookmark buttons link to the section anchors written in the trigger view. All of
        ' them are emitted here, inside spans named bm_ plus the type, and the onLoad script at
        ' the end hides every span whose section produced no rows. The name-sorted view has no
        ' sections, so no buttons are written.
        If Not blTTSortOpt Then
            page_data.Append(HTML_WrapSpan("bm_time", LinkGraphicButton("#TimeTrigger", "img2", "/images/BravoBex/bm2_time", "Time", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_date", LinkGraphicButton("#DateTrigger", "img1", "/images/BravoBex/bm2_date", "Date", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_sunrise", LinkGraphicButton("#SunriseTrigger", "img14", "/images/BravoBex/bm2_sunrise", "Sunrise", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_sunset", LinkGraphicButton("#SunsetTrigger", "img15", "/images/BravoBex/bm2_sunset", "Sunset", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_status", LinkGraphicButton("#StatusTrigger", "img11", "/images/BravoBex/bm2_status", "Dev Status", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_manualcond", LinkGraphicButton("#ManualCondTrigger", "img9", "/images/BravoBex/bm2_manualcond", "Manual w/Condition", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_manual", LinkGraphicButton("#ManualTrigger", "img7", "/images/BravoBex/bm2_manual", "Manual", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_value", LinkGraphicButton("#ValueTrigger", "img12", "/images/BravoBex/bm2_value", "Dev Value", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_plugin", LinkGraphicButton("#PlugTrigger", "img13", "/images/BravoBex/bm2_plugin", "Plug-In", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_recurring", LinkGraphicButton("#RecurringTrigger", "img6", "/images/BravoBex/bm2_recurring", "Recurring", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_condition", LinkGraphicButton("#ConditionTrigger", "img4", "/images/BravoBex/bm2_condition", "Condition", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_phone", LinkGraphicButton("#PhoneTrigger", "img10", "/images/BravoBex/bm2_phone", "Phone", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_x10", LinkGraphicButton("#X10Trigger", "img3", "/images/BravoBex/bm2_x10", "X10", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_email", LinkGraphicButton("#EmailTrigger", "img5", "/images/BravoBex/bm2_email", "Email", 0, 0, "FF0000", "0000FF"), False, False))
            page_data.Append(HTML_WrapSpan("bm_ir", LinkGraphicButton("#IRTrigger", "img8", "/images/BravoBex/bm2_infrared", "Infrared", 0, 0, "FF0000", "0000FF"), False, False))
        End If


        If Not blTTSortOpt Then
            evEnum = DirectCast(EV_Request(Global_Enums.EventList_Request.Get_Enumerator, 0), clsEventEnumeration)
            Do While Not evEnum.Finished
                ev = evEnum.GetNext
                If Not ev Is Nothing Then
                    ' This is the default key. If the type-specific assignment below throws under
                    ' On Error Resume Next (for example, CDate on a time that does not parse), the
                    ' "Z__" key remains and the event sorts after all the other prefixes.
                    strSort = "Z__" & ev.Name & "_" & ev.evref.ToString
                    Select Case ev.ev_abs_time
                        'TYPE_TIME
                        Case trigger_type_values.TYPE_TIME
                            ' A missing date is turned into an empty string on the event itself,
                            ' so the Trim calls here and in the section loop below do not fail.
                            If ev.ev_date Is Nothing Then
                                ev.ev_date = ""
                            End If
                            If ev.ev_date.Trim = "" Then
                                ' Time-only events are keyed by the time as HHmmss, so an event at
                                ' 18:30 named Porch with evref 12 gets "A_183000_Porch_12" and
                                ' these events sort by time of day. Dated events use "B_" with the
                                ' date as yyyyMMdd before the time, which places them in date
                                ' order after all time-only events.
                                strSort = "A_" & Format(CDate(ev.ev_time), "HHmmss") & "_" & ev.Name & "_" & ev.evref.ToString
                            Else
                                strSort = "B_" & Format(CDate(DateStringDisplayFormat(ev.ev_date, True)), "yyyyMMdd") & "_" & Format(CDate(ev.ev_time), "HHmmss") & "_" & ev.Name & "_" & ev.evref.ToString
                            End If
                        ' Sunrise and sunset keys use the time returned by SunriseFix or
                        ' SunsetFix, formatted as HHmmss, so these events sort by that time.
                        Case trigger_type_values.TYPE_SUNRISE
                            'sunrise
                            strSort = "C_" & Format(CDate(SunriseFix(ev)), "HHmmss") & "_" & ev.Name & "_" & ev.evref.ToString
                        Case trigger_type_values.TYPE_SUNSET
                            'sunset
                            strSort = "D_" & Format(CDate(SunsetFix(ev)), "HHmmss") & "_" & ev.Name & "_" & ev.evref.ToString
                        ' The function code is padded to four digits, and a one-character
                        ' ev_trig_dc gets a leading zero. Code 2, house "a" and unit "5" give
                        ' "E_0002_A05_...", so unit 5 sorts before unit 12.
                        Case trigger_type_values.TYPE_X10
                            'x10 trigger X1/A1&A-O
                            strSort = "E_" & Format(ev.ev_trig_func, "0000") & "_" & ev.ev_trig_hc.ToUpper & IIf(Len(ev.ev_trig_dc) = 1, "0", "") & ev.ev_trig_dc & "_" & ev.Name & "_" & ev.evref.ToString
                        ' Condition, manual, manual-with-conditions and security events have no
                        ' ordering field, so they sort by name and evref only.
                        Case trigger_type_values.TYPE_CONDITION 'Condition Trigger
                            'condition
                            strSort = "F__" & ev.Name & "_" & ev.evref.ToString
                        ' The recurring key pads minutes to six digits and seconds to two: 90
                        ' minutes and 5 seconds give "G__000090-05_...", so shorter intervals come
                        ' first.
                        Case trigger_type_values.TYPE_RECURRING 'Recurring Trigger
                            'recurring
                            strSort = "G__" & Format(ev.rec_mins, "000000") & "-" & Format(ev.rec_secs, "00") & "_" & ev.Name & "_" & ev.evref.ToString
                        ' Email events are grouped by the popfrom value, trimmed and lower-cased,
                        ' so case differences do not split a sender.
                        Case trigger_type_values.TYPE_EMAIL 'Email Trigger
                            'email
                            strSort = "H_" & ev.popfrom.Trim.ToLower & "_" & ev.Name & "_" & ev.evref.ToString
                        Case trigger_type_values.TYPE_MANUAL 'Manual Trigger
                            'manual trigger only
                            strSort = "I__" & ev.Name & "_" & ev.evref.ToString
                        Case trigger_type_values.TYPE_MANUAL_EVENT_CONDITION 'Manual Trigger w/Conditions
                            'manual trigger only w/condition
                            strSort = "J__" & ev.Name & "_" & ev.evref.ToString
                        ' Infrared events sort by irmatch, padded to four digits.
                        Case trigger_type_values.TYPE_IRMATCH 'Infrared Trigger
                            'infrared
                            strSort = "K_" & Format(ev.irmatch, "0000") & "_" & ev.Name & "_" & ev.evref.ToString
                        Case trigger_type_values.TYPE_SECURITY 'Security Trigger
                            'security
                            strSort = "L__" & ev.Name & "_" & ev.evref.ToString
                        ' Phone events sort by phone_event padded to three digits, then by the
                        ' line number.
                        Case trigger_type_values.TYPE_PHONE 'Phone Trigger
                            'phone
                            strSort = "M_" & Format(ev.phone_event, "000") & "_" & ev.phone_line.ToString & "_" & ev.Name & "_" & ev.evref.ToString
                        ' Status-change events are keyed by ev_trig_dc and then by the device's
                        ' location and name, looked up in Lists.DeviceListSL under "K" plus the
                        ' trimmed ev_trig_hc. Err is cleared before the lookup so that Err.Number
                        ' afterwards reflects only this lookup. A missing device or a failed
                        ' lookup falls back to the raw ev_trig_hc.
                        Case trigger_type_values.TYPE_STATUS_CHANGE
                            DV = Nothing
                            Err.Clear()
                            DV = Lists.DeviceListSL("K" & ev.ev_trig_hc.Trim)
                            If (DV Is Nothing) Or (Err.Number <> 0) Then
                                Err.Clear()
                                strSort = "N_" & ev.ev_trig_dc & "_" & ev.ev_trig_hc & "_" & ev.Name & "_" & ev.evref.ToString
                            Else
                                strSort = "N_" & ev.ev_trig_dc & "_" & DV.location & "_" & DV.Name & "_" & ev.Name & "_" & ev.evref.ToString
                            End If
                        ' Device-value events use the same lookup and fallback, with ev_time
                        ' placed after the device part of the key.
                        Case trigger_type_values.TYPE_DEVICE_VALUE
                            DV = Nothing
                            Err.Clear()
                            DV = Lists.DeviceListSL("K" & ev.ev_trig_hc.Trim)
                            If (DV Is Nothing) Or (Err.Number <> 0) Then
                                Err.Clear()
                                strSort = "O_" & ev.ev_trig_dc & "_" & ev.ev_trig_hc & "_" & ev.ev_time & "_" & ev.Name & "_" & ev.evref.ToString
                            Else
                                strSort = "O_" & ev.ev_trig_dc & "_" & DV.location & "_" & DV.Name & "_" & ev.ev_time & "_" & ev.Name & "_" & ev.evref.ToString
                            End If
                        ' Plug-in events are keyed by the first Chr(2)-separated field of
                        ' pi_trigger, so events of one plug-in group sit together. The section
                        ' loop uses the same field as the section title.
                        Case trigger_type_values.TYPE_PLUGIN
                            Dim arEvTrig() As String = Split(ev.pi_trigger, Chr(2))
                            strSort = "P_" & arEvTrig(0) & "_" & ev.Name & "_" & ev.evref.ToString
                        Case Else
                            strSort = "U__" & ev.Name & "_" & ev.evref.ToString
                    End Select
                    ' SortedList.Add throws on an existing key; under On Error Resume Next that
                    ' event is then skipped.
                    sortList.Add(strSort, ev)
                End If
            Loop
        Else
            ' In the name-sorted view the key is the name, three underscores and the evref, so
            ' events order by name and same-named events by the text of evref.
            evEnum = DirectCast(EV_Request(Global_Enums.EventList_Request.Get_Enumerator, 0), clsEventEnumeration)
            Do While Not evEnum.Finished
                ev = evEnum.GetNext
                If Not ev Is Nothing Then
                    sortList.Add(ev.Name & "___" & ev.evref.ToString, ev)
                End If
            Loop
        End If

        ' From here the page is streamed. The header and everything built so far go out now, and
        ' page_data is emptied so each later send carries only new markup. Whatever page_data
        ' holds when the function ends is returned instead of sent.
        gWebServer.tcpsend_header(state, "text/html")
        gWebServer.tcp_start_send(state, page_data.ToString, False)
        page_data.Length = 0

        ' The name-sorted view is a single table with a four-column heading, whose width arguments
        ' 5, 20, 35 and 40 add up to 100, and one row per event.
        If blTTSortOpt Then
            page_data.Append(HTML_StartTable(0, 1, 100))
            page_data.Append("<tr>")
            page_data.Append(HTML_StartCellW("tablecolumn", 1, 5, 3, True, True) & "Control</td>")
            page_data.Append(HTML_StartCellW("tablecolumn", 1, 20, 3, True, True) & "Name</td>")
            page_data.Append(HTML_StartCellW("tablecolumn", 1, 35, 3, True, True) & "Trigger</td>")
            page_data.Append(HTML_StartCellW("tablecolumn", 1, 40, 3, True, True) & "Action</td>")
            page_data.Append("</tr>" & vbCrLf)
            For Each kvp As DictionaryEntry In sortList
                ' Rows are filtered by device reference only when a device is remembered and
                ' UseDVRef is True. GetEventsPage_EventRow receives the current stripe class and a
                ' flag saying whether this is the device view. An empty result writes no row and
                ' leaves the stripe unchanged.
                ev = CType(kvp.Value, EventClass)
                'displays every event in alpha sorted order

                If gDVRef Is Nothing Or Not UseDVRef Then
                    'build full event array
                    strTDData = GetEventsPage_EventRow(ev, ev.evref, trclass(bColor), False)
                    If strTDData <> "" Then
                        bColor = bColor Xor 1
                        page_data.Append("<tr>")
                        page_data.Append(strTDData)
                        page_data.Append("</tr>" & vbCrLf)
                    End If
                    ' Each event's markup is sent at once and the buffer cleared, so page_data
                    ' never holds more than one row here.
                    gWebServer.tcp_start_send(state, page_data.ToString, False)
                    page_data.Length = 0
                Else
                    ' Events for which DeviceEventReferenceSelected returns False are left out of
                    ' the device view.
                    If Not DeviceEventReferenceSelected(ev, gDVRef) Then Continue For
                    strTDData = GetEventsPage_EventRow(ev, ev.evref, trclass(bColor), True)
                    If strTDData <> "" Then
                        bColor = bColor Xor 1
                        page_data.Append("<tr>")
                        page_data.Append(strTDData)
                        page_data.Append("</tr>" & vbCrLf)
                    End If
                    gWebServer.tcp_start_send(state, page_data.ToString, False)
                    page_data.Length = 0
                End If
            Next
            page_data.Append("</table>" & vbCrLf)
        Else

            ' lastET is the trigger type of the open section, and -1 forces a new one. hasTimeDate
            ' flips once, at the first dated time event. lastView records whether a table is open
            ' and must be closed.
            Dim lastET As Integer = -1
            Dim hasTimeDate As Boolean = False
            Dim lastView As Boolean = False
            For Each kvp As DictionaryEntry In sortList
                ev = CType(kvp.Value, EventClass)
                ' A change of plug-in group forces a new section even though the trigger type is
                ' unchanged. Because P keys sort by that group, each group gets its own table.
                If ev.ev_abs_time = trigger_type_values.TYPE_PLUGIN Then
                    Dim arEvTrig() As String = Split(ev.pi_trigger, Chr(2))
                    If arEvTrig(0) <> lastPIevtgrp Then
                        lastET = -1
                        lastPIevtgrp = arEvTrig(0)
                    End If
                End If
                ' Time-only (A) and dated (B) events share TYPE_TIME. The first dated event
                ' therefore resets lastET, which splits them into separate "Time Triggered" and
                ' "Date Triggered" sections.
                If ev.ev_abs_time = trigger_type_values.TYPE_TIME Then
                    If (ev.ev_date.Trim <> "") And (Not hasTimeDate) Then
                        hasTimeDate = True
                        lastET = -1
                    End If
                End If
                ' Starting a section closes the previous table, restarts the stripes and opens a
                ' new table at once. The heading is only prepared in strTriggerHeader; it and the
                ' column titles are written when the first non-empty row arrives
                ' (l_bDateTrigHeader). A section whose events all produce no row therefore shows
                ' no heading.
                If (ev.ev_abs_time <> lastET) Then
                    lastET = ev.ev_abs_time
                    If lastView Then
                        page_data.Append("</table>" & vbCrLf & vbCrLf)
                    End If
                    bColor = 0
                    page_data.Append(HTML_StartTable(0, 1, 100))
                    lastView = True
                    strTriggerHeader = "<tr>"
                    ' The heading cell gets a named anchor that matches a bookmark button. Plug-in
                    ' sections use the group name from pi_trigger as their label and all share the
                    ' PlugTrigger anchor.
                    strTriggerHeader = strTriggerHeader & HTML_StartCell("tableheader", 4, 0, False, 0)
                    Select Case ev.ev_abs_time
                        'TYPE_TIME
                        Case trigger_type_values.TYPE_TIME
                            If ev.ev_date.Trim <> "" Then
                                strTriggerHeader = strTriggerHeader & "<a name=""DateTrigger""></a>Date Triggered"
                            Else
                                strTriggerHeader = strTriggerHeader & "<a name=""TimeTrigger""></a>Time Triggered"
                            End If
                        Case trigger_type_values.TYPE_SUNRISE
                            'sunrise
                            strTriggerHeader = strTriggerHeader & "<a name=""SunriseTrigger""></a>Sunrise Triggered"
                        Case trigger_type_values.TYPE_SUNSET
                            'sunset
                            strTriggerHeader = strTriggerHeader & "<a name=""SunsetTrigger""></a>Sunset Triggered"
                        Case trigger_type_values.TYPE_X10
                            'x10 trigger X1/A1&A-O
                            strTriggerHeader = strTriggerHeader & "<a name=""X10Trigger""></a>X10 Triggered"
                        Case trigger_type_values.TYPE_CONDITION 'Condition Trigger
                            'condition
                            strTriggerHeader = strTriggerHeader & "<a name=""ConditionTrigger""></a>Conditional"
                        Case trigger_type_values.TYPE_RECURRING 'Recurring Trigger
                            'recurring
                            strTriggerHeader = strTriggerHeader & "<a name=""RecurringTrigger""></a>Recurring"
                        Case trigger_type_values.TYPE_EMAIL 'Email Trigger
                            'email
                            strTriggerHeader = strTriggerHeader & "<a name=""EmailTrigger""></a>Email Triggered"
                        Case trigger_type_values.TYPE_MANUAL 'Manual Trigger
                            'manual trigger only
                            strTriggerHeader = strTriggerHeader & "<a name=""ManualTrigger""></a>Manually Triggered"
                        Case trigger_type_values.TYPE_MANUAL_EVENT_CONDITION 'Manual Trigger w/Conditions
                            'manual trigger only w/condition
                            strTriggerHeader = strTriggerHeader & "<a name=""ManualCondTrigger""></a>Manually Triggered with Conditions"
                        Case trigger_type_values.TYPE_IRMATCH 'Infrared Trigger
                            'infrared
                            strTriggerHeader = strTriggerHeader & "<a name=""IRTrigger""></a>Infrared Match"
                        Case trigger_type_values.TYPE_SECURITY 'Security Trigger
                            'security
                            strTriggerHeader = strTriggerHeader & "<a name=""SecurityTrigger""></a>Security Panel"
                        Case trigger_type_values.TYPE_PHONE 'Phone Trigger
                            'phone
                            strTriggerHeader = strTriggerHeader & "<a name=""PhoneTrigger""></a>Phone Triggered"
                        Case trigger_type_values.TYPE_STATUS_CHANGE
                            strTriggerHeader = strTriggerHeader & "<a name=""StatusTrigger""></a>Device Status Change"
                        Case trigger_type_values.TYPE_DEVICE_VALUE
                            strTriggerHeader = strTriggerHeader & "<a name=""ValueTrigger""></a>Device Value Change"
                        Case trigger_type_values.TYPE_PLUGIN
                            strTriggerHeader = strTriggerHeader & "<a name=""PlugTrigger""></a>" & lastPIevtgrp
                    End Select
                    ' strLocEvent keeps the heading up to and including its anchor. It is added to
                    ' strbm_date only when the heading is written, and the onLoad script searches
                    ' strbm_date for each anchor to decide which bookmark buttons to show.
                    strLocEvent = strTriggerHeader
                    strTriggerHeader = strTriggerHeader & "</td></tr>" & vbCrLf & vbCrLf
                    strTriggerHeader = strTriggerHeader & "<tr>"
                    strTriggerHeader = strTriggerHeader & HTML_StartCellW("tablecolumn", 1, 5, 3, True, True) & "Control</td>"
                    strTriggerHeader = strTriggerHeader & HTML_StartCellW("tablecolumn", 1, 20, 3, True, True) & "Name</td>"
                    strTriggerHeader = strTriggerHeader & HTML_StartCellW("tablecolumn", 1, 35, 3, True, True) & "Trigger</td>"
                    strTriggerHeader = strTriggerHeader & HTML_StartCellW("tablecolumn", 1, 40, 3, True, True) & "Action</td>"
                    strTriggerHeader = strTriggerHeader & "</tr>" & vbCrLf & vbCrLf
                    l_bDateTrigHeader = True
                End If
                'build full event array
                If gDVRef Is Nothing Or Not gSelectedGroupWeb = "(Device Reference)" Then
                    strTDData = GetEventsPage_EventRow(ev, ev.evref, trclass(bColor), False)
                    If strTDData <> "" Then
                        ' The heading is emitted once per section, just before its first row.
                        If l_bDateTrigHeader Then
                            page_data.Append(strTriggerHeader)
                            l_bDateTrigHeader = False
                            'only show bookmark if there is something in the group
                            strbm_date = strbm_date & strLocEvent
                        End If
                        bColor = bColor Xor 1
                        page_data.Append(strTDData)
                    End If
                    gWebServer.tcp_start_send(state, page_data.ToString, False)
                    page_data.Length = 0
                Else
                    If Not DeviceEventReferenceSelected(ev, gDVRef) Then Continue For
                    strTDData = GetEventsPage_EventRow(ev, ev.evref, trclass(bColor), True)
                    If strTDData <> "" Then
                        If l_bDateTrigHeader Then
                            page_data.Append(strTriggerHeader)
                            l_bDateTrigHeader = False
                            strbm_date = strbm_date & strLocEvent
                        End If
                        bColor = bColor Xor 1
                        page_data.Append(strTDData)
                    End If
                    gWebServer.tcp_start_send(state, page_data.ToString, False)
                    page_data.Length = 0
                End If
            Next

            ' Closes the last section's table if any section was opened.
            If lastView Then
                page_data.Append("</table>" & vbCrLf & vbCrLf)
            End If
        End If

        'add the rest of the page
        page_data.Append("<a name=""EvBottom""></a>")

        page_data.Append(HTML_StartTable(0, 0, 0))
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""left"" class=""tableroweven"" colspan=""8"">" & vbCrLf)
        ' In evlsform, the operation dropdown calls selOpBox with the chosen code and the
        ' selection that buildList built in evoplinklist. In the device view dvRef is posted as
        ' well. fullevlist carries FullEvList for checkemall.
        page_data.Append("<form method=""post"" name=""evlsform"">" & vbCrLf)
        page_data.Append("<SELECT class=""formdropdown"" name=""evoplinks"" onChange=""selOpBox(document.evlsform.evoplinks[document.evlsform.evoplinks.selectedIndex].value, document.evlsform.evoplinklist.value);"">" & vbCrLf)
        page_data.Append("<OPTION SELECTED value="" "" >" & vbCrLf)
        page_data.Append("<OPTION value=""MOVE"" >Move selected events" & vbCrLf)
        page_data.Append("<OPTION value=""COPY"" >Copy selected events" & vbCrLf)
        page_data.Append("<OPTION value=""EXPORT"" >Export selected events" & vbCrLf)
        page_data.Append("<OPTION value=""ENABLE"" >Enable selected events" & vbCrLf)
        page_data.Append("<OPTION value=""DISABLE"" >Disable selected events" & vbCrLf)
        page_data.Append("<OPTION value=""DELETE"" >Delete selected events" & vbCrLf)
        page_data.Append("</select>" & vbCrLf)
        If gDVRef Is Nothing Or Not UseDVRef Then
            page_data.Append(AddHidden("ref_page", "evls") & vbCrLf)
        Else
            page_data.Append(AddHidden("ref_page", "evdr") & vbCrLf)
            page_data.Append(AddHidden("dvRef", gDVRef.ref.ToString))
        End If
        ' evoplinklist starts empty on every page load; in the scripts above, only buildList and
        ' checkemall fill it.
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("fullevlist", FullEvList) & vbCrLf)
        page_data.Append("</td>" & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append("</tr>" & vbCrLf)
        page_data.Append("</table>" & vbCrLf)
        page_data.Append("<img border=""0"" src=""/images/BravoBex/5-x-5_trans_spacer.gif"">")
        page_data.Append(vbCrLf)
        ' Each operation panel is a hidden span holding its own POST form, with an evoplinklist
        ' field filled by selOpBox, an evop code and a ref_page naming the panel. The move panel
        ' lists every dropdown slot except "All Groups", with the current group preselected, and
        ' also accepts a new group name in newlocation. The posted moveloc is the slot's link
        ' value, not the bare group name.
        page_data.Append("<span style=""display:none;"" id=""opactionmove"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablemove"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopmove"">" & vbCrLf)
        page_data.Append("<B>Pick a group to move the selected events to,<br>or enter a new group name in the input box.</B><br>" & vbCrLf)
        page_data.Append("<SELECT class=""formdropdown"" name=""moveloc"">" & vbCrLf)
        For l_loc = 0 To devgroupcnt - 1
            If l_loc = sel_group_loc Then
                If lpage(l_loc).Name <> "All Groups" Then page_data.Append("<OPTION SELECTED value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name & vbCrLf)
            Else
                If lpage(l_loc).Name <> "All Groups" Then page_data.Append("<OPTION value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name & vbCrLf)
            End If
        Next
        page_data.Append("</select>" & vbCrLf)
        page_data.Append("<input type=""text"" name=""newlocation"" size=""20"">" & vbCrLf)
        ' Each panel has Go and Cancel image buttons, named doit and cancel.
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "MOVE") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopmove") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table></span>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append(vbCrLf)
        ' The copy panel is built the same way as the move panel, with evop COPY and copyloc as
        ' its target field.
        page_data.Append("<span style=""display:none;"" id=""opactioncopy"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablecopy"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopcopy"">" & vbCrLf)
        page_data.Append("<B>Pick a group to copy the selected events to,<br>leave the group unchanged,<br>or enter a new group name in the input box.</B><br>" & vbCrLf)
        page_data.Append("<SELECT class=""formdropdown"" name=""copyloc"">" & vbCrLf)
        For l_loc = 0 To devgroupcnt - 1
            If l_loc = sel_group_loc Then
                If lpage(l_loc).Name <> "All Groups" Then page_data.Append("<OPTION SELECTED value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name & vbCrLf)
            Else
                If lpage(l_loc).Name <> "All Groups" Then page_data.Append("<OPTION value=""" & lpage(l_loc).Value & """>" & lpage(l_loc).Name & vbCrLf)
            End If
        Next
        page_data.Append("</select>" & vbCrLf)
        page_data.Append("<input type=""text"" name=""newlocation"" size=""20"">" & vbCrLf)
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "COPY") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopcopy") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table></span>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append(vbCrLf)
        ' The export panel asks for a file name in exportfile, and its exportover checkbox posts
        ' ON when ticked.
        page_data.Append("<span style=""display:none;"" id=""opactionexport"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tableexport"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopexport"">" & vbCrLf)
        page_data.Append("<B>Enter a database filename (relative to the BravoBex <br>directory) for the exported events to be written to.</B><br>" & vbCrLf)
        page_data.Append("<input type=""text"" name=""exportfile"" size=""60""><br>" & vbCrLf)
        page_data.Append("<input type=""checkbox"" name=""exportover"" value=""ON"">Create New (Appends to an existing database if unchecked.)<br>" & vbCrLf)
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "EXPORT") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopexport") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table>" & vbCrLf)
        page_data.Append("</span>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append(vbCrLf)
        ' The delete, disable and enable panels only ask for confirmation: they post the selection
        ' and their evop code with no further fields.
        page_data.Append("<span style=""display:none;"" id=""opactiondelete"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tabledelete"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopdelete"">" & vbCrLf)
        page_data.Append("<B>Confirm DELETE for the selected event(s).</B><br>" & vbCrLf)
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "DELETE") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopdelete") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table></span>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append("<span style=""display:none;"" id=""opactiondisable"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tabledelete"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopdisable"">" & vbCrLf)
        page_data.Append("<B>Confirm DISABLE operation for the selected event(s).</B><br>" & vbCrLf)
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "DISABLE") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopdisable") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table></span>" & vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append(vbCrLf)
        page_data.Append("<span style=""display:none;"" id=""opactionenable"">" & vbCrLf)
        page_data.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tabledelete"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        page_data.Append("<tr>" & vbCrLf)
        page_data.Append("<td align=""center"">" & vbCrLf)
        page_data.Append("<form method=""POST"" name=""evopenable"">" & vbCrLf)
        page_data.Append("<B>Confirm ENABLE operation for the selected event(s).</B><br>" & vbCrLf)
        page_data.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbCrLf)
        page_data.Append(FormGraphicInputButton("cancel", "/images/BravoBex/button_cancel.gif", "cancel", "", "") & vbCrLf)
        page_data.Append(AddHidden("evoplinklist", "") & vbCrLf)
        page_data.Append(AddHidden("evop", "ENABLE") & vbCrLf)
        page_data.Append(AddHidden("ref_page", "evopenable") & vbCrLf)
        page_data.Append("</form>" & vbCrLf)
        page_data.Append("</td></tr></table></span>" & vbCrLf)
        page_data.Append(vbCrLf)
        ' The onLoad script shows a bookmark span only when strbm_date contains that section's
        ' anchor. In the name-sorted view none of these statements are written, because those
        ' spans do not exist.
        page_data.Append(vbCrLf & "<script LANGUAGE=""JavaScript"" FOR=""window"" EVENT=""onLoad()"">" & vbCrLf)
        If Not blTTSortOpt Then
            If InStr(strbm_date, "<a name=""DateTrigger""></a>") > 0 Then
                page_data.Append("bm_date.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_date.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""TimeTrigger""></a>") > 0 Then
                page_data.Append("bm_time.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_time.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""SunriseTrigger""></a>") > 0 Then
                page_data.Append("bm_sunrise.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_sunrise.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""SunsetTrigger""></a>") > 0 Then
                page_data.Append("bm_sunset.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_sunset.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""X10Trigger""></a>") > 0 Then
                page_data.Append("bm_x10.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_x10.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""ConditionTrigger""></a>") > 0 Then
                page_data.Append("bm_condition.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_condition.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""EmailTrigger""></a>") > 0 Then
                page_data.Append("bm_email.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_email.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""RecurringTrigger""></a>") > 0 Then
                page_data.Append("bm_recurring.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_recurring.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""ManualTrigger""></a>") > 0 Then
                page_data.Append("bm_manual.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_manual.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""ManualCondTrigger""></a>") > 0 Then
                page_data.Append("bm_manualcond.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_manualcond.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""IRTrigger""></a>") > 0 Then
                page_data.Append("bm_ir.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_ir.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""PhoneTrigger""></a>") > 0 Then
                page_data.Append("bm_phone.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_phone.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""StatusTrigger""></a>") > 0 Then
                page_data.Append("bm_status.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_status.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""ValueTrigger""></a>") > 0 Then
                page_data.Append("bm_value.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_value.style.display='none'" & vbCrLf)
            End If
            If InStr(strbm_date, "<a name=""PlugTrigger""></a>") > 0 Then
                page_data.Append("bm_plugin.style.display=''" & vbCrLf)
            Else
                page_data.Append("bm_plugin.style.display='none'" & vbCrLf)
            End If
        End If
        ' Jumps to the anchor named "bm" followed by state.EvBookmark, then appends BODY_OnLoad
        ' inside the same script block.
        page_data.Append("window.location.href = ""#bm" & state.EvBookmark.ToString & """" & vbCrLf)
        page_data.Append(BODY_OnLoad)
        page_data.Append("</script>")
        page_data.Append("<br>")
        page_data.Append(AddFuncLink("#EvTop", "Top", False))
        page_data.Append(PageFooter(False))

        ' The tail of the page (bottom form, panels, onLoad script and footer) is returned rather
        ' than sent, and follows the streamed part.
        body_data = page_data.ToString

        Return body_data

    End Function

End Module
