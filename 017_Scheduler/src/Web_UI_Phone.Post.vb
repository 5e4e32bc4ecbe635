' Handles a form posted from the phone web UI and returns the HTML of the page to show next. One
' pass over the posted name/value pairs does three things: it sets action flags, it fills a
' scratch contact and a scratch mailbox, and it writes many settings straight to the plugin INI
' file. After that pass, a fixed sequence of action blocks runs: deleting, dialing, saving
' contacts, changing voice boxes, and saving permissions and options. Each block may overwrite the
' target page name, so a later block wins over an earlier one. The final page name picks a builder
' function, and its HTML is wrapped in a title bar or a touch-pad/PPC menu, an optional admin
' menu, and headers. IsPathInFolder guards message deletion by requiring the resolved path to stay
' under the messages folder.
Imports System.Data.OleDb
Imports System.Web
Imports Scheduler.stdFunctions
Imports Scheduler.General_Functions
Imports Scheduler.Scheduler
Imports Scheduler.AdioJack
Imports System.Net.Mail
Imports System.Management
Imports System.Text
Imports Scheduler.DBEngine
Imports ADODB
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports HomeSeerAPI

Partial Module Web_UI_Phone
	''' <summary>
	''' Builds the response from state.tPair (state.lPairs entries) and uses confPage only for the
	''' title bar and the caller ID page. Form names are matched after lower-casing, so "AddNew" and
	''' "addnew" act alike. Most numeric values go through Val, so non-numeric text becomes 0 rather
	''' than an error.
	''' </summary>
	Public Function PhoneWebPostHandle(ByRef confPage As Web_Server.confPageBuilder, ByRef state As StateObject) As String
		'Posts
		Dim lcCurForm As String = ""
		' contact1 and mailbox1 only collect posted fields. Their values reach a stored contact or
		' mailbox only when a save, add or edit action is also posted in the same request.
		Dim contact1 As New clsContact
		Dim mailbox1 As New clsMailbox
		Dim msgfile1 As New clsMessageFile
		Dim lcMsgName As String = ""
		Dim lcWebResponse As String = ""
		Dim lcpage As String = ""
		Dim lcDeleteAllOld As String = ""
		Dim lcModifyfields As String = ""

		Dim lcName As String = ""
		Dim lcFirst As String = ""
		Dim lcUserName As String = ""
		Dim lcLast As String = ""
		Dim lcDialNum As String = ""
		Dim lcNumber As String = ""
		' The bln/int Short flags below act as 0/1 switches that the form loop sets. The action
		' blocks after the loop test them in a fixed order.
		Dim blnDeleteOne As Short
		Dim blnAddLastCaller As Short
		Dim lcRecID As String = ""
		Dim lcHead As String = ""
		Dim blnEditOne As Short
		Dim blnPhonebook As Short
		Dim blnDialNum As Short
		Dim intEdit As Short
		Dim intOptions As Short
		Dim intAnswer As Short
		Dim blnEditEntry As Short
		Dim intUserID As Integer
		Dim strLastLetter As String = ""
		Dim strFirstLetter As String
		Dim lcNewUserName As String = ""
		Dim lcNewLastName As String = ""
		Dim intAddVB As Short
		Dim intSaveVB As Short
		Dim strNewPhoneNumber As String = ""
		Dim intDelAllOldMsgs As Short
		Dim blnDeleteMsg As Short
		Dim dtmCalleridsort As String
		Dim lcOrderBehavior As String
		Dim lcMailboxAction As String = ""
		' Index n matches the 1-based position of a field in SSFields, so slot 0 is never read by
		' the show-fields loops.
		Dim arrFields(0) As Short 'holds hide field values
		Dim blnAdminOptions As Short
		Dim intAdminOptions As Short
		Dim intAdminOptionsSave As Short
		Dim lcVBName As String = ""
		Dim blnEditFromLastCaller As Short
		Dim blnAddPhonebook As Short
		Dim blnEditContact As Short
		Dim intMailboxAdmin As Short
		Dim lcVoiceBoxNumber As String = ""
		Dim intNum As Integer
		Dim selecteduser As clsContact
		Dim mailbox2 As clsMailbox
		Dim SelectedVoiceBox As clsMailbox = Nothing
		Dim lcPageAMResponse As String = ""
		Dim lcPageCallerIDResponse As String = ""
		Dim lcPagePhonebookResponse As String = ""
		Dim lcPageLastCallerResponse As String = ""
		Dim lcPageUserAdminResponse As String = ""
		Dim lcPageAdminResponse As String = ""
		Dim lcPageVBoxResponse As String = ""
		Dim lcCallHistory As String = ""
		Dim blnResetSortFields As Short
		Dim lcSearchfor As String = ""
		Dim lcSelecteduser As String = ""
		Dim intSortBy As Short
		Dim intColwide As Short
		Dim lcLastFirstname As String = ""
		Dim lcOldFLContact As String = ""
		Dim loname As String = ""
		Dim blnMailboxDefault As Boolean = False
		Dim blnPermissions As Short
		Dim blnFoundVoicebox As Boolean = False
		Dim i As Short
		Dim Misc1type As String = ""
		Dim Misc2type As String = ""
		Dim Misc3type As String = ""
		Dim Misc4type As String = ""
		Dim Misc5type As String = ""
		Dim nIdentity As Short 'counter
		Dim tmpAddressbookfield As Scheduler.Classes.clsSortFields
		Dim intEditContact As Short
		Dim administratorid As Short
		Dim lcIDCheck As String = ""
		Dim blnDeleteVocieBox As Short
		Dim intAdmin As Short
		Dim intRow As Short
		Dim intcount As Short
		Dim airprefix As String
		Dim lprefix As String
		Dim apre As String
		Dim tapi As Short
		Dim strCurrentScriptFilename As String = ""

		' With Resume Next, a failing statement is skipped and the next one runs. For example, a
		' CBool on text such as "yes" leaves the target field unchanged instead of aborting the
		' whole post.
		On Error Resume Next

		' The array is sized to the field count and every slot is zeroed. Browsers do not post
		' unchecked checkboxes, so only fields whose "sf" checkbox arrives in this request end up
		' marked 1.
		If SSFields.Count > 0 Then
			ReDim arrFields(SSFields.Count)
		End If

		For intRow = 0 To UBound(arrFields)
			arrFields(intRow) = 0
		Next

		contact1.Ref = gPhoneApp.gDataBases.GenContactRef

		' intHeadStyle and intUsePPC are module-level values. They are reset here so that a
		' previous request's layout choice does not carry over; the form loop and the skin check
		' set them again.
		strUserName = gCurrentUserObj.username
		intHeadStyle = 0
		intAdmin = 0
		' Without a calleridsort or orderdir field, the caller ID page sorts on CallDateTime in
		' direction "d".
		dtmCalleridsort = "CallDateTime"
		lcOrderBehavior = "d"
		intUsePPC = 0
		blnDialNum = 0

		' Each pair is checked twice: first against every show-field name "sf" plus its
		' FieldNumber (a field with FieldNumber 7 posts as "sf7"), then against the named cases
		' below.
		For intcount = 0 To state.lPairs - 1
			lcCurForm = LCase(state.tPair(intcount).Name)
			For nIdentity = 1 To SSFields.Count
				tmpAddressbookfield = SSFields.Item(nIdentity)
				If lcCurForm = "sf" & tmpAddressbookfield.FieldNumber.ToString() Then
					arrFields(nIdentity) = 1
					Exit For
				End If
			Next

			' Pairs are handled in posted order. When two names write the same variable, the later
			' one wins; for example, "page", "hsusername" and "vboxnmuber" all set lcpage.
			Select Case lcCurForm
				Case "addnew"
					blnAddPhonebook = 1
				Case "addnewentry"
					blnAddLastCaller = 1
				Case "addnewvoicebox"
					intAddVB = 1
				Case "addvbox"
					lcpage = "vboxedit"
					lcVBName = ""
					blnFoundVoicebox = False
				Case "adminoptionssave"
					intAdminOptionsSave = 1
				Case "announce"
					' The caller ID options are separate bits ORed into cidflags: blocked 1,
					' announce 2, specann 8, popup &H10, privatecid &H20 and outareacid 64. A bit
					' is only ever added, and only when its field posts a number above zero.
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or 2
					End If
				Case "announce_local_wav"
					contact1.announce_local_wav = state.tPair(intcount).Value
				Case "announcement"
					contact1.announcement = Trim(state.tPair(intcount).Value)
				Case "answer_rings"
					' CBool accepts "True"/"False" or numeric text. Anything else raises an error
					' that Resume Next skips.
					contact1.answer_rings = CBool(state.tPair(intcount).Value)
				Case "answer_rings_count"
					contact1.answer_rings_count = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "attributes1"
					' Each attributesN checkbox carries its own bit value, and all of them are
					' ORed together. For example, posted values 1 and 4 give attributes 5.
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes2"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes3"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes4"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes5"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes6"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "attributes7"
					mailbox1.attributes = mailbox1.attributes Or Val(Trim(state.tPair(intcount).Value))
				Case "blocked"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or 1
					End If
				Case "business_address_1"
					contact1.business_address_1 = state.tPair(intcount).Value
				Case "business_address_2"
					contact1.business_address_2 = state.tPair(intcount).Value
				Case "business_address_3"
					contact1.business_address_3 = state.tPair(intcount).Value
				Case "business_city"
					contact1.business_city = state.tPair(intcount).Value
				Case "business_country"
					contact1.business_country = state.tPair(intcount).Value
				Case "business_phone"
					contact1.business_phone = state.tPair(intcount).Value
				Case "business_phone_2"
					contact1.business_phone_2 = state.tPair(intcount).Value
				Case "business_postal_code"
					contact1.business_postal_code = state.tPair(intcount).Value
				Case "business_state_province"
					contact1.business_state_province = state.tPair(intcount).Value
				Case "calleridsort"
					dtmCalleridsort = state.tPair(intcount).Value
				Case "calleridtype"
					' Prefixing the key with the current user name makes the setting per user. For
					' example, user "bob" stores the key "bobcalleridtype".
					SaveSettingWithFile("Settings", strUserName & "calleridtype", state.tPair(intcount).Value, PluginINI)
				Case "calleridview"
					SaveSettingWithFile("Settings", strUserName & "calleridview", state.tPair(intcount).Value, PluginINI)
				Case "callhistnum"
					lcCallHistory = state.tPair(intcount).Value
				Case "canceloptions"
					blnPhonebook = 1
				Case "categorylist"
					SaveSettingWithFile("Settings", strUserName & "lastcategory", state.tPair(intcount).Value, PluginINI)
				Case "cell_phone"
					contact1.cell_phone = state.tPair(intcount).Value
				Case "cell_phone_2"
					contact1.cell_phone_2 = state.tPair(intcount).Value
				Case "cellphone_number"
					mailbox1.cellphone_number = state.tPair(intcount).Value
				Case "cid_group_category"
					contact1.cid_group_category = Trim(state.tPair(intcount).Value)
				Case "cid_group_category_old"
					lcOldFLContact = state.tPair(intcount).Value
				Case "cid_name"
					contact1.cid_name = Trim(state.tPair(intcount).Value)
				Case "colwide"
					intColwide = Val(Trim(state.tPair(intcount).Value))
				Case "company_name"
					contact1.company_name = Trim(state.tPair(intcount).Value)
				Case "curpos"
					' curpos is the position handed to answeringMachine on the answer page. A zero
					' there is later replaced by 1.
					intAnswer = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "custom1"
					contact1.custom1 = Trim(state.tPair(intcount).Value)
				Case "custom2"
					contact1.custom2 = Trim(state.tPair(intcount).Value)
				' Names ending in ".x" come from image submit buttons, which post their click
				' coordinates as name.x and name.y. Matching ".x" alone therefore detects the
				' click once.
				Case "delalloldmsg.x"
					intDelAllOldMsgs = 1
				Case "deleteid"
					lcRecID = state.tPair(intcount).Value
				Case "deletemsg.x"
					blnDeleteMsg = 1
				Case "deleteone"
					blnDeleteOne = 1
				' dialaphonenumber makes the request a dial request and sets blnDialNum. That flag
				' later replaces the whole page with a short stub.
				Case "dialaphonenumber"
					lcDialNum = "dialnum"
					blnDialNum = 1
				Case "display_image"
					contact1.Misc6 = Trim(state.tPair(intcount).Value)
				Case "doaction"
					' doaction puts its lower-cased value into the same variable as
					' dialaphonenumber. "addpb" adds a phonebook entry, and "dialnum" dials; if
					' both fields are posted, the later one decides.
					lcDialNum = LCase(state.tPair(intcount).Value)
				Case "editentry"
					blnEditEntry = 1 ' from Edit from Phone book
				Case "editid"
					intUserID = CInt(Val(Trim(state.tPair(intcount).Value)))
				Case "editlastcaller"
					blnEditFromLastCaller = 1
				Case "editone"
					blnEditOne = 1
				Case "editoptions"
					intEdit = 1
				' editvbox and addvbox both open the voice box editor. blnFoundVoicebox records
				' which of the two was clicked.
				Case "editvbox"
					lcpage = "vboxedit"
					blnFoundVoicebox = True
				Case "editvoicebox"
					intSaveVB = 1
				Case "deletevoicebox"
					blnDeleteVocieBox = 1
				Case "editwaptab"
					intEditContact = Val(Trim(state.tPair(intcount).Value))
				Case "editwapentry"
					blnEditContact = 1
				Case "email_address"
					contact1.email_address = Trim(state.tPair(intcount).Value)
				Case "email_address_2"
					contact1.email_address_2 = Trim(state.tPair(intcount).Value)
				Case "email_address_3"
					contact1.email_address_3 = Trim(state.tPair(intcount).Value)
				Case "email_forward"
					mailbox1.email_forward = state.tPair(intcount).Value
				Case "enableringpattern"
					contact1.EnableRingPattern = True
				Case "fax_home"
					contact1.fax_home = state.tPair(intcount).Value.Trim
				Case "fax_work"
					contact1.fax_work = state.tPair(intcount).Value.Trim
				Case "first"
					lcFirst = state.tPair(intcount).Value
				Case "gotocalleridoptions"
					lcpage = "cidoptions"
				Case "greeting"
					mailbox1.greeting = state.tPair(intcount).Value.Trim
				Case "hangup"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.flags = contact1.flags Or 2
					End If
				Case "headstyle"
					intHeadStyle = 1
				Case "hideblocked"
					SaveSettingWithFile("Settings", strUserName & "hideblocked", state.tPair(intcount).Value, PluginINI)
				Case "hidelinks"
					SaveSettingWithFile("Settings", "hidelinks", state.tPair(intcount).Value, PluginINI)
				Case "hideprivooa"
					hidePrivOOA = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "home_address_1"
					contact1.home_address_1 = state.tPair(intcount).Value
				Case "home_address_2"
					contact1.home_address_2 = state.tPair(intcount).Value
				Case "home_address_3"
					contact1.home_address_3 = state.tPair(intcount).Value
				Case "home_city"
					contact1.home_city = state.tPair(intcount).Value
				Case "home_country"
					contact1.home_country = state.tPair(intcount).Value
				Case "home_phone"
					contact1.home_phone = state.tPair(intcount).Value
				Case "home_phone_2"
					contact1.home_phone_2 = state.tPair(intcount).Value
				Case "home_postal_code"
					contact1.home_postal_code = state.tPair(intcount).Value
				Case "home_state_province"
					contact1.home_state_province = state.tPair(intcount).Value
				' Choosing a user name also switches to that user's permission page.
				Case "hsusername"
					lcUserName = state.tPair(intcount).Value
					lcpage = "userpermissions"
				Case "labeladmin"
					SaveSettingWithFile("Labels", "admin", state.tPair(intcount).Value, PluginINI)
				Case "labelanswering"
					SaveSettingWithFile("Labels", "answering", state.tPair(intcount).Value, PluginINI)
				Case "labelcallerid"
					SaveSettingWithFile("Labels", "callerid", state.tPair(intcount).Value, PluginINI)
				Case "labellastcaller"
					SaveSettingWithFile("Labels", "lastcaller", state.tPair(intcount).Value, PluginINI)
				Case "labelmailbox"
					SaveSettingWithFile("Labels", "mailbox", state.tPair(intcount).Value, PluginINI)
				Case "labelphonebook"
					SaveSettingWithFile("Labels", "phonebook", state.tPair(intcount).Value, PluginINI)
				Case "labelsettings"
					SaveSettingWithFile("Labels", "Settings", state.tPair(intcount).Value, PluginINI)
				Case "labelusers"
					SaveSettingWithFile("Labels", "users", state.tPair(intcount).Value, PluginINI)
				Case "last"
					lcLast = state.tPair(intcount).Value
				Case "lastcallmessagestring"
					SaveSettingWithFile("LastCaller", "message", state.tPair(intcount).Value, PluginINI)
				Case "lastletter"
					strLastLetter = state.tPair(intcount).Value
				Case "lettertab"
					SaveSettingWithFile("Settings", strUserName & "lastletter", state.tPair(intcount).Value, PluginINI)
				Case "listmbox"
					lcpage = "mailbox"
				Case "mailboxdefault"
					' The flag is set only when the value is exactly "mailboxdefault"; any other
					' posted value leaves it False.
					If state.tPair(intcount).Value = "mailboxdefault" Then
						blnMailboxDefault = True
					End If
				Case "mbcommand"
					lcMailboxAction = state.tPair(intcount).Value
				Case "mbnumber"
					mailbox1.Number = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "mbnumberadd"
					intMailboxAdmin = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "mdisplayoldest"
					' The global is changed and persisted only when the posted value differs from
					' the current one. This keeps the running option and the INI file in step.
					If gDisplayOldestVMFirst <> CBool(state.tPair(intcount).Value.Trim) Then
						gDisplayOldestVMFirst = CBool(state.tPair(intcount).Value.Trim)
						SaveSettingWithFile("HSPhone", "gDisplayOldestVMFirst", gDisplayOldestVMFirst.ToString, PluginINI) ' For future launches
					End If
				Case "phoneeditafteradd"
					If gPhoneEditAfterAdd <> CBool(state.tPair(intcount).Value.Trim) Then
						gPhoneEditAfterAdd = CBool(state.tPair(intcount).Value.Trim)
						SaveSettingWithFile("", "HSPhone", "gPhoneEditAfterAdd", gPhoneEditAfterAdd.ToString, PluginINI) ' For future launches
					End If
				Case "firstemptybox"
					If gFirstEmptyMailbox <> CBool(state.tPair(intcount).Value.Trim) Then
						gFirstEmptyMailbox = CBool(state.tPair(intcount).Value.Trim)
						SaveSettingWithFile("", "HSPhone", "gFirstEmptyMailbox", gFirstEmptyMailbox.ToString, PluginINI) ' For future launches
					End If
				Case "misc1"
					contact1.Misc1 = state.tPair(intcount).Value
				Case "misc2"
					contact1.Misc2 = state.tPair(intcount).Value
				Case "misc3"
					contact1.Misc3 = state.tPair(intcount).Value
				Case "misc4"
					contact1.Misc4 = state.tPair(intcount).Value
				Case "misc5"
					contact1.Misc5 = state.tPair(intcount).Value
				Case "misc1type"
					Misc1type = state.tPair(intcount).Value
				Case "misc2type"
					Misc2type = state.tPair(intcount).Value
				Case "misc3type"
					Misc3type = state.tPair(intcount).Value
				Case "misc4type"
					Misc4type = state.tPair(intcount).Value
				Case "misc5type"
					Misc5type = state.tPair(intcount).Value
				Case "misc1label"
					SaveSettingWithFile("", "MiscFields", "Misc1", state.tPair(intcount).Value, PluginINI)
				Case "misc2label"
					SaveSettingWithFile("", "MiscFields", "Misc2", state.tPair(intcount).Value, PluginINI)
				Case "misc3label"
					SaveSettingWithFile("", "MiscFields", "Misc3", state.tPair(intcount).Value, PluginINI)
				Case "misc4label"
					SaveSettingWithFile("", "MiscFields", "Misc4", state.tPair(intcount).Value, PluginINI)
				Case "misc5label"
					SaveSettingWithFile("", "MiscFields", "Misc5", state.tPair(intcount).Value, PluginINI)
				Case "modifyfields"
					lcModifyfields = state.tPair(intcount).Value
				Case "msgfile"
					lcMsgName = state.tPair(intcount).Value
				Case "name"
					lcName = state.tPair(intcount).Value
				Case "newfirstname"
					lcNewUserName = state.tPair(intcount).Value
				Case "newlastname"
					lcNewLastName = state.tPair(intcount).Value
				Case "newphonenumber"
					strNewPhoneNumber = state.tPair(intcount).Value
				Case "newvboxname"
					mailbox1.username = Trim(state.tPair(intcount).Value)
				Case "notify_hi_water"
					mailbox1.notify_hi_water = CShort(Val(Trim(state.tPair(intcount).Value)))
				Case "num2dial"
					' num2dial and number both fill lcNumber, which is used by both the
					' add-phonebook and the dial actions.
					lcNumber = state.tPair(intcount).Value
				Case "number"
					lcNumber = state.tPair(intcount).Value
				Case "orderdir"
					lcOrderBehavior = state.tPair(intcount).Value
				Case "outareacid"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or 64
					End If
				Case "page"
					' An explicit page choice can still be overridden after the loop by addnew,
					' canceloptions, editone, editoptions, the voice box actions, or a saved last
					' page.
					lcpage = LCase(state.tPair(intcount).Value)
				Case "pager_number"
					mailbox1.pager_number = state.tPair(intcount).Value
				Case "page_answer"
					lcPageAMResponse = Trim(state.tPair(intcount).Value)
				Case "page_callerid"
					lcPageCallerIDResponse = Trim(state.tPair(intcount).Value)
				Case "page_phonebook"
					lcPagePhonebookResponse = Trim(state.tPair(intcount).Value)
				Case "page_lastcaller"
					lcPageLastCallerResponse = Trim(state.tPair(intcount).Value)
				Case "page_useradmin"
					lcPageUserAdminResponse = Trim(state.tPair(intcount).Value)
				Case "page_admin"
					lcPageAdminResponse = Trim(state.tPair(intcount).Value)
				Case "page_vboxadmin"
					lcPageVBoxResponse = Trim(state.tPair(intcount).Value)
				' Selecting the permission save also returns the user to the user admin list.
				Case "pagepermissionsave"
					blnPermissions = 1
					lcpage = "adminusers"
				Case "pager_phone"
					contact1.pager_phone = state.tPair(intcount).Value
				Case "pager_pin"
					contact1.pager_pin = state.tPair(intcount).Value
				Case "passcode"
					mailbox1.passcode = Trim(state.tPair(intcount).Value)
				Case "popup"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or &H10
					End If
				Case "privatecid"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or &H20
					End If
				Case "ringdelay"
					contact1.RingDelay = CInt(Val(Trim(state.tPair(intcount).Value)))
				Case "ringoff"
					contact1.RingOff = CInt(Val(Trim(state.tPair(intcount).Value)))
				Case "ringon"
					contact1.RingOn = CInt(Val(Trim(state.tPair(intcount).Value)))
				Case "ringsreturn"
					SaveSettingWithFile("", "Settings", "ringsreturn", state.tPair(intcount).Value, PluginINI)
				Case "ringstollsaver"
					SaveSettingWithFile("", "Settings", "ringstollsaver", state.tPair(intcount).Value, PluginINI)
				Case "rundelmsg"
					SaveSettingWithFile("", "Settings", "rundelmsg", state.tPair(intcount).Value, PluginINI)
				Case "rundelmsgtype"
					SaveSettingWithFile("", "Settings", "rundelmsgtype", state.tPair(intcount).Value, PluginINI)
				Case "runplaymsg"
					SaveSettingWithFile("", "Settings", "runplaymsg", state.tPair(intcount).Value, PluginINI)
				Case "runplaymsgtype"
					SaveSettingWithFile("", "Settings", "runplaymsgtype", state.tPair(intcount).Value, PluginINI)
				Case "runreadmsg"
					SaveSettingWithFile("", "Settings", "runreadmsg", state.tPair(intcount).Value, PluginINI)
				Case "runreadmsgtype"
					SaveSettingWithFile("", "Settings", "runreadmsgtype", state.tPair(intcount).Value, PluginINI)
				Case "rununreadmsg"
					SaveSettingWithFile("", "Settings", "rununreadmsg", state.tPair(intcount).Value, PluginINI)
				Case "rununreadmsgtype"
					SaveSettingWithFile("", "Settings", "rununreadmsgtype", state.tPair(intcount).Value, PluginINI)
				Case "saveadminoptions"
					intAdminOptions = 1
				Case "saveoptions"
					intOptions = 1
				Case "saveshowfields"
					blnResetSortFields = 1
				Case "searchfor"
					lcSearchfor = state.tPair(intcount).Value
				Case "selecteduser"
					lcSelecteduser = state.tPair(intcount).Value
				Case "selectview"
					SaveSettingWithFile("", "Settings", strUserName & "SelectView", state.tPair(intcount).Value, PluginINI)
				Case "showletters"
					SaveSettingWithFile("", "Settings", strUserName & "showletters", state.tPair(intcount).Value, PluginINI)
				Case "sortby"
					intSortBy = 1
				Case "sortcolumn"
					SaveSettingWithFile("", "Settings", strUserName & "Sortcolumn", state.tPair(intcount).Value, PluginINI)
				Case "sortdirection"
					SaveSettingWithFile("", "Settings", strUserName & "SortDirection", state.tPair(intcount).Value, PluginINI)
				Case "specann"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.cidflags = contact1.cidflags Or 8
					End If
				Case "tag"
					mailbox1.tag = state.tPair(intcount).Value
				Case "vbox"
					lcVBName = Trim(state.tPair(intcount).Value)
				Case "vboxid"
					lcVoiceBoxNumber = state.tPair(intcount).Value
				' Stores the chosen mailbox for this user and opens the messages page at position
				' 1. The same value also becomes sFirstEmptyMailbox.
				Case "vboxnmuber"
					SaveSettingWithFile("", "Settings", strUserName & "selectmbox", state.tPair(intcount).Value, PluginINI)
					lcpage = "answer"
					intAnswer = 1
					sFirstEmptyMailbox = state.tPair(intcount).Value
				Case "vmailmessagestring"
					' The message text is URL-encoded as UTF-8 before storage, so characters such
					' as line breaks or "=" survive in the INI value.
					SaveSettingWithFile("", "LastVoiceMail", "message", HttpUtility.UrlEncode(state.tPair(intcount).Value, System.Text.Encoding.UTF8), PluginINI)
				Case "voiceboxchoose.x"
					lcpage = "changevbox"
				Case "vrenable"
					If Val(Trim(state.tPair(intcount).Value)) > 0 Then
						contact1.flags = contact1.flags Or 1
					End If
			End Select
		Next intcount


		' A delete request without a record id is dropped here, so the delete block never looks up
		' record 0.
		If lcRecID = "" And blnDeleteOne = 1 Then
			blnDeleteOne = 0
		End If

		' The page overrides below run in sequence. For example, canceloptions sets "phonebook"
		' after addnew has set "addtophonebook", so the phonebook wins.
		If blnAddPhonebook = 1 Then
			lcpage = "addtophonebook"
		End If

		' Reading the stored last page fills lcLastFirstname, and the redirect near the end then
		' sends the user back to that page after saving.
		If intAdminOptionsSave = 1 Then
			lcLastFirstname = GetSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			SaveSettingWithFile("", "MiscFields", "Misc1type", Misc1type, PluginINI)
			SaveSettingWithFile("", "MiscFields", "Misc2type", Misc2type, PluginINI)
			SaveSettingWithFile("", "MiscFields", "Misc3type", Misc3type, PluginINI)
			SaveSettingWithFile("", "MiscFields", "Misc4type", Misc4type, PluginINI)
			SaveSettingWithFile("", "MiscFields", "Misc5type", Misc5type, PluginINI)
		End If

		If blnPhonebook = 1 Then
			lcpage = "phonebook"
		End If

		If intDelAllOldMsgs = 1 Then
			lcDeleteAllOld = deleteallold(1) ' do a deletall on old messages
		End If

		' The message file name comes from the form. It is deleted only if the combined path
		' resolves inside gMessagesPath; for example, "..\other\a.wav" resolves outside that
		' folder and is kept.
		If blnDeleteMsg = 1 Then
			If IsPathInFolder(gPhoneApp.gMessagesPath, gPhoneApp.gMessagesPath & lcMsgName) Then
				ghsp.MBDeleteMessage(gPhoneApp.gMessagesPath & lcMsgName)
			End If

			' The rundelmsg hook runs after every posted delete, whether or not a file was
			' removed. A type of "0" fires the stored event number; any other type runs the stored
			' value as a script file name.
			If GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI) <> "" Then
				If GetSettingWithFile("", "Settings", "rundelmsgtype", "0", PluginINI) = "0" Then
					' Trigger
					TriggerEvent_local(CInt(GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI)), "", 0, "", False)
				Else
					strCurrentScriptFilename = GetSettingWithFile("", "Settings", "rundelmsg", "", PluginINI)
					If Len(Trim(strCurrentScriptFilename)) > 0 Then
						TriggerRunScript(strCurrentScriptFilename, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
					End If
				End If
			End If
		End If

		' The record is deleted only when its stored first and last names, joined by a space,
		' match the posted name ignoring case and outer spaces. For example, First "Ann" and Last
		' "Lee" give "Ann Lee", which matches a posted "ann lee".
		If blnDeleteOne = 1 Then
			selecteduser = ghsp.ADRGetByRef(CInt(Val(lcRecID)))
			' This overwrites lcFirst and lcLast with the record's own names, replacing any posted
			' first or last values for the rest of the request.
			lcLast = selecteduser.Last
			lcFirst = selecteduser.First
			loname = lcFirst & " " & lcLast
			If loname.ToLower.Trim = lcName.ToLower.Trim Then
				ghsp.ADRDeleteByRef(CInt(Val(lcRecID)))
			End If
			selecteduser = Nothing
			' ConfigChange is called even when the names did not match and nothing was deleted.
			gPhoneApp.ConfigChange()
		End If

		If lcDialNum <> "" Then
			' "addpb" stores the posted name and number through addphonebook. The returned id goes
			' into intUserID, which the edit page can use later.
			If lcDialNum = "addpb" Then
				intUserID = addphonebook(lcName, lcNumber, False)
			ElseIf lcDialNum = "dialnum" Then
				airprefix = GetSettingWithFile("", "HSPhone", "gLocalAC", "", PluginINI)
				lprefix = GetSettingWithFile("", gPhoneApp.LineName(0), "gPrefixLD", "", PluginINI)
				apre = GetSettingWithFile("", gPhoneApp.LineName(0), "gPrefixAll", "", PluginINI)
				lcNumber = CleanNumber(lcNumber, True) ' just numbers

				' Only the first three digits are compared with the local area code. With gLocalAC
				' "555", the number "5551234567" becomes "1234567". With gPrefixLD "1", the number
				' "2125550100" becomes "12125550100".
				If Left(lcNumber, 3) = airprefix Then
					lcNumber = Right(lcNumber, Len(lcNumber) - 3)
				Else
					lcNumber = lprefix & lcNumber
				End If
				' The all-calls prefix goes in front of everything else. For example, gPrefixAll
				' "9" turns "1234567" into "91234567".
				If apre <> "" Then lcNumber = apre & lcNumber
				WriteMon("Phone", "Dialing: " & lcNumber, "", 0, "", 0, True)

				tapi = CShort(ghsp.LINEDial(1, lcNumber, False, False))
			End If
		End If

		' editentry loads the record by intUserID. addnewentry creates a new record and adds it to
		' PhoneApp.AddressBook under the key "K" plus its Ref, for example "K42".
		If blnEditEntry = 1 Or blnAddLastCaller = 1 Then
			If blnEditEntry = 1 Then
				selecteduser = ghsp.ADRGetByRef(intUserID)
			Else
				selecteduser = ghsp.ADRNew()
				PhoneApp.AddressBook.Add(selecteduser, "K" & selecteduser.Ref.ToString())
			End If

			' Every field below is copied from contact1. A field that was not posted in this
			' request therefore gets contact1's initial value, not the stored one.
			selecteduser.First = lcFirst
			selecteduser.Last = lcLast
			selecteduser.flags = contact1.flags
			selecteduser.cidflags = contact1.cidflags
			selecteduser.cid_name = contact1.cid_name
			selecteduser.EnableRingPattern = contact1.EnableRingPattern

			selecteduser.RingDelay = contact1.RingDelay
			selecteduser.RingOff = contact1.RingOff
			selecteduser.RingOn = contact1.RingOn

			selecteduser.business_address_1 = contact1.business_address_1
			selecteduser.business_address_2 = contact1.business_address_2
			selecteduser.business_address_3 = contact1.business_address_3
			selecteduser.business_city = contact1.business_city
			selecteduser.business_state_province = contact1.business_state_province
			selecteduser.business_postal_code = contact1.business_postal_code
			selecteduser.business_country = contact1.business_country
			selecteduser.home_address_1 = contact1.home_address_1
			selecteduser.home_address_2 = contact1.home_address_2
			selecteduser.home_address_3 = contact1.home_address_3
			selecteduser.home_city = contact1.home_city
			selecteduser.home_state_province = contact1.home_state_province
			selecteduser.home_postal_code = contact1.home_postal_code
			selecteduser.home_country = contact1.home_country

			Dim lcContactGroup As String = ""
			' The old group value, if posted, wins over the new one. If neither is posted, the
			' record keeps the group it already had.
			If lcOldFLContact <> "" Then
				lcContactGroup = lcOldFLContact
				selecteduser.cid_group_category = lcContactGroup
			Else
				If contact1.cid_group_category <> "" Then
					lcContactGroup = contact1.cid_group_category
					selecteduser.cid_group_category = lcContactGroup
				End If
			End If

			selecteduser.company_name = contact1.company_name
			selecteduser.home_phone = contact1.home_phone
			selecteduser.home_phone_2 = contact1.home_phone_2

			selecteduser.fax_work = contact1.fax_work
			selecteduser.fax_home = contact1.fax_home

			selecteduser.pager_pin = contact1.pager_pin
			selecteduser.pager_phone = contact1.pager_phone
			selecteduser.custom1 = contact1.custom1
			selecteduser.custom2 = contact1.custom2
			selecteduser.Misc1 = contact1.Misc1
			selecteduser.Misc2 = contact1.Misc2
			selecteduser.Misc3 = contact1.Misc3
			selecteduser.Misc4 = contact1.Misc4
			selecteduser.Misc5 = contact1.Misc5
			selecteduser.Misc6 = contact1.Misc6
			selecteduser.email_address = contact1.email_address
			selecteduser.email_address_2 = contact1.email_address_2
			selecteduser.email_address_3 = contact1.email_address_3
			selecteduser.business_phone = contact1.business_phone
			selecteduser.business_phone_2 = contact1.business_phone_2
			selecteduser.cell_phone = contact1.cell_phone
			selecteduser.cell_phone_2 = contact1.cell_phone_2
			selecteduser.announcement = contact1.announcement
			selecteduser.announce_local_wav = contact1.announce_local_wav
			selecteduser.answer_rings = contact1.answer_rings
			selecteduser.answer_rings_count = contact1.answer_rings_count

			' No posted field fills MiscNum1 to MiscNum4, so these copies carry contact1's initial
			' values.
			selecteduser.MiscNum1 = contact1.MiscNum1
			selecteduser.MiscNum2 = contact1.MiscNum2
			selecteduser.MiscNum3 = contact1.MiscNum3
			selecteduser.MiscNum4 = contact1.MiscNum4

			' After the save, configuration listeners are notified and the voice commands are
			' rebuilt from the address book.
			ghsp.ADRSave()
			gPhoneApp.ConfigChange()
			gSpeech.CreateVoiceCommands()
			selecteduser = Nothing

			' For a new entry, the phonebook reopens at the first letter of the last name and at
			' the entry's group. For example, Last "smith" stores "S", and with no group the
			' stored category is "All".
			If blnAddLastCaller = 1 Then
				strFirstLetter = UCase(Left(lcLast, 1))
				SaveSettingWithFile("", "Settings", strUserName & "lastletter", strFirstLetter, PluginINI)
				If lcContactGroup = "" Then
					SaveSettingWithFile("", "Settings", strUserName & "lastcategory", "All", PluginINI)
				Else
					SaveSettingWithFile("", "Settings", strUserName & "lastcategory", lcContactGroup, PluginINI)
				End If
			End If
			SaveSettingWithFile("", "Settings", strUserName & "ComeFrom", "phoneBook", PluginINI)
			lcpage = "phonebook"
		End If

		' The tabbed edit saves only the fields on the tab given by editwaptab: 1 for names, home
		' details, email and cell phones; 2 for business details and pager; 3 for flags and
		' answering options. Any other tab value saves the record unchanged.
		If blnEditContact = 1 Then
			selecteduser = ghsp.ADRGetByRef(intUserID)
			lcIDCheck = intUserID.ToString

			If intEditContact = 1 Then
				selecteduser.First = lcFirst
				selecteduser.Last = lcLast

				selecteduser.home_address_1 = contact1.home_address_1
				selecteduser.home_address_2 = contact1.home_address_2
				selecteduser.home_address_3 = contact1.home_address_3
				selecteduser.home_city = contact1.home_city
				selecteduser.home_state_province = contact1.home_state_province
				selecteduser.home_postal_code = contact1.home_postal_code
				selecteduser.home_country = contact1.home_country

				selecteduser.home_phone = contact1.home_phone
				selecteduser.home_phone_2 = contact1.home_phone_2

				selecteduser.fax_home = contact1.fax_home
				selecteduser.custom1 = contact1.custom1
				selecteduser.custom2 = contact1.custom2
				selecteduser.Misc1 = contact1.Misc1
				selecteduser.Misc2 = contact1.Misc2
				selecteduser.Misc3 = contact1.Misc3
				selecteduser.Misc4 = contact1.Misc4
				selecteduser.Misc5 = contact1.Misc5
				selecteduser.Misc6 = contact1.Misc6
				selecteduser.email_address = contact1.email_address
				selecteduser.email_address_2 = contact1.email_address_2
				selecteduser.email_address_3 = contact1.email_address_3

				selecteduser.cell_phone = contact1.cell_phone
				selecteduser.cell_phone_2 = contact1.cell_phone_2
			End If

			If intEditContact = 2 Then
				selecteduser.fax_work = contact1.fax_work
				selecteduser.company_name = contact1.company_name
				selecteduser.business_address_1 = contact1.business_address_1
				selecteduser.business_address_2 = contact1.business_address_2
				selecteduser.business_address_3 = contact1.business_address_3
				selecteduser.business_city = contact1.business_city
				selecteduser.business_state_province = contact1.business_state_province
				selecteduser.business_postal_code = contact1.business_postal_code
				selecteduser.business_country = contact1.business_country

				selecteduser.pager_pin = contact1.pager_pin
				selecteduser.pager_phone = contact1.pager_phone

				selecteduser.business_phone = contact1.business_phone
				selecteduser.business_phone_2 = contact1.business_phone_2
			End If

			If intEditContact = 3 Then
				intNum = 0
				selecteduser.flags = contact1.flags
				selecteduser.cidflags = contact1.cidflags

				selecteduser.announce_local_wav = contact1.announce_local_wav
				selecteduser.answer_rings = contact1.answer_rings
				selecteduser.answer_rings_count = contact1.answer_rings_count
			End If

			ghsp.ADRSave()
			gPhoneApp.ConfigChange()
			selecteduser = Nothing

			' No page case below matches "pe", so unless a saved last page overrides it, the Case
			' Else messages page is built.
			lcpage = "pe"
			administratorid = intEditContact
		End If

		' The posted letter is stored in upper case so that the phonebook reopens at that letter
		' after editing.
		If blnEditFromLastCaller = 1 Then
			SaveSettingWithFile("", "Settings", strUserName & "lastletter", UCase(strLastLetter), PluginINI)
			SaveSettingWithFile("", "Settings", strUserName & "ComeFrom", "lastCaller", PluginINI)
			lcpage = "editfromnewuser"
		End If

		If blnEditOne = 1 Then
			SaveSettingWithFile("", "Settings", strUserName & "ComeFrom", "phoneBook", PluginINI)
			lcpage = "editinphonebook"
		End If

		If intEdit = 1 Then
			lcpage = "phonebookoptions"
		End If

		' The sum is 1 only when exactly one of save, add and delete is posted. If two of them
		' come in together, the sum is 2 and no voice box change is made.
		If intSaveVB + intAddVB + blnDeleteVocieBox = 1 Then
			If blnDeleteVocieBox = 1 Then
				i = 1
				' MailBoxes is read by 1-based index until an error or Nothing marks the end. The
				' first mailbox whose username equals the posted vboxid is removed, and the loop
				' stops there.
				Do
					Err.Clear()
					SelectedVoiceBox = Nothing
					SelectedVoiceBox = PhoneApp.MailBoxes(i)
					If Err.Number <> 0 Or SelectedVoiceBox Is Nothing Then
						Exit Do
					End If
					If SelectedVoiceBox.username = lcVoiceBoxNumber Then
						PhoneApp.MailBoxes.Remove(i)
						SelectedVoiceBox = Nothing
						Exit Do
					End If
					i = i + 1
				Loop
			ElseIf intAddVB = 1 Then
				' The add path looks for an existing mailbox with the posted mbnumberadd. If none
				' matches, a new mailbox is created, and the posted mbnumber becomes its Number.
				For Each SelectedVoiceBox In PhoneApp.MailBoxes
					If SelectedVoiceBox.Number = intMailboxAdmin Then
						Exit For
					End If
				Next
				If SelectedVoiceBox.Number <> intMailboxAdmin Then
					SelectedVoiceBox = ghsp.MBNew()
					SelectedVoiceBox.Number = mailbox1.Number
				Else
					SelectedVoiceBox.Number = mailbox1.Number
				End If
			Else
				SelectedVoiceBox = ghsp.MBGetByName(lcVoiceBoxNumber)
				' Bit 8 marks the default mailbox. It is carried into the posted attributes so
				' that editing a default mailbox does not clear its default status.
				If (SelectedVoiceBox.attributes And 8) = 8 Then
					mailbox1.attributes = mailbox1.attributes Or 8
				End If
			End If

			' Fields are copied only when the chosen mailbox has the posted mbnumber. The delete
			' branch leaves SelectedVoiceBox as Nothing, so nothing is copied after a delete.
			If SelectedVoiceBox IsNot Nothing Then
				If SelectedVoiceBox.Number = mailbox1.Number Then
					SelectedVoiceBox.username = mailbox1.username
					SelectedVoiceBox.passcode = mailbox1.passcode
					SelectedVoiceBox.Number = mailbox1.Number
					SelectedVoiceBox.greeting = mailbox1.greeting
					SelectedVoiceBox.email_forward = mailbox1.email_forward
					SelectedVoiceBox.cellphone_number = mailbox1.cellphone_number
					SelectedVoiceBox.notify_hi_water = mailbox1.notify_hi_water
					' The mbcommand text is stored after a semicolon in pager_number. For example,
					' "5551234" and "call" give "5551234;call".
					SelectedVoiceBox.pager_number = mailbox1.pager_number & ";" & lcMailboxAction
					SelectedVoiceBox.tag = mailbox1.tag
					SelectedVoiceBox.attributes = mailbox1.attributes
					' Bit 8 is cleared on every mailbox and then set on this one, so after the
					' save exactly one mailbox is the default.
					If blnMailboxDefault Then
						For Each mailbox2 In PhoneApp.MailBoxes
							mailbox2.attributes = mailbox2.attributes And Not 8
						Next
						SelectedVoiceBox.attributes = SelectedVoiceBox.attributes Or 8
					End If
					ghsp.MBSave()
				End If
				SelectedVoiceBox = Nothing
			End If
			lcpage = "mailbox"
		End If

		If blnPermissions = 1 AndAlso GetPageSecurity("page_useradmin") <> 0 Then ' only a user who may open the user admin page saves permissions
			' Each page permission for the selected user is written as "1" or "0" under the
			' section "permission_" plus the user name. A checkbox that was not posted is saved as
			' "0".
			If lcPageAMResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_answer", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_answer", "0", PluginINI)
			End If

			If lcPageCallerIDResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_callerid", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_callerid", "0", PluginINI)
			End If

			If lcPagePhonebookResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_phonebook", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_phonebook", "0", PluginINI)
			End If

			If lcPageLastCallerResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_lastcaller", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_lastcaller", "0", PluginINI)
			End If

			If lcPageVBoxResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_vboxadmin", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_vboxadmin", "0", PluginINI)
			End If

			If lcPageUserAdminResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_useradmin", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_useradmin", "0", PluginINI)
			End If

			If lcPageAdminResponse = "1" Then
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_admin", "1", PluginINI)
			Else
				SaveSettingWithFile("", "permission_" & lcSelecteduser, "page_admin", "0", PluginINI)
			End If
		End If

		' The call history count is saved per user. Reading the last page triggers the return
		' redirect below.
		If intAdminOptions = 1 Then
			SaveSettingWithFile("", "Settings", strUserName & "callhistory", lcCallHistory, PluginINI)
			lcLastFirstname = GetSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
		End If

		' hidePrivOOA was already set by the form loop; this block only persists it together with
		' the column width.
		If intOptions = 1 Then
			SaveSettingWithFile("", "Settings", strUserName & "colWide", CStr(intColwide), PluginINI)
			SaveSettingWithFile("", "Settings", strUserName & "hidePrivOOA", CStr(hidePrivOOA), PluginINI)
		End If

		' Every known field is written as 1 or 0. Because arrFields was zeroed first, fields left
		' unchecked on the show-fields page are saved as hidden.
		If blnResetSortFields = 1 Then ' from show fields page
			For nIdentity = 1 To SSFields.Count
				tmpAddressbookfield = SSFields.Item(nIdentity)
				SaveSettingWithFile("", "Settings", strUserName & "sf" & tmpAddressbookfield.FieldNumber.ToString(), arrFields(nIdentity).ToString(), PluginINI)
			Next
		End If

		If intSortBy = 1 Then
			' An empty search field stores an empty criterion, which clears the previous search.
			If lcSearchfor <> "" Then
				SaveSettingWithFile("", "Settings", strUserName & "searchCriteria", lcSearchfor, PluginINI)
			Else
				SaveSettingWithFile("", "Settings", strUserName & "searchCriteria", "", PluginINI)
			End If
		End If

		' lcLastFirstname is filled only by the two admin option saves. It overrides any page
		' chosen earlier, and an unrecognised stored page falls back to "answer".
		If lcLastFirstname <> "" Then
			If lcLastFirstname = "answer" Then
				lcpage = "answer"
			ElseIf lcLastFirstname = "callerid" Then
				lcpage = "callerid"
			ElseIf lcLastFirstname = "phonebook" Then
				lcpage = "phonebook"
			Else
				lcpage = "answer"
			End If
		End If

		' The skin comes from the touchpad_skin cookie. Skin 3 together with the head style
		' switches the touch-pad layout to the PPC menu.
		Dim intskin As Short = CShort(Val(Trim(gWebServer.GetCookieValue("touchpad_skin"))))
		If intskin = 3 And intHeadStyle = 1 Then
			intUsePPC = 1
		End If


		' The builders for the answer, caller ID and phonebook pages record the user's "lastpage",
		' which is what the option saves return to.
		Select Case lcpage

			Case "addtophonebook"
				lcWebResponse = EditAddressBook("add", 0, "", "")
				lcHead = "New Entry"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "admin"
				intAdmin = 1
				lcWebResponse = adminOpts
				lcHead = "Settings"
			Case "adminmenu"
				intAdmin = 1
				lcHead = "Admin"
			Case "adminusers"
				intAdmin = 1
				lcWebResponse = adminUsers
				lcHead = "User Admin"
			Case "answer"
				' Position 0 means none was posted, so the first message position is used.
				If intAnswer = 0 Then intAnswer = 1
				lcWebResponse = answeringMachine(intAnswer)
				lcHead = "Messages"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "answer", PluginINI)
			Case "callerid"
				lcWebResponse = CallerIDBox(1, dtmCalleridsort, lcOrderBehavior, confPage)
				lcHead = "Caller ID"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "callerid", PluginINI)
			Case "changevbox"
				lcWebResponse = changemailbox
				lcHead = "Mailbox"
			Case "editfromnewuser"
				lcWebResponse = EditAddressBook("add", 0, lcNewLastName & "," & lcNewUserName, strNewPhoneNumber)
				lcHead = "Edit Entry"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "editinphonebook"
				lcWebResponse = EditAddressBook("edit", intUserID, "", "")
				lcHead = "Edit Entry"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "mailbox"
				intAdmin = 1
				lcWebResponse = ListVBox
				lcHead = "Mailbox Admin"
			Case "cidoptions"
				intAdmin = 1
				lcWebResponse = phoneCIDOptions
				lcHead = "Options"
			Case "phonebook"
				lcWebResponse = Phonebook(lcModifyfields)
				lcHead = "Address Book"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "phonebookoptions"
				lcWebResponse = phonebookoptions
				lcHead = "Address Book Options"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "ppcbook"
				lcWebResponse = LetterPPC
				lcHead = "Addressbook"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "phonebook", PluginINI)
			Case "userpermissions"
				intAdmin = 1
				lcWebResponse = PagePermissions(lcUserName)
				lcHead = "Permissions"
			Case "vboxedit"
				intAdmin = 1
				If blnFoundVoicebox And lcVBName.Trim = "" Then
					' permission problem. Takes care if illegal users attempts a vbox add and forgets the name.
				End If
				lcWebResponse = EditVBox(lcVBName.Trim)

				' An empty mailbox name means the editor is adding a new mailbox; a non-empty one
				' means it is editing that mailbox.
				If lcVBName.Trim = "" Then
					lcHead = "Add Voice Mailbox"
				Else
					lcHead = "Edit Voice Mailbox"
				End If
			' Any page name without its own case, including an empty one, shows the messages page
			' at position 1.
			Case Else
				lcWebResponse = answeringMachine(1)
				lcHead = "Messages"
				SaveSettingWithFile("", "Settings", strUserName & "lastpage", "answer", PluginINI)
		End Select

		Dim htmOut As New Scheduler.Classes.clsString

		' The head style omits the title bar and uses the touch-pad or PPC menu. Otherwise the
		' title bar, a spacer and the standard phone menu are added.
		If intHeadStyle = 1 Then
			If intUsePPC = 1 Then
				htmOut.Add(phoneMenuPPC())
			Else
				htmOut.Add(phoneMenuTP())
			End If
		Else
			htmOut.Add(confPage.AddTitleBar(lcHead, state.UserName, False))
			htmOut.Add("<img border=""0"" src=""/images/HomeSeer/ui/5-x-5_trans_spacer.gif"">")
			htmOut.Add("<br>")
			htmOut.Add(phoneMenu(lcHead))
		End If

		' Only admin pages (settings, users, mailboxes, options, permissions, voice box edit) add
		' the admin menu under the main menu.
		If intAdmin = 1 Then
			If intHeadStyle = 1 Then
				htmOut.Add(phoneAdminMenuTP())
			Else
				htmOut.Add(phoneAdminMenu(lcHead))
			End If
		End If

		htmOut.Add("<br>")
		htmOut.Add("<img border=""0"" src=""/images/HomeSeer/ui/5-x-5_trans_spacer.gif"">")
		htmOut.Add("<br>")

		htmOut.Add(lcWebResponse)

		' A dial request throws away the built page and returns only a minimal HTML body with
		' headers. With the head style, the built page is kept and headers are put in front of it.
		If blnDialNum = 1 Then
			Dim lcResultBuild As String = "<html><head></head><body>HomeSeer Phone</body></html>"

			htmOut.Reset()
			htmOut.Add(BuildHeaders(lcResultBuild))
			htmOut.Add(lcResultBuild)
		Else
			If intHeadStyle = 1 Then
				Dim lcResultBuild As String = htmOut.value
				htmOut.Reset()
				htmOut.Add(BuildHeaders(lcResultBuild))
				htmOut.Add(lcResultBuild)
			End If
		End If

		PhoneWebPostHandle = htmOut.value
		Exit Function

error1:
		WriteMon("PhoneWebPostHandle", "Experienced error " & Err.Number & ", " & Err.Description & " on line " & Convert.ToString(Erl()), "", 0, "", 0, True)
	End Function

	''' <summary>
	''' Checks whether candidate resolves to a path strictly inside baseFolder. An empty baseFolder
	''' stands for the current directory, and the comparison ignores case.
	''' </summary>
	Private Function IsPathInFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
		Try
			Dim root As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
			' A trailing separator is added so that a sibling folder does not pass as inside. For
			' example, "C:\msgs2\a.wav" does not start with "C:\msgs\".
			If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
				root &= System.IO.Path.DirectorySeparatorChar
			End If
			Dim full As String = System.IO.Path.GetFullPath(candidate)
			' The length test rejects the folder itself. For example, "C:\msgs\" is not longer
			' than the root, so it returns False.
			Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso full.Length > root.Length
		Catch
			Return False
		End Try
	End Function
End Module
