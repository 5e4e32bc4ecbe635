' Builds HTML fragments for the events page's sliding tabs and queues them for partial page
' refresh. Two shared functions render one event's header: an expanded form (name, type and group
' droplists, edit and end buttons, voice command) and a collapsed one-row summary (name, disabled
' icon, last-ran time). The DIV_Refresh_* subs each render one element and add it to divToUpdate
' under an id made of a prefix, the group or event reference and a suffix such as "_sel", "_unsel"
' or "_content". When a group lookup fails, pageCommands receives tab close and open commands
' instead of content. Rendering errors are caught, logged through WriteMon and returned as inline
' error text rather than thrown.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.clsJQuery

Partial Class eventsPageBuilder
	Inherits PageBuilderAndMenu.clsPageBuilder

	''' <summary>
	''' Returns "" for a Nothing event, otherwise one form holding a two-row table: labels, then
	''' editors. Every element id carries evRef, so several events can be on the page at once.
	''' </summary>
	Private Shared Function Content_Tab_Selected_SingleEvent(ByRef ev As EventClass) As String
		If ev Is Nothing Then Return ""
		Dim stb As New StringBuilder
		Dim sDialogNameToAppend As String = ""
		Dim enumMode As enumEditButtonMode = enumEditButtonMode.EditTop_Expand

		Dim jqt As clsJQuery.jqTextBox
		Dim BtnEdit As clsJQuery.jqButton

		Try
			' For evRef 42 the suffix is "_42". It keeps this event's button and dialog names
			' apart from other events'.
			sDialogNameToAppend = "_" & ev.evRef.ToString
			' For evRef 42 the form id is "EventSelect_42" and its name is "EV_42". FormEnd near
			' the end of the Try closes it.
			Dim jq_EventSelectForm As String = FormStart("EventSelect_" & ev.evRef.ToString, "EV_" & ev.evRef.ToString, "post", "") & vbCrLf
			stb.Append(jq_EventSelectForm)

			stb.Append(HTML_StartTable(1, 0, 100, "", "") & vbCrLf)
			stb.Append(HTML_StartRow() & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
			stb.Append("Event Name:")
			stb.Append(SpanStart("noteimage_" & ev.evRef.ToString, ""))
			stb.Append(Util_BuildUserNoteSpan(ev))
			stb.Append(SpanEnd())
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append("      ")
			stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
			' The Type column label follows ReassignTypeTextBoxMode: "New Type:" when it is True,
			' plain "Type" otherwise.
			If ev.ReassignTypeTextBoxMode = True Then
				stb.Append("New" & AddNBSP(1) & "Type:")
			Else
				stb.Append("Type" & vbCrLf)
			End If
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append("      ")
			stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
            ' The flag test here is reversed from the Type label above. False gives "Group
            ' Reassign:" and True gives "New Group Name:".
            If ev.ReassignGroupTextBoxMode = False Then
                stb.Append("Group" & AddNBSP(1) & "Reassign:" & vbCrLf)
            Else
                stb.Append("New" & AddNBSP(1) & "Group" & AddNBSP(1) & "Name:")
            End If
            stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 7, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append(AddNBSP(1))
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 3, HTML_Align.RIGHT, True) & vbCrLf)
			stb.Append(AddNBSP(1))
			stb.Append("</td>" & vbCrLf)
			stb.Append("</tr>" & vbCrLf & vbCrLf)

			stb.Append(HTML_StartRow() & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
			' The textbox id "EventName_<evRef>" links an edited name back to this event. It
			' starts with the current name.
			jqt = New clsJQuery.jqTextBox("EventName_" & ev.evRef.ToString(), "text", ev.Name, "Events", 50, True)
			jqt.dialogCaption = "Event Name"
			stb.Append(jqt.Build)
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append("      ")
			stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)


			stb.Append(Content_Group_Type_Reassign_DropList(ev))
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append("      ")
			stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
			stb.Append(Content_Group_Reassign_DropList(ev))
			stb.Append("</td>" & vbCrLf)
			stb.Append(HTML_StartCell("", 4, HTML_Align.LEFT, False) & vbCrLf)
			stb.Append(AddNBSP(1))
			stb.Append("</td>")
			stb.Append(HTML_StartCell("", 3, HTML_Align.RIGHT, True) & vbCrLf)
			' With the EDIT_ALL misc flag set, the edit button is drawn in collapse mode,
			' otherwise in expand mode.
			If ev.MiscCheck(evMISC.EDIT_ALL) Then
				enumMode = enumEditButtonMode.EditTop_Collapse
			Else
				enumMode = enumEditButtonMode.EditTop_Expand
			End If
            ' Receives the dialog suffix, the form name "EventForm_<evRef>", the event reference,
            ' the chosen edit mode and the event's DISABLED flag. The remaining arguments are
            ' fixed.
            stb.Append(Util_Add_Event_End_Buttons(sDialogNameToAppend, "EventForm_" & ev.evRef.ToString, ev.evRef, enumMode, True, True, ev.MiscCheck(evMISC.DISABLED), True, False, enumAddButtonsType.Events, True) & vbCrLf)
            ' A second button using a transparent 20x20 image, named "EditDummyDummy" plus the
            ' same "_<evRef>" suffix.
            BtnEdit = New clsJQuery.jqButton("EditDummyDummy" & sDialogNameToAppend, "", "Events", False)
            BtnEdit.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
            stb.Append(BtnEdit.Build)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("", 2, HTML_Align.LEFT, True) & vbCrLf)
            stb.Append("Voice Command:" & "<br>")
            ' Per the tooltip, a blank voice command falls back to the event name.
            Dim jqVoiceCommand As New clsJQuery.jqTextBox("VoiceCommand_" & ev.evRef.ToString(), "text", ev.VoiceCommand, "Events", 50, True)
            jqVoiceCommand.dialogCaption = "Voice Command"
            jqVoiceCommand.toolTip = "Voice Command to be passed to voice services such as Amazon Alexa and Google Home. If blank, Event Name will be used"
            stb.Append(jqVoiceCommand.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)

            stb.Append("</table>" & vbCrLf & vbCrLf)

			stb.Append(FormEnd() & vbCrLf)

		Catch ex As Exception
			' Logs the event name and reference, then appends an HTML-encoded error message.
			' Whatever HTML was built before the failure is still returned along with it.
			If Not ev Is Nothing Then
				WriteMon("Error", "Exception rendering details for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("<br>" & vbCrLf & "Exception rendering details for event " & HttpUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & HttpUtility.HtmlEncode(ex.Message))
			Else
				WriteMon("Error", "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("<br>" & vbCrLf & "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message)
			End If
		End Try
		Return stb.ToString
	End Function

	''' <summary>
	''' The collapsed header is a single-row table with three cells: the HTML-encoded name, an icon
	''' cell and a last-ran cell.
	''' </summary>
	Private Shared Function Content_Tab_UnSelected_SingleEvent(ByRef ev As EventClass) As String
		If ev Is Nothing Then Return ""
		Dim stb As New StringBuilder
		Dim sClass As String

		Try
			stb.Append(HTML_StartTable(0, 0, -1, "", "event_Label_Width") & vbCrLf)
			stb.Append(HTML_StartRow() & vbCrLf)
			sClass = "event_Name_Width"
			stb.Append(HTML_StartCell(sClass, 1, HTML_Align.LEFT, True) & vbCrLf)
			stb.Append(HttpUtility.HtmlEncode(ev.Name))
			stb.Append("</td>")
			' A disabled event gets the icon class. An enabled event gets an empty classless cell,
			' so the row keeps three cells either way.
			If ev.MiscCheck(evMISC.DISABLED) = True Then
				sClass = "event_LastRan_Disabled_icon"
				stb.Append(HTML_StartCell(sClass, 1, HTML_Align.LEFT, True) & vbCrLf)
			Else
				sClass = ""
				stb.Append(HTML_StartCell(sClass, 1, HTML_Align.LEFT, True) & vbCrLf)
			End If
			stb.Append("</td>")
			If ev.MiscCheck(evMISC.DISABLED) = True Then
				sClass = "event_LastRan_Disabled"
				stb.Append(HTML_StartCell(sClass, 1, HTML_Align.LEFT, True) & vbCrLf)
			Else
				sClass = "event_LastRan"
				stb.Append(HTML_StartCell(sClass, 1, HTML_Align.LEFT, True) & vbCrLf)
			End If
			' If FormatDate yields "unknown" (compared trimmed and case-insensitively), "Never" is
			' shown instead. Either text is padded to 24 characters, so "Never" gets 19 trailing
			' spaces.
			Dim s As String = FormatDate(ev.Last_Trigger_Time, True)
			stb.Append("Last Ran: ")
			If s.Trim.ToLower = "unknown" Then
				stb.Append("Never".PadRight(24))
			Else
				stb.Append(FormatDate(ev.Last_Trigger_Time, True).PadRight(24))
			End If
			stb.Append("</td>" & vbCrLf)
			stb.Append("</tr>" & vbCrLf & vbCrLf)

			stb.Append("</table>" & vbCrLf & vbCrLf)

		Catch ex As Exception
			If Not ev Is Nothing Then
				WriteMon("Error", "Exception rendering event header for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("<br>" & vbCrLf & "Exception rendering event header for event " & HttpUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & HttpUtility.HtmlEncode(ex.Message))
			Else
				WriteMon("Error", "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("<br>" & vbCrLf & "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message)
			End If
		End Try
		Return stb.ToString
	End Function

	''' <summary>
	''' Only group references of 1 or more are refreshed. For group 5 the target is
	''' "EventsFor_5_sel".
	''' </summary>
	Private Sub DIV_Refresh_Events_Slider_Selected(sGroup As String, GroupID As Integer)
        If GroupID >= 1 Then
            divToUpdate.Add("EventsFor_" & GroupID.ToString & "_sel", Content_Tab_Selected_Group_Events(sGroup, GroupID.ToString, PageUserName))
        End If
	End Sub

	''' <summary>
	''' Advanced mode is read from the page user's WebUserInformation entry. A failed lookup, or no
	''' WebUserInformation at all, leaves it False.
	''' </summary>
	Private Sub DIV_Refresh_Global_Actions_Slider(ByVal GroupRef As Integer)
		If GroupRef >= 1 Then
			Dim WebAdvancedMode As Boolean

			If Not WebUserInformation Is Nothing Then
				Try
					WebAdvancedMode = WebUserInformation.Data(PageUserName).ActionModeAdvanced
				Catch ex As Exception
					WebAdvancedMode = False
				End Try
			End If

			divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_content", Content_Global_Actions(GroupRef, WebAdvancedMode))
		End If
	End Sub

	Private Sub DIV_Refresh_Global_Conditions_Slider(ByVal GroupRef As Integer)
		If GroupRef >= 1 Then
			divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_content", Content_Global_Conditions(GroupRef))
		End If
	End Sub

	''' <summary>
	''' The selected conditions tab only shows a fixed "Group Conditions:" label.
	''' </summary>
	Private Sub DIV_Refresh_Global_Conditions_Slider_Selected(ByVal GroupRef As Integer)
		If GroupRef >= 1 Then
			divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_sel", "Group Conditions:")
		End If
	End Sub

	''' <summary>
	''' Advanced mode is looked up for PageUserName, while the User argument is passed on to
	''' Content_Group_All_Events.
	''' </summary>
	Private Sub DIV_Refresh_Group_Events_Slider(ByVal GroupRef As Integer, ByVal User As String)
        If GroupRef >= 1 Then
            Dim ev As EventGroup
            Dim WebAdvancedMode As Boolean

            If Not WebUserInformation Is Nothing Then
                Try
                    WebAdvancedMode = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                Catch ex As Exception
                    WebAdvancedMode = False
                End Try
            End If

            ev = Nothing
            Try
                ev = EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                ev = Nothing
            End Try
            ' If the group is not found, or GetEvGroup throws, no content is queued. The tab is
            ' closed and then reopened, in that order.
            If ev Is Nothing Then
                pageCommands.Add("slidingtabclose", "EventsFor_" & GroupRef.ToString())
                pageCommands.Add("slidingtabopen", "EventsFor_" & GroupRef.ToString())
            Else
                divToUpdate.Add("EventsFor_" & GroupRef.ToString & "_content", Content_Group_All_Events(GroupRef, WebAdvancedMode, User))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The selected group tab becomes an editable textbox "GroupName_&lt;ref&gt;" (width 60)
    ''' holding the given name, followed by one non-breaking space.
    ''' </summary>
    Private Sub DIV_Refresh_Group_Name_Selected(ByVal GroupRef As Integer, ByVal GroupName As String)
        If GroupRef >= 1 AndAlso Not GroupName Is Nothing Then
            Dim stb As String = (New clsJQuery.jqTextBox("GroupName_" & GroupRef.ToString, "text", GroupName, "Events", 60, True)).Build
            stb = stb & AddNBSP(1)
            divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_sel", stb)
        End If
    End Sub

    Private Sub DIV_Refresh_Group_Name_Unselected(ByVal GroupRef As Integer, ByVal GroupName As String)
        ' Names that are Nothing, empty or whitespace are skipped, so no update is queued for
        ' them. Otherwise the trimmed, HTML-encoded name replaces the label.
        If GroupRef >= 1 AndAlso Not GroupName Is Nothing AndAlso Not String.IsNullOrEmpty(GroupName.Trim) Then
            divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_unsel", HttpUtility.HtmlEncode(GroupName.Trim))
        End If
    End Sub

    Private Sub DIV_Refresh_SingleEvent(ByRef ev As EventClass)
		If ev Is Nothing Then Exit Sub
		' Replaces the whole "EntireEvent_<evRef>" container. UIExpanded is set only after
		' rendering, so Content_SingleEvent still sees the earlier value.
		divToUpdate.Add("EntireEvent_" & ev.evRef.ToString, Content_SingleEvent(ev, False))
        ev.UIExpanded = True
    End Sub

    Private Sub DIV_Refresh_SingleEvent_Slider_Selected(ByRef ev As EventClass)
		If ev Is Nothing Then Exit Sub
		' Replaces only the expanded header, leaving the rest of the event's container untouched.
		divToUpdate.Add("EventTab_" & ev.evRef.ToString & "_sel", Content_Tab_Selected_SingleEvent(ev))
    End Sub

End Class
