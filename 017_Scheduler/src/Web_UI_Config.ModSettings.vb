' Builds the HTML for the setup screen on each request and decides which configuration page to
' show. The request's name/value pairs are first scanned for the save image button and then passed
' to ModConfigSettings_ProcessPairs. Only after that is the target page chosen, from the link
' text, a clicked page button or a stay_on_ marker. The page choice, the saved flag and the
' unsaved-changes warning live in module-level state (gCurrentConfPage, gPreviousConfPage,
' bChanged, bWarned, bConfigSaved) that carries from one request to the next, so the order of the
' checks matters. The page is then assembled from the navigation buttons, any warning banners, the
' body returned by GetConfPage and a save button.
Option Strict Off
Option Explicit On
Imports System
Imports System.Timers
Imports Scheduler.prevCode_Web_UI
Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Module Web_UI_Config

	' Check to see if the user is currently modifying the system configuration.  Returns HTML code to display.
	Friend Function ModConfigSettings(ByRef state As StateObject, ByRef lnk As String) As String
		Dim Body As clsString
		Dim strExtra As String
		Dim strBuild As String
		Dim pagename As String
		Dim s As String
		Dim i As Integer
		Dim iPosPound As Integer

		strBuild = ""
		pagename = ""
		' Replaces whatever TwuNewUser held from an earlier request before the pairs are
		' processed.
		TwuNewUser = New Users

		' Any runtime error jumps to the handler at the end, which logs it and leaves without
		' building a page.
		On Error GoTo Error_Renamed


		Body = New clsString
		' Cleared so a save from an earlier request cannot carry over; in this function it is set
		' again only by a save.x pair or by adding a web user.
		bConfigSaved = False

		'Determine if the user clicked the "Save" button
		If state.lPairs > 0 Then
			For i = 0 To state.lPairs - 1
				' An image input named SAVE posts its click as SAVE.x and SAVE.y; the name ends up
				' lowercased before the comparison, so the click is detected whatever its case.
				If UCase(state.tPair(i).name).toLower = "save.x" Then
					'The save button might have been pressed, check to see if the config info was modified
					bConfigSaved = True
					' This scan runs before ModConfigSettings_ProcessPairs, so both flags are
					' already set when that call runs.
					bChanged = False
				End If
			Next
		End If

		' Runs after the save scan and before any page selection; bDoNotSaveData and bwuAddUser
		' are read only after this call returns.
		Call ModConfigSettings_ProcessPairs(state)

		' When bDoNotSaveData is set, all page selection and saving below is skipped and the
		' General page is shown with the expired-page banner.
		If bDoNotSaveData Then
			gCurrentConfPage = 0
		Else
			'Store the previous configuration page (maybe save them)
			gPreviousConfPage = gCurrentConfPage
			' -1 marks that no page is chosen yet; later steps only override it, and if nothing
			' matches it falls back to 0 (General) further down.
			gCurrentConfPage = -1
			'Determine which page the user selected from the configuration list
			If state.lPairs = 0 Then
				' With no posted pairs the request came from a link; exactly "conf" (trimmed, any
				' case) opens General and sets the previous page to -1 so no earlier page is
				' remembered.
				If LCase(Trim(lnk)) = "conf" Then
					gPreviousConfPage = -1
					gCurrentConfPage = 0
				Else
					' Example: lnk "conf_email" gives position 1, so Mid from character 6 yields
					' "email" and page 3. If "conf_" is absent InStr returns 0 and the text is
					' taken from the fifth character; when no prefix matches, the page stays -1.
					iPosPound = InStr(LCase(lnk), "conf_")
					strBuild = Mid(lnk, iPosPound + 5)
					' Only the start of the remainder is compared, so extra text after the keyword
					' does not change the result.
					If Left(LCase(strBuild), 7) = "general" Then
						'General info
						gCurrentConfPage = 0
					ElseIf Left(LCase(strBuild), 8) = "location" Then
						'Location info
						gCurrentConfPage = 1
					ElseIf Left(LCase(strBuild), 5) = "email" Then
						'E-mail info
						gCurrentConfPage = 3
					ElseIf Left(LCase(strBuild), 9) = "webserver" Then
						'web server
						gCurrentConfPage = 4
					ElseIf Left(LCase(strBuild), 7) = "website" Then
						'web site
						gCurrentConfPage = 5
					ElseIf Left(LCase(strBuild), 8) = "devtypes" Then
						'Device subtypes
						gCurrentConfPage = 6
					ElseIf Left(LCase(strBuild), CONF_POWERFAIL) = "interfaces" Then
						'interfaces
						gCurrentConfPage = 9
					ElseIf Left(LCase(strBuild), 9) = "powerfail" Then
						'power failure
						gCurrentConfPage = CONF_POWERFAIL
					ElseIf Left(LCase(strBuild), 8) = "webusers" Then
						'web users
						gCurrentConfPage = CONF_WEBUSERS
					ElseIf Left(LCase(strBuild), 5) = "phone" Then
						'phone
						gCurrentConfPage = CONF_PHONE
					End If

				End If
			End If
			If state.lPairs > 0 Then
				For i = 0 To state.lPairs - 1
					' Page buttons are image inputs, so a click posts names such as
					' "conf_location.x" and "conf_location.y"; both match, and Mid from the sixth
					' character leaves "location.x", which selects page 1. If several buttons
					' match, the last one in the pair list wins.
					If Left(LCase(state.tPair(i).name), 5) = "conf_" And (InStr(LCase(state.tPair(i).name), ".x") > 0 Or InStr(LCase(state.tPair(i).name), ".y") > 0) Then
						strBuild = Mid(state.tPair(i).name, 6)
						If Left(LCase(strBuild), 7) = "general" Then
							'general info
							gCurrentConfPage = 0
						ElseIf Left(LCase(strBuild), 8) = "location" Then
							'Location info
							gCurrentConfPage = 1
						ElseIf Left(LCase(strBuild), 5) = "email" Then
							'E-mail info
							gCurrentConfPage = 3
						ElseIf Left(LCase(strBuild), 9) = "webserver" Then
							'web server
							gCurrentConfPage = 4
						ElseIf Left(LCase(strBuild), 7) = "website" Then
							'web site
							gCurrentConfPage = 5
						ElseIf Left(LCase(strBuild), 8) = "devtypes" Then
							'Device subtypes
							gCurrentConfPage = 6
						ElseIf Left(LCase(strBuild), CONF_POWERFAIL) = "interfaces" Then
							'interfaces
							gCurrentConfPage = 9
						ElseIf Left(LCase(strBuild), 9) = "powerfail" Then
							'power failure
							gCurrentConfPage = CONF_POWERFAIL
						ElseIf Left(LCase(strBuild), 8) = "webusers" Then
							'web users
							gCurrentConfPage = CONF_WEBUSERS
						ElseIf Left(LCase(strBuild), 5) = "phone" Then
							'phone
							gCurrentConfPage = CONF_PHONE
						End If
					End If
				Next
			End If

			If state.lPairs > 0 Then
				' These markers are consulted only when no page button was clicked; they map a
				' posted form back to its own page, and the device-type removal and check fields
				' also clear bWarned.
				If gCurrentConfPage = -1 Then
					For i = 0 To state.lPairs - 1
						If state.tPair(i).name = "stay_on_webusers" Then
							gCurrentConfPage = CONF_WEBUSERS
						ElseIf state.tPair(i).name = "stay_on_interfaces" Then
							gCurrentConfPage = 9
						ElseIf state.tPair(i).name = "stay_on_devtypes" Then
							gCurrentConfPage = 6
						ElseIf state.tPair(i).name = "stay_on_phone" Then
							gCurrentConfPage = CONF_PHONE
						ElseIf InStr(state.tPair(i).name, "dvRemove") > 0 Then
							gCurrentConfPage = 6
							bWarned = False
						ElseIf InStr(state.tPair(i).name, "dvDNRemove") > 0 Then
							gCurrentConfPage = 6
							bWarned = False
						ElseIf LCase(state.tPair(i).name) = "check_devtypes" Then
							gCurrentConfPage = 6
							bWarned = False
						End If
					Next
				End If

			End If
			If bConfigSaved Then
				' A save redisplays the page that was showing before it, overriding any page
				' chosen above.
				gCurrentConfPage = gPreviousConfPage
			End If

			If gCurrentConfPage = -1 Then
				gCurrentConfPage = 0
			End If

			'Add a new web user
			If gCurrentConfPage = CONF_WEBUSERS And bwuAddUser = True Then
				' The placeholder "(new user)" is compared without case; only a renamed user is
				' appended, logged and counted as a save, so the save routine below runs in this
				' same request. Local administrators also go through FixLocalUser.
				If LCase(TwuNewUser.username) <> "(new user)" Then
					TwuWebUsers.Add(TwuNewUser)
					bConfigSaved = True
					bChanged = False
					WriteMon("Security", "Web user " & TwuNewUser.username & " has been ADDED.", "")
					If CBool(TwuNewUser.Rights And SecurityOptions.LocalAdministrator) Then
						FixLocalUser(TwuNewUser.username)
					End If
				End If
				' Cleared whether or not the user was added, so the flag does not carry into the
				' next request.
				bwuAddUser = False
			End If

			'Recalculate our longitude and lattitude
			If gCurrentConfPage = 1 And TlocLocation <> "(Manually enter Latitude and Longitude)" Then
				' Unless the manual-entry option is selected, longitude and latitude come from
				' TlocLocation via MidString at positions 3 and 4 with a comma separator, then
				' stripLatLong; this runs whenever page 1 is shown, before any save.
				TlocLongitude = stripLatLong(MidString(TlocLocation, 3, ","))
				TlocLatitude = stripLatLong(MidString(TlocLocation, 4, ","))
			End If

			If bConfigSaved Then
				' Runs after the page choice, the web user add and the location recalculation, so
				' it works with those values.
				Call ModConfigSettings_bConfigSaved()
			End If

			If bConfigSaved Then
				bWarned = False
			End If

			' With the next two blocks this gives a two-step warning. Example: bChanged true on
			' page 1, Email clicked, bWarned false: the page is forced back to 1, the banner below
			' sets bWarned, and bChanged is cleared after rendering. Clicking Email again with no
			' new changes reaches the later block with pages 3 and 1 and bWarned true, which
			' clears bWarned and moves on, dropping the edits. If new changes were made, this line
			' clears bWarned so the user is held back and warned again.
			If bWarned And bChanged And gCurrentConfPage <> gPreviousConfPage Then
				bWarned = False
			End If
			'User wants to change configuration pages, present a error/warning message
			If bChanged And (Not bConfigSaved) And (bWarned = False) Then
				If gCurrentConfPage = gPreviousConfPage Then
					'Do nothing
				Else
					gCurrentConfPage = gPreviousConfPage
				End If
			Else

			End If

			If Not gCurrentConfPage = gPreviousConfPage And bWarned Then
				' Leaving the page after a warning resets the flag so the new page starts
				' unwarned.
				bWarned = False
			End If

		End If
		strExtra = ""

		' strExtra is handed to PageTitle; it shows the save span, hides the wait message and
		' preloads the three image variants (_h, _n, _s) of each page button.
		strExtra = strExtra & "ConfSave.style.display=''; WaitMsg.style.display='none'; " & vbCrLf
		strExtra = strExtra & "preloadImgs(" & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_dev_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_dev_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_dev_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_email_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_email_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_email_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_general_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_general_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_general_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_interfaces_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_interfaces_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_interfaces_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_location_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_location_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_location_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_powerfail_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_powerfail_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_powerfail_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webserver_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webserver_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webserver_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webusers_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webusers_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_webusers_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_phone_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_phone_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_phone_s.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_website_h.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_website_n.gif'," & vbCrLf
		strExtra = strExtra & "/*url*/'images/HomeSeer/button_website_s.gif')"

		' swapImg stores each element's original src in $src before replacing it, preloadImgs
		' caches images on document.imgs, and getObjectByID tries getElementById, layers or all,
		' then searches child nodes and form elements recursively.
		Body.Add("<script language=""JavaScript"">" & vbCrLf)
		Body.Add("<!--" & vbCrLf)
		Body.Add("function swapImg() {//v1.0" & vbCrLf)
		Body.Add("var doc=document,args=arguments,elm,n; doc.$imgSwaps=new Array(); for(n=2; n<args.length;" & vbCrLf)
		Body.Add("n+=2) { elm=getObjectByID(args[n]); if(elm) { doc.$imgSwaps[doc.$imgSwaps.length]=elm;" & vbCrLf)
		Body.Add("elm.$src=elm.src; elm.src=args[n+1]; } }" & vbCrLf)
		Body.Add(" }" & vbCrLf)
		Body.Add("function preloadImgs() {//v1.0" & vbCrLf)
		Body.Add(" var d=document,a=arguments; if(!d.imgs) d.imgs=new Array();" & vbCrLf)
		Body.Add(" for(var i=0; i<a.length; i++) { d.imgs[i]=new Image; d.imgs[i].src=a[i]; }" & vbCrLf)
		Body.Add("}" & vbCrLf)
		Body.Add("function getObjectByID(id,o) {//v1.0" & vbCrLf)
		Body.Add(" var c,el,els,f,m,n;" & vbCrLf)
		Body.Add(" if(!o)o=document; if(o.getElementById) el=o.getElementById(id);" & vbCrLf)
		Body.Add(" else if(o.layers) c=o.layers; else if(o.all) el=o.all[id]; if(el) return el;" & vbCrLf)
		Body.Add(" if(o.id==id || o.name==id) return o; if(o.childNodes) c=o.childNodes; if(c)" & vbCrLf)
		Body.Add(" for(n=0; n<c.length; n++) { el=getObjectByID(id,c[n]); if(el) return el; }" & vbCrLf)
		Body.Add(" f=o.forms; if(f) for(n=0; n<f.length; n++) { els=f[n].elements;" & vbCrLf)
		Body.Add(" for(m=0; m<els.length; m++){ el=getObjectByID(id,els[m]); if(el) return el; } }")
		Body.Add(" return null;" & vbCrLf)
		Body.Add("}" & vbCrLf)
		Body.Add("// -->" & vbCrLf)
		Body.Add("<" & "/script>" & vbCrLf & vbCrLf)


		Body.Add(PageTitle("Setup", state, "", strExtra, False, False, False, False, False))
		Body.Add(vbCrLf)
		Body.Add("<form name=""config_form"" method=""POST"">" & vbCrLf)
		Body.Add(vbCrLf)

		'Add the buttons used to navigate and change the different configuration options
		Body.Add(FormConfButton("conf_general", "img1", "/images/HomeSeer/button_general_", "General", CBool(IIf(gCurrentConfPage = 0, True, False)), 25, 77) & vbCrLf)
		' Each button is drawn as selected when its page number equals gCurrentConfPage; the Web
		' Users button is added only when CheckUserAccess grants Administrator.
		Body.Add(FormConfButton("conf_location", "img2", "/images/HomeSeer/button_location_", "Location", CBool(IIf(gCurrentConfPage = 1, True, False)), 25, 77) & vbCrLf)
		If CheckUserAccess(SecurityOptions.Administrator) Then Body.Add(FormConfButton("conf_webusers", "img11", "/images/HomeSeer/button_webusers_", "Web Users", CBool(IIf(gCurrentConfPage = CONF_WEBUSERS, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_email", "img3", "/images/HomeSeer/button_email_", "E-mail", CBool(IIf(gCurrentConfPage = 3, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_webserver", "img4", "/images/HomeSeer/button_webserver_", "Web Server", CBool(IIf(gCurrentConfPage = 4, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_website", "img5", "/images/HomeSeer/button_website_", "Web Site", CBool(IIf(gCurrentConfPage = 5, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_devtypes", "img6", "/images/HomeSeer/button_dev_", "Device Types", CBool(IIf(gCurrentConfPage = 6, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_interfaces", "img9", "/images/HomeSeer/button_interfaces_", "Interfaces", CBool(IIf(gCurrentConfPage = 9, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_powerfail", "img10", "/images/HomeSeer/button_powerfail_", "Power Failure", CBool(IIf(gCurrentConfPage = CONF_POWERFAIL, True, False)), 25, 77) & vbCrLf)
		Body.Add(FormConfButton("conf_phone", "img12", "/images/HomeSeer/button_phone_", "HomeSeer Phone", CBool(IIf(gCurrentConfPage = CONF_PHONE, True, False)), 25, 77) & vbCrLf)
		Body.Add("<hr noshade>" & vbCrLf)

		' Setting bWarned here is what lets the next request's navigation logic release the user
		' on a second attempt to leave.
		If bChanged And (Not bConfigSaved) Then
			Body.Add("<h3 align=""center""><b><font face=""Tahoma"" color=""#FF0000"">Configuration changes have NOT been saved.<br>")
			Body.Add("Select a different configuration area if you wish to lose your changes, or you may make further changes.</font></b></h3>" & vbCrLf)
			Body.Add("<hr noshade>" & vbCrLf)
			bWarned = True
		Else

		End If
		If bDoNotSaveData Then
			Body.Add("<h3 align=""center""><b><font face=""Tahoma"" color=""#FF0000"">Configuration changes have NOT been saved.<br>")
			Body.Add("This page was left over from a previous session of HomeSeer and has expired. Please re-navigate to the setup page and try again</font></b></h3>" & vbCrLf)
			Body.Add("<hr noshade>" & vbCrLf)
			' Cleared after display so the expired-page banner appears only once.
			bDoNotSaveData = False
		End If

		' bRestartSystem is not cleared in this function, so this banner repeats on every render
		' while it stays set.
		If bRestartSystem Then
			Body.Add("<h3 align=""center""><b><font face=""Tahoma"" color=""#FF0000"">Configuration changes")
			Body.Add("&nbsp;require that you restart HomeSeer for the changes to take effect.<br></font></b></h3>" & vbCrLf)
			Body.Add("<hr noshade>" & vbCrLf)
		End If
		' Only the page chosen above is rendered, after all banners.
		Body.Add(GetConfPage(gCurrentConfPage))

		'Reset the changed flag if the configuration information was saved
		If bChanged And (Not bConfigSaved) Then
			' Once the warning has been rendered, bChanged is cleared so the next request sees
			' only changes made in that request.
			bChanged = False
		End If
		Body.Add("<br>" & vbCrLf)


		' Warns...
		Body.Add(HTML_WrapSpan("WaitMsg", HTML_StartFont("#FF0000") & "<B>Please Wait...</B></font>", False, False))

		'Add the save button
		s = ""
		' Clicking hides the save span and shows the wait message; because it is an image input
		' named SAVE, the post carries SAVE.x, which the scan at the top detects.
		s = "<input type=""image"" name=""SAVE"" src=""/images/HomeSeer/button_save.gif"" value=""SAVE"" class=""graphicbutton"" alt=""Save your changes"" onClick=""ConfSave.style.display='none'; WaitMsg.style.display='';"" > " & vbCrLf
		Body.Add(HTML_WrapSpan("ConfSave", s, True, False))

		' ref_page is posted as conf_general whichever page is shown.
		Body.Add(AddHidden("ref_page", "conf_general"))
		Body.Add("</form>" & vbCrLf)
		Body.Add(PageFooter(False))
		' Body accumulates all the markup; its value becomes the function result.
		ModConfigSettings = Body.value
		Exit Function

Error_Renamed: 
		' The error number, description and Erl are logged under "Error"; the result is never
		' assigned, so the caller receives Nothing instead of a page.
		WriteMon("Error", "ModConfigSettings Error " & CStr(Err.Number()) & ", " & Err.Description() & " on line " & Erl(), "")
		Exit Function
	End Function

End Module
