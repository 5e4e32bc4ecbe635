' Saves the phone application's mailboxes, voice messages and address book as XML files in a
' "config" folder under gExePath, and rebuilds those collections from the files on load. Each save
' builds an untyped DataTable named "row" with one column per persisted property and one row per
' object from the shared PhoneApp collections. It then moves the existing file to a .bak copy and
' writes the table with its schema. Each load reads a file back into a table and copies the
' columns by name into fresh objects, so column names must match between the paired save and load
' methods. Init must run before any load, because the loaders log missing files through
' PhoneAppRef. gExePath must be set before any call.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml

Public Class ClsDataBases
	''' <summary>
	''' Base folder for every file here. Each path is built by appending "\config\&lt;name&gt;", so
	''' that folder must exist before a save can write.
	''' </summary>
	Public gExePath As String
	Public PhoneAppRef As PhoneApp
	''' <summary>
	''' Scratch state shared by every save and load method. Each method assigns a new table to rs,
	''' and the loaders reset Pos to 0 after reading. Running two of these methods at the same time
	''' would overwrite each other's table and row index.
	''' </summary>
	Dim rs As DataTable, Row As DataRow, Pos As Integer

	''' <summary>
	''' Keeps the instance used only for logging; the collections themselves are reached through
	''' PhoneApp.
	''' </summary>
	Public Sub Init(ByVal phone_app As PhoneApp)
		PhoneAppRef = phone_app
	End Sub

	''' <summary>
	''' Writes two files in turn, mailboxes.xml and then messages.xml, each with the same
	''' back-up-then-write sequence.
	''' </summary>
	Public Sub SaveMailboxes()
		' Save to XML file in subdir 'config'
		Dim mb As clsMailbox
		Dim msgs As clsMessageFile
		' The table needs a name for WriteXml. Writing the schema as well lets ReadXml in
		' LoadMailboxes restore the column types without declaring them again.
		rs = New DataTable("row")
		With rs
			.Columns.Add("attributes", GetType(Long))
			.Columns.Add("cellphone_number", GetType(String))
			.Columns.Add("email_forward", GetType(String))
			.Columns.Add("greeting", GetType(String))
			.Columns.Add("notify_hi_water", GetType(Long))
			.Columns.Add("number", GetType(Long))
			.Columns.Add("pager_number", GetType(String))
			.Columns.Add("passcode", GetType(String))
			.Columns.Add("username", GetType(String))
			' .CursorType = ADODB.CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
			' .LockType = ADODB.LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
			' .Open() ' ADO cursor/lock/open: no DataTable equivalent

		End With
		' Counts the rows added, so the code below can tell an empty collection from a populated
		' one.
		Dim I As Short
		I = 0
		For Each mb In PhoneApp.MailBoxes
			I = I + 1
			With rs
				' The row is attached to the table first and then filled; values assigned after
				' Rows.Add go straight into the table.
				Row = .NewRow() : .Rows.Add(Row)
				' DbValue turns unset (Nothing) properties into DBNull, because a DataRow field
				' does not accept Nothing.
				Row("attributes") = DbValue(mb.attributes)
				Row("cellphone_number") = DbValue(mb.cellphone_number)
				Row("email_forward") = DbValue(mb.email_forward)
				Row("greeting") = DbValue(mb.greeting)
				Row("notify_hi_water") = DbValue(mb.notify_hi_water)
				Row("number") = DbValue(mb.Number)
				Row("pager_number") = DbValue(mb.pager_number)
				Row("passcode") = DbValue(mb.passcode)
				Row("username") = DbValue(mb.username)
				Row.EndEdit()

			End With
		Next mb
		' When there are mailboxes, any existing file is kept as .bak before the new one is
		' written. When there are none, the old file is only moved to .bak. The next LoadMailboxes
		' then finds no file and creates the default mailbox.
		If I > 0 Then
			If My.Computer.FileSystem.FileExists(gExePath & "\config\mailboxes.xml") = True Then
				' The old .bak is deleted first because File.Copy without an overwrite flag fails
				' when the destination exists. File.Delete does not fail when the file is absent.
				File.Delete(gExePath & "\config\mailboxes.bak")
				File.Copy(gExePath & "\config\mailboxes.xml", gExePath & "\config\mailboxes.bak")
				File.Delete(gExePath & "\config\mailboxes.xml")
			End If
			rs.WriteXml(gExePath & "\config\mailboxes.xml", XmlWriteMode.WriteSchema)
		Else
			If My.Computer.FileSystem.FileExists(gExePath & "\config\mailboxes.xml") = True Then
				File.Delete(gExePath & "\config\mailboxes.bak")
				File.Copy(gExePath & "\config\mailboxes.xml", gExePath & "\config\mailboxes.bak")
				File.Delete(gExePath & "\config\mailboxes.xml")
			End If

		End If
		rs.Dispose()

		' One table holds every message from every mailbox. The MailboxName column is what
		' LoadMailboxes uses to attach each message back to its owner.
		rs = New DataTable("row")
		With rs
			.Columns.Add("CIDNumber", GetType(String)) 'clsMessageFile
			.Columns.Add("CIDName", GetType(String))
			.Columns.Add("FileName", GetType(String))
			.Columns.Add("HasBeenRead", GetType(Boolean))
			.Columns.Add("length", GetType(Long))
			.Columns.Add("MailboxName", GetType(String))
			.Columns.Add("mdate", GetType(Date))
			.Columns.Add("tag", GetType(Integer))
			.Columns.Add("LineNum", GetType(Integer))
			' .CursorType = ADODB.CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
			' .LockType = ADODB.LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
			' .Open() ' ADO cursor/lock/open: no DataTable equivalent
		End With
		I = 0
		For Each mb In PhoneApp.MailBoxes
			For Each msgs In mb.messages
				I = I + 1
				With rs
					Row = .NewRow() : .Rows.Add(Row)
					Row("CIDNumber") = DbValue(msgs.CIDNumber)
					Row("CIDName") = DbValue(msgs.CIDName)
					Row("FileName") = DbValue(msgs.FileName)
					Row("HasBeenRead") = DbValue(msgs.HasBeenRead)
					Row("length") = DbValue(msgs.length)
					Row("MailboxName") = DbValue(msgs.MailboxName)
					Row("mdate") = DbValue(msgs.mdate)
					Row("tag") = DbValue(msgs.tag)
					Row("LineNum") = DbValue(msgs.LineNum)
					Row.EndEdit()

				End With
			Next msgs
		Next mb
		If I > 0 Then
			If My.Computer.FileSystem.FileExists(gExePath & "\config\messages.xml") = True Then
				File.Delete(gExePath & "\config\messages.bak")
				File.Copy(gExePath & "\config\messages.xml", gExePath & "\config\messages.bak")
				File.Delete(gExePath & "\config\messages.xml")
			End If
			rs.WriteXml(gExePath & "\config\messages.xml", XmlWriteMode.WriteSchema)
		Else
			If My.Computer.FileSystem.FileExists(gExePath & "\config\messages.xml") = True Then
				File.Delete(gExePath & "\config\messages.bak")
				File.Copy(gExePath & "\config\messages.xml", gExePath & "\config\messages.bak")
				File.Delete(gExePath & "\config\messages.xml")
			End If
		End If
		rs.Dispose()
	End Sub

	''' <summary>
	''' Under On Error Resume Next, any failing statement is skipped and the loop goes on. For
	''' example, a DBNull column assigned to a String property leaves that property at its default,
	''' and the rest of the row still loads.
	''' </summary>
	Public Sub LoadMailboxes()
		On Error Resume Next
		Dim mb As clsMailbox

		' If the mailboxes file does not exist create a default one
		If System.IO.File.Exists(gExePath & "\config\mailboxes.xml") = False Then
			PhoneAppRef.log("Warning", "No mailboxes.xml file exists, creating default")
			mb = New clsMailbox
			' 10 = 8 + 2: bit 8, tested at the end as the default-box mark, and bit 2. The Exit
			' Sub below means that check is not reached on this path.
			mb.attributes = 10
			mb.Number = 1
			mb.username = "Default"
			mb.greeting = "Please leave your message at the beep"
			mb.messages = New Collection
			' Mailboxes are keyed by username, which is the key the message loop below looks them
			' up by.
			PhoneApp.MailBoxes.Add(mb, mb.username)
			' Saving right away writes mailboxes.xml, so the default is created only once.
			Call SaveMailboxes()
			Exit Sub
		End If

		rs = New DataTable("row")
		rs.ReadXml(gExePath & "\config\mailboxes.xml") : Pos = 0

		' Delete old copy of mailboxes
		While PhoneApp.MailBoxes.Count > 0
			PhoneApp.MailBoxes.Remove(1)
		End While
		Dim mailboxes_have_default_box As Boolean
		Dim I As Integer
		For I = 1 To rs.Rows.Count
			mb = New clsMailbox
			mb.attributes = rs.Rows(Pos)("attributes")
			mb.cellphone_number = rs.Rows(Pos)("cellphone_number")
			mb.email_forward = rs.Rows(Pos)("email_forward")
			mb.greeting = rs.Rows(Pos)("greeting")
			mb.notify_hi_water = rs.Rows(Pos)("notify_hi_water")
			' MakeMail Mailbox sets this negative
			mb.Number = Math.Abs(rs.Rows(Pos)("number"))
			mb.pager_number = rs.Rows(Pos)("pager_number")
			mb.passcode = rs.Rows(Pos)("passcode")
			mb.username = rs.Rows(Pos)("username")
			mb.messages = New Collection
			' A second row with a username already used raises a duplicate-key error. Resume Next
			' skips that error, so only the first mailbox with that name is kept.
			PhoneApp.MailBoxes.Add(mb, mb.username)
			Pos += 1
		Next I
		rs.Dispose()

		' Messages are optional. Without messages.xml, the mailboxes load with empty message
		' collections, and the default-box check below is skipped.
		If System.IO.File.Exists(gExePath & "\config\messages.xml") = False Then
			Exit Sub
		End If
		rs = New DataTable("row")
		rs.ReadXml(gExePath & "\config\messages.xml") : Pos = 0
		Dim msg As clsMessageFile
		For I = 1 To rs.Rows.Count
			msg = New clsMessageFile
			msg.CIDNumber = rs.Rows(Pos)("CIDNumber")
			msg.CIDName = rs.Rows(Pos)("CIDName")
			msg.FileName = rs.Rows(Pos)("FileName")
			msg.HasBeenRead = rs.Rows(Pos)("HasBeenRead")
			msg.length = rs.Rows(Pos)("length")
			msg.MailboxName = rs.Rows(Pos)("MailboxName")
			msg.mdate = rs.Rows(Pos)("mdate")
			' tag and LineNum are narrowed explicitly, because the columns read back as Integer.
			msg.tag = CShort(rs.Rows(Pos)("tag"))
			msg.LineNum = CInt(rs.Rows(Pos)("LineNum"))
			' mb is cleared and Err reset before the lookup. If MailboxName matches no key, the
			' lookup fails and is skipped, mb stays Nothing, and the message is dropped rather
			' than added to the mailbox from the previous pass.
			mb = Nothing
			Err.Clear()
			mb = CType(PhoneApp.MailBoxes(msg.MailboxName), clsMailbox)
			If Err.Number = 0 And (mb Is Nothing) = False Then
				mb.messages.Add(msg)
			End If
			Pos += 1
		Next I
		rs.Dispose()
		For Each mb In PhoneApp.MailBoxes
			' Bit 8 of attributes marks the default mailbox. If none has it, only a warning is
			' shown and loading still completes.
			If (mb.attributes And 8) <> 0 Then
				mailboxes_have_default_box = True
				Exit For
			End If
		Next mb
		If mailboxes_have_default_box = False Then
			' The missing default is reported through WriteMon, not PhoneAppRef.log, and the
			' loaded mailboxes stay in place.
			WriteMon("Error", "No default mailbox is set in your mailbox configuration. Edit your mailboxes and set one mailbox as your default", "")
		End If
	End Sub

	''' <summary>
	''' Unlike SaveMailboxes, this writes the file even when the address book is empty. Ref is not
	''' saved; LoadAddressBook gives each contact a new one.
	''' </summary>
	Public Sub SaveAddressBook()
		Dim B As clsContact
		rs = New DataTable("row")
		With rs
			.Columns.Add("announce_wav", GetType(String))
			.Columns.Add("announcement", GetType(String))
			.Columns.Add("business_phone", GetType(String))
			.Columns.Add("business_phone_2", GetType(String))
			.Columns.Add("cell_phone", GetType(String))
			.Columns.Add("cell_phone_2", GetType(String))
			.Columns.Add("cidflags", GetType(Long))
			.Columns.Add("email_address", GetType(String))
			.Columns.Add("email_address_2", GetType(String))
			.Columns.Add("email_address_3", GetType(String))
			.Columns.Add("first", GetType(String))
			.Columns.Add("flags", GetType(Long))
			.Columns.Add("home_phone", GetType(String))
			.Columns.Add("home_phone_2", GetType(String))
			.Columns.Add("fax_home", GetType(String))
			.Columns.Add("fax_work", GetType(String))
			.Columns.Add("last", GetType(String))
			.Columns.Add("company_name", GetType(String))
			.Columns.Add("pager_phone", GetType(String))
			.Columns.Add("pager_pin", GetType(String))
			.Columns.Add("custom1", GetType(String))
			.Columns.Add("custom2", GetType(String))
			.Columns.Add("answer_rings", GetType(Boolean))
			.Columns.Add("answer_rings_count", GetType(String))
			.Columns.Add("cid_name", GetType(String))
			.Columns.Add("cid_group_category", GetType(String))
			.Columns.Add("profile", GetType(String))
			.Columns.Add("announce_local_wav", GetType(String))
			.Columns.Add("business_address_1", GetType(String))
			.Columns.Add("business_address_2", GetType(String))
			.Columns.Add("business_address_3", GetType(String))
			.Columns.Add("business_city", GetType(String))
			.Columns.Add("business_country", GetType(String))
			.Columns.Add("business_postal_code", GetType(String))
			.Columns.Add("business_state_province", GetType(String))
			.Columns.Add("home_address_1", GetType(String))
			.Columns.Add("home_address_2", GetType(String))
			.Columns.Add("home_address_3", GetType(String))
			.Columns.Add("home_city", GetType(String))
			.Columns.Add("home_country", GetType(String))
			.Columns.Add("home_postal_code", GetType(String))
			.Columns.Add("home_state_province", GetType(String))
			.Columns.Add("misc1", GetType(String))
			.Columns.Add("misc2", GetType(String))
			.Columns.Add("misc3", GetType(String))
			.Columns.Add("misc4", GetType(String))
			.Columns.Add("misc5", GetType(String))
			.Columns.Add("misc6", GetType(String))
			.Columns.Add("miscnum1", GetType(Long))
			.Columns.Add("miscnum2", GetType(Long))
			.Columns.Add("miscnum3", GetType(Long))
			.Columns.Add("miscnum4", GetType(Long))
			.Columns.Add("EnableRingPattern", GetType(Boolean))
			.Columns.Add("RingOn", GetType(String))
			.Columns.Add("RingOff", GetType(String))
			.Columns.Add("RingDelay", GetType(String))
			.Columns.Add("LastCalled", GetType(Date))
			' .CursorType = ADODB.CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
			' .LockType = ADODB.LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
			' .Open() ' ADO cursor/lock/open: no DataTable equivalent
		End With
		For Each B In PhoneApp.AddressBook
			With rs
				Row = .NewRow() : .Rows.Add(Row)
				Row("announce_wav") = DbValue(B.announce_wav)
				Row("announcement") = DbValue(B.announcement)
				Row("business_phone") = DbValue(B.business_phone)
				Row("cell_phone") = DbValue(B.cell_phone)
				Row("cidflags") = DbValue(B.cidflags)
				Row("email_address") = DbValue(B.email_address)
				Row("first") = DbValue(B.First)
				Row("flags") = DbValue(B.flags)
				Row("home_phone") = DbValue(B.home_phone)
				Row("last") = DbValue(B.Last)
				Row("pager_phone") = DbValue(B.pager_phone)
				Row("custom1") = DbValue(B.custom1)
				Row("custom2") = DbValue(B.custom2)
				Row("answer_rings") = DbValue(B.answer_rings)
				Row("answer_rings_count") = DbValue(B.answer_rings_count)
				Row("cid_name") = DbValue(B.cid_name)
				Row("profile") = DbValue(B.profile)
				Row("announce_local_wav") = DbValue(B.announce_local_wav)
				Row("EnableRingPattern") = DbValue(B.EnableRingPattern)
				Row("RingOn") = DbValue(B.RingOn)
				Row("RingOff") = DbValue(B.RingOff)
				Row("RingDelay") = DbValue(B.RingDelay)
				Row("business_phone_2") = DbValue(B.business_phone_2)
				Row("cell_phone_2") = DbValue(B.cell_phone_2)
				Row("email_address_2") = DbValue(B.email_address_2)
				Row("email_address_3") = DbValue(B.email_address_3)
				Row("home_phone_2") = DbValue(B.home_phone_2)
				Row("fax_home") = DbValue(B.fax_home)
				Row("fax_work") = DbValue(B.fax_work)
				Row("company_name") = DbValue(B.company_name)
				Row("pager_pin") = DbValue(B.pager_pin)
				Row("cid_group_category") = DbValue(B.cid_group_category)
				Row("business_address_1") = DbValue(B.business_address_1)
				Row("business_address_2") = DbValue(B.business_address_2)
				Row("business_address_3") = DbValue(B.business_address_3)
				Row("business_city") = DbValue(B.business_city)
				Row("business_country") = DbValue(B.business_country)
				Row("business_postal_code") = DbValue(B.business_postal_code)
				Row("business_state_province") = DbValue(B.business_state_province)
				Row("home_address_1") = DbValue(B.home_address_1)
				Row("home_address_2") = DbValue(B.home_address_2)
				Row("home_address_3") = DbValue(B.home_address_3)
				Row("home_city") = DbValue(B.home_city)
				Row("home_country") = DbValue(B.home_country)
				Row("home_postal_code") = DbValue(B.home_postal_code)
				Row("home_state_province") = DbValue(B.home_state_province)
				Row("misc1") = DbValue(B.Misc1)
				Row("misc2") = DbValue(B.Misc2)
				Row("misc3") = DbValue(B.Misc3)
				Row("misc4") = DbValue(B.Misc4)
				Row("misc5") = DbValue(B.Misc5)
				Row("misc6") = DbValue(B.Misc6)
				Row("miscnum1") = DbValue(B.MiscNum1)
				Row("miscnum2") = DbValue(B.MiscNum2)
				Row("miscnum3") = DbValue(B.MiscNum3)
				Row("miscnum4") = DbValue(B.MiscNum4)
				Row("LastCalled") = DbValue(B.LastCalled)
				Row.EndEdit()

			End With
		Next B
		' The current file is copied to .bak and deleted before writing. The Err check reports a
		' failed delete in the log.
		If System.IO.File.Exists(gExePath & "\config\addressbook.xml") Then
			FileCopy(gExePath & "\config\addressbook.xml", gExePath & "\config\addressbook.bak")
			Err.Clear()
			File.Delete(gExePath & "\config\addressbook.xml")
			If Err.Number <> 0 Then
				PhoneAppRef.log("Error", "Failed to delete \Config\AddressBook.xml in preparation for writing.  Error is: " & Err.Description)
			End If
		End If
		rs.WriteXml(gExePath & "\config\addressbook.xml", XmlWriteMode.WriteSchema)
		rs.Dispose()
	End Sub

	''' <summary>
	''' Rebuilds the address book, then makes sure at most one contact holds cidflags bit 64
	''' (out-of-area calls) and at most one holds bit 32 (private calls).
	''' </summary>
	Public Sub LoadAddressBook()
		Dim B As clsContact
		Dim ooa_exists, private_exists As Boolean
		Dim I As Integer
		Dim error_message As String = ""

		On Error Resume Next
		' If the addressbook file does not exist create a default one
		If System.IO.File.Exists(gExePath & "\config\addressbook.xml") = False Then
			PhoneAppRef.log("Warning", "No addressbook.xml file exists, creating default")

			' With no file, two placeholder contacts are created: "Private" with bit 32 and "Out
			' of Area" with bit 64. The save that follows means this happens only once.
			B = New clsContact
			B.First = "Private"
			B.cidflags = 32
			B.Ref = GenContactRef()
			' Contacts are keyed "K" plus Ref. GenContactRef checks against that key to avoid
			' collisions.
			PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)

			B = New clsContact
			B.First = "Out of Area"
			B.cidflags = 64
			B.Ref = GenContactRef()
			PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)

			SaveAddressBook()
			Exit Sub
		End If

		' Load XML file from subdir 'config'
		rs = New DataTable("row")
		' As in LoadMailboxes, Resume Next skips any column that fails to convert, and that
		' property keeps its default.
		rs.ReadXml(gExePath & "\config\addressbook.xml") : Pos = 0

		' Delete old copy of Addressbook
		While PhoneApp.AddressBook.Count > 0
			PhoneApp.AddressBook.Remove(1)
		End While

		' Load in this addressbook
		For I = 1 To rs.Rows.Count
			B = New clsContact
			B.announce_local_wav = rs.Rows(Pos)("announce_local_wav")
			B.announce_wav = rs.Rows(Pos)("announce_wav")
			B.announcement = rs.Rows(Pos)("announcement")
			B.business_phone = rs.Rows(Pos)("business_phone")
			B.cell_phone = rs.Rows(Pos)("cell_phone")
			B.cidflags = rs.Rows(Pos)("cidflags")
			B.email_address = rs.Rows(Pos)("email_address")
			B.First = rs.Rows(Pos)("first")
			B.flags = rs.Rows(Pos)("flags")
			B.home_phone = rs.Rows(Pos)("home_phone")
			B.Last = rs.Rows(Pos)("last")
			B.pager_phone = rs.Rows(Pos)("pager_phone")
			B.answer_rings = rs.Rows(Pos)("answer_rings")
			B.answer_rings_count = rs.Rows(Pos)("answer_rings_count")
			B.cid_name = rs.Rows(Pos)("cid_name")
			B.profile = rs.Rows(Pos)("profile")
			B.EnableRingPattern = rs.Rows(Pos)("EnableRingPattern")
			' The ring timings are stored as text columns and converted back to Integer here.
			B.RingOn = CInt(rs.Rows(Pos)("RingOn"))
			B.RingOff = CInt(rs.Rows(Pos)("RingOff"))
			B.RingDelay = CInt(rs.Rows(Pos)("RingDelay"))
			B.custom1 = rs.Rows(Pos)("custom1")
			B.custom2 = rs.Rows(Pos)("custom2")
			B.business_phone_2 = rs.Rows(Pos)("business_phone_2")
			B.cell_phone_2 = rs.Rows(Pos)("cell_phone_2")
			B.email_address_2 = rs.Rows(Pos)("email_address_2")
			B.email_address_3 = rs.Rows(Pos)("email_address_3")
			B.home_phone_2 = rs.Rows(Pos)("home_phone_2")
			B.fax_home = rs.Rows(Pos)("fax_home")
			B.fax_work = rs.Rows(Pos)("fax_work")
			B.company_name = rs.Rows(Pos)("company_name")
			B.pager_pin = rs.Rows(Pos)("pager_pin")
			B.cid_group_category = rs.Rows(Pos)("cid_group_category")
			B.business_address_1 = rs.Rows(Pos)("business_address_1")
			B.business_address_2 = rs.Rows(Pos)("business_address_2")
			B.business_address_3 = rs.Rows(Pos)("business_address_3")
			B.business_city = rs.Rows(Pos)("business_city")
			B.business_country = rs.Rows(Pos)("business_country")
			B.business_postal_code = rs.Rows(Pos)("business_postal_code")
			B.business_state_province = rs.Rows(Pos)("business_state_province")
			B.home_address_1 = rs.Rows(Pos)("home_address_1")
			B.home_address_2 = rs.Rows(Pos)("home_address_2")
			B.home_address_3 = rs.Rows(Pos)("home_address_3")
			B.home_city = rs.Rows(Pos)("home_city")
			B.home_country = rs.Rows(Pos)("home_country")
			B.home_postal_code = rs.Rows(Pos)("home_postal_code")
			B.home_state_province = rs.Rows(Pos)("home_state_province")
			B.Misc1 = rs.Rows(Pos)("misc1")
			B.Misc2 = rs.Rows(Pos)("misc2")
			B.Misc3 = rs.Rows(Pos)("misc3")
			B.Misc4 = rs.Rows(Pos)("misc4")
			B.Misc5 = rs.Rows(Pos)("misc5")
			B.Misc6 = rs.Rows(Pos)("misc6")
			B.MiscNum1 = rs.Rows(Pos)("miscnum1")
			B.MiscNum2 = rs.Rows(Pos)("miscnum2")
			B.MiscNum3 = rs.Rows(Pos)("miscnum3")
			B.MiscNum4 = rs.Rows(Pos)("miscnum4")
			B.LastCalled = rs.Rows(Pos)("LastCalled")
			' Set default ring pattern
			If B.RingDelay = 0 And B.RingOff = 0 And B.RingOn = 0 Then
				B.RingOn = 3
				B.RingOff = 2
				B.RingDelay = 10
			End If
			' Refs are generated fresh on every load, so a contact's Ref and collection key can
			' differ from one run to the next.
			B.Ref = GenContactRef()
			PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)
			Pos += 1
		Next I
		rs.Dispose()

		' Make sure we have  an outside address if we need one
		ooa_exists = False
		private_exists = False
		For Each B In PhoneApp.AddressBook
			If (B.cidflags And 64) <> 0 Then
				If ooa_exists Then
					error_message = "YES"
					Exit For
				Else
					ooa_exists = True
				End If
			End If
		Next B
		If error_message = "YES" Then
			PhoneAppRef.log("Warning", "More than one address book entry is marked to handle OOA calls, database is repaired")
			' Repair clears bit 64 on every contact. It then gives the bit back to the first
			' contact whose First is exactly "Out of Area", and creates that contact if none
			' exists.
			For Each B In PhoneApp.AddressBook
				B.cidflags = B.cidflags And Not (64)
			Next B

			' Append a name to this contact for this out of area caller
			ooa_exists = False
			For Each B In PhoneApp.AddressBook
				If B.First = "Out of Area" Then
					B.cidflags = B.cidflags Or 64
					ooa_exists = True
					Exit For
				End If
			Next B

			If ooa_exists = False Then
				B = New clsContact
				B.First = "Out of Area"
				B.cidflags = 64
				B.Ref = GenContactRef()
				PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)
			End If
		End If

		' End of OOA Test
		' Make sure we have  a private address if we need one
		error_message = ""
		private_exists = False
		For Each B In PhoneApp.AddressBook
			If (B.cidflags And 32) <> 0 Then
				If private_exists Then
					error_message = "YES"
					Exit For
				Else
					private_exists = True
				End If
			End If
		Next B
		If error_message = "YES" Then
			PhoneAppRef.log("Warning", "More than one address book entry is marked to handle PRIVATE calls, database is repaired")
			For Each B In PhoneApp.AddressBook
				B.cidflags = B.cidflags And Not (32)
			Next B
			' Append a name to this contact for this private caller
			private_exists = False
			For Each B In PhoneApp.AddressBook
				If B.First = "Private" Then
					B.cidflags = B.cidflags Or 32
					private_exists = True
					Exit For
				End If
			Next B
			If private_exists = False Then
				B = New clsContact
				B.First = "Private"
				B.cidflags = 32
				B.Ref = GenContactRef()
				PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)
			End If
		End If
	End Sub


	''' <summary>
	''' Returns the first free number, starting from the seconds since midnight and counting upward.
	''' With Timer at 3600.4, CInt gives 3600. If K3600 and K3601 are taken, the result is 3602.
	''' Callers add the contact straight away, so calls made within the same second give consecutive
	''' numbers.
	''' </summary>
	Function GenContactRef() As Integer
		On Error Resume Next

		Dim I As Integer
		Dim B As clsContact
		I = CInt(DateAndTime.Timer)
		Do
			Err.Clear()
			B = Nothing
			' Contains is checked before indexing so the lookup is not made for a missing key. B
			' is reset on each pass, so a key found on an earlier number does not carry over.
			If PhoneApp.AddressBook.Contains("K" & I.ToString) Then
				B = CType(PhoneApp.AddressBook("K" & I.ToString), clsContact)
			End If
			If (B Is Nothing) = True Then
				GenContactRef = I
				Exit Function
			End If
			I = I + 1
		Loop
	End Function
	''' <summary>A field value for a DataRow: Nothing is stored as DBNull.</summary>
	Private Shared Function DbValue(ByVal v As Object) As Object
		' DBNull is accepted by a column of any type. These fields read back as DBNull, and the
		' loaders then leave the property at its default.
		If v Is Nothing Then Return DBNull.Value
		Return v
	End Function
End Class
