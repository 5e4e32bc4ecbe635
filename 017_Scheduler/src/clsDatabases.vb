Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml

''' <summary>
''' Persists PhoneApp.MailBoxes, their messages and PhoneApp.AddressBook as ADO XML recordsets under
''' gExePath\config, keeping one .bak of each file.
''' </summary>
Public Class ClsDataBases
	''' <summary>
	''' Base folder for all files. The config subfolder under it is expected to exist before any
	''' save.
	''' </summary>
	Public gExePath As String
	Public PhoneAppRef As PhoneApp
	''' <summary>
	''' Shared by every method and replaced on each call, so these methods must not overlap.
	''' </summary>
	Dim rs As DataTable

	Public Sub Init(ByVal phone_app As PhoneApp)
		PhoneAppRef = phone_app
	End Sub

	Public Sub SaveMailboxes()
		' Save to XML file in subdir 'config'
		Dim mb As clsMailbox
		Dim msgs As clsMessageFile
		rs = New ADODB.Recordset
		With rs
			.Fields.Append("attributes", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("cellphone_number", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("email_forward", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("greeting", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("notify_hi_water", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("number", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("pager_number", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("passcode", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("username", ADODB.DataTypeEnum.adBSTR)
			.CursorType = ADODB.CursorTypeEnum.adOpenStatic
			.LockType = ADODB.LockTypeEnum.adLockOptimistic
			.Open()

		End With
		Dim I As Short
		I = 0
		For Each mb In PhoneApp.MailBoxes
			I = I + 1
			With rs
				.AddNew()
				.Fields("attributes").Value = mb.attributes
				.Fields("cellphone_number").Value = mb.cellphone_number
				.Fields("email_forward").Value = mb.email_forward
				.Fields("greeting").Value = mb.greeting
				.Fields("notify_hi_water").Value = mb.notify_hi_water
				.Fields("number").Value = mb.Number
				.Fields("pager_number").Value = mb.pager_number
				.Fields("passcode").Value = mb.passcode
				.Fields("username").Value = mb.username
				.Update()

			End With
		Next mb
		' With no mailboxes the old file is only moved to mailboxes.bak and no new mailboxes.xml
		' is written, so the next LoadMailboxes finds no file and recreates the Default box.
		If I > 0 Then
			If My.Computer.FileSystem.FileExists(gExePath & "\config\mailboxes.xml") = True Then
				' The .bak is deleted first because File.Copy without overwrite fails if the
				' target exists. The .xml is deleted next because Recordset.Save raises an error
				' when the target file already exists.
				File.Delete(gExePath & "\config\mailboxes.bak")
				File.Copy(gExePath & "\config\mailboxes.xml", gExePath & "\config\mailboxes.bak")
				File.Delete(gExePath & "\config\mailboxes.xml")
			End If
			rs.Save(gExePath & "\config\mailboxes.xml", ADODB.PersistFormatEnum.adPersistXML)
		Else
			If My.Computer.FileSystem.FileExists(gExePath & "\config\mailboxes.xml") = True Then
				File.Delete(gExePath & "\config\mailboxes.bak")
				File.Copy(gExePath & "\config\mailboxes.xml", gExePath & "\config\mailboxes.bak")
				File.Delete(gExePath & "\config\mailboxes.xml")
			End If

		End If
		rs.Close()

		rs = New ADODB.Recordset
		With rs
			' Field names here must match those read back in LoadMailboxes, which looks each one
			' up by name.
			.Fields.Append("CIDNumber", ADODB.DataTypeEnum.adBSTR) 'clsMessageFile
			.Fields.Append("CIDName", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("FileName", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("HasBeenRead", ADODB.DataTypeEnum.adBoolean)
			.Fields.Append("length", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("MailboxName", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("mdate", ADODB.DataTypeEnum.adDate)
			.Fields.Append("tag", ADODB.DataTypeEnum.adInteger)
			.Fields.Append("LineNum", ADODB.DataTypeEnum.adInteger)
			.CursorType = ADODB.CursorTypeEnum.adOpenStatic
			.LockType = ADODB.LockTypeEnum.adLockOptimistic
			.Open()
		End With
		I = 0
		For Each mb In PhoneApp.MailBoxes
			For Each msgs In mb.messages
				I = I + 1
				With rs
					.AddNew()
					.Fields("CIDNumber").Value = msgs.CIDNumber
					.Fields("CIDName").Value = msgs.CIDName
					.Fields("FileName").Value = msgs.FileName
					.Fields("HasBeenRead").Value = msgs.HasBeenRead
					.Fields("length").Value = msgs.length
					.Fields("MailboxName").Value = msgs.MailboxName
					.Fields("mdate").Value = msgs.mdate
					.Fields("tag").Value = msgs.tag
					.Fields("LineNum").Value = msgs.LineNum
					.Update()

				End With
			Next msgs
		Next mb
		' With no messages in any mailbox, messages.xml is moved to messages.bak and not
		' rewritten, so LoadMailboxes later attaches no messages.
		If I > 0 Then
			If My.Computer.FileSystem.FileExists(gExePath & "\config\messages.xml") = True Then
				File.Delete(gExePath & "\config\messages.bak")
				File.Copy(gExePath & "\config\messages.xml", gExePath & "\config\messages.bak")
				File.Delete(gExePath & "\config\messages.xml")
			End If
			rs.Save(gExePath & "\config\messages.xml", ADODB.PersistFormatEnum.adPersistXML)
		Else
			If My.Computer.FileSystem.FileExists(gExePath & "\config\messages.xml") = True Then
				File.Delete(gExePath & "\config\messages.bak")
				File.Copy(gExePath & "\config\messages.xml", gExePath & "\config\messages.bak")
				File.Delete(gExePath & "\config\messages.xml")
			End If
		End If
		rs.Close()
	End Sub

	Public Sub LoadMailboxes()
		' Any failing step is skipped, so an unreadable field leaves that property unset and
		' loading carries on.
		On Error Resume Next
		Dim mb As clsMailbox

		' If the mailboxes file does not exist create a default one
		If System.IO.File.Exists(gExePath & "\config\mailboxes.xml") = False Then
			PhoneAppRef.log("Warning", "No mailboxes.xml file exists, creating default")
			mb = New clsMailbox
			' 10 = 8 + 2, so bit 1, tested at the end as the default-box mark, is clear. The Exit
			' Sub below means that check is not reached on this path.
			mb.attributes = 10
			mb.Number = 1
			mb.username = "Default"
			mb.greeting = "Please leave your message at the beep"
			mb.messages = New Collection
			PhoneApp.MailBoxes.Add(mb, mb.username)
			' Saving here also moves any existing messages.xml to messages.bak, since the new box
			' has no messages.
			Call SaveMailboxes()
			Exit Sub
		End If

		rs = New ADODB.Recordset
		rs.Open(gExePath & "\config\mailboxes.xml")

		' Delete old copy of mailboxes
		While PhoneApp.MailBoxes.Count > 0
			' Collection indexes start at 1, so removing item 1 repeatedly empties it.
			PhoneApp.MailBoxes.Remove(1)
		End While
		Dim mailboxes_have_default_box As Boolean
		Dim I As Integer
		For I = 1 To rs.RecordCount
			mb = New clsMailbox
			mb.attributes = rs.Fields("attributes").Value
			mb.cellphone_number = rs.Fields("cellphone_number").Value
			mb.email_forward = rs.Fields("email_forward").Value
			mb.greeting = rs.Fields("greeting").Value
			mb.notify_hi_water = rs.Fields("notify_hi_water").Value
			' MakeMail Mailbox sets this negative
			mb.Number = Math.Abs(rs.Fields("number").Value)
			mb.pager_number = rs.Fields("pager_number").Value
			mb.passcode = rs.Fields("passcode").Value
			mb.username = rs.Fields("username").Value
			mb.messages = New Collection
			' Keyed by username. A second record with the same username fails to add and is
			' silently skipped under Resume Next.
			PhoneApp.MailBoxes.Add(mb, mb.username)
			rs.MoveNext()
		Next I
		rs.Close()

		If System.IO.File.Exists(gExePath & "\config\messages.xml") = False Then
			' Without a messages file the sub returns here, and the default-mailbox check below is
			' skipped.
			Exit Sub
		End If
		rs = New ADODB.Recordset
		rs.Open(gExePath & "\config\messages.xml")
		Dim msg As clsMessageFile
		For I = 1 To rs.RecordCount
			msg = New clsMessageFile
			msg.CIDNumber = rs.Fields("CIDNumber").Value
			msg.CIDName = rs.Fields("CIDName").Value
			msg.FileName = rs.Fields("FileName").Value
			msg.HasBeenRead = rs.Fields("HasBeenRead").Value
			msg.length = rs.Fields("length").Value
			msg.MailboxName = rs.Fields("MailboxName").Value
			msg.mdate = rs.Fields("mdate").Value
			' tag is saved as a 32-bit integer, so a value outside Short range fails CShort and
			' tag stays unset.
			msg.tag = CShort(rs.Fields("tag").Value)
			msg.LineNum = CInt(rs.Fields("LineNum").Value)
			' mb and Err are reset on every record. A MailboxName with no matching key then leaves
			' mb Nothing, and the message is dropped instead of being added to the previous
			' record's mailbox.
			mb = Nothing
			Err.Clear()
			mb = CType(PhoneApp.MailBoxes(msg.MailboxName), clsMailbox)
			If Err.Number = 0 And (mb Is Nothing) = False Then
				mb.messages.Add(msg)
			End If
			rs.MoveNext()
		Next I
		rs.Close()
		For Each mb In PhoneApp.MailBoxes
			' Bit 1 of attributes marks the default mailbox. If none has it, only a warning is
			' shown and loading still completes.
			If (mb.attributes And 1) <> 0 Then
				mailboxes_have_default_box = True
				Exit For
			End If
		Next mb
		If mailboxes_have_default_box = False Then
			WriteMon("Error", "No default mailbox is set in your mailbox configuration. Edit your mailboxes and set one mailbox as your default", "")
		End If
	End Sub

	Public Sub SaveAddressBook()
		Dim B As clsContact
		rs = New ADODB.Recordset
		With rs
			.Fields.Append("announce_wav", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("announcement", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_phone", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_phone_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("cell_phone", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("cell_phone_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("cidflags", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("email_address", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("email_address_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("email_address_3", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("first", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("flags", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("home_phone", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_phone_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("fax_home", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("fax_work", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("last", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("company_name", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("pager_phone", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("pager_pin", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("custom1", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("custom2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("answer_rings", ADODB.DataTypeEnum.adBoolean)
			.Fields.Append("answer_rings_count", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("cid_name", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("cid_group_category", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("profile", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("announce_local_wav", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_address_1", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_address_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_address_3", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_city", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_country", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_postal_code", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("business_state_province", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_address_1", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_address_2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_address_3", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_city", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_country", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_postal_code", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("home_state_province", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc1", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc2", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc3", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc4", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc5", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("misc6", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("miscnum1", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("miscnum2", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("miscnum3", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("miscnum4", ADODB.DataTypeEnum.adBigInt)
			.Fields.Append("EnableRingPattern", ADODB.DataTypeEnum.adBoolean)
			.Fields.Append("RingOn", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("RingOff", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("RingDelay", ADODB.DataTypeEnum.adBSTR)
			.Fields.Append("LastCalled", ADODB.DataTypeEnum.adDate)
			.CursorType = ADODB.CursorTypeEnum.adOpenStatic
			.LockType = ADODB.LockTypeEnum.adLockOptimistic
			.Open()
		End With
		For Each B In PhoneApp.AddressBook
			With rs
				.AddNew()
				.Fields("announce_wav").Value = B.announce_wav
				.Fields("announcement").Value = B.announcement
				.Fields("business_phone").Value = B.business_phone
				.Fields("cell_phone").Value = B.cell_phone
				.Fields("cidflags").Value = B.cidflags
				.Fields("email_address").Value = B.email_address
				.Fields("first").Value = B.First
				.Fields("flags").Value = B.flags
				.Fields("home_phone").Value = B.home_phone
				.Fields("last").Value = B.Last
				.Fields("pager_phone").Value = B.pager_phone
				.Fields("custom1").Value = B.custom1
				.Fields("custom2").Value = B.custom2
				.Fields("answer_rings").Value = B.answer_rings
				.Fields("answer_rings_count").Value = B.answer_rings_count
				.Fields("cid_name").Value = B.cid_name
				.Fields("profile").Value = B.profile
				.Fields("announce_local_wav").Value = B.announce_local_wav
				.Fields("EnableRingPattern").Value = B.EnableRingPattern
				.Fields("RingOn").Value = B.RingOn
				.Fields("RingOff").Value = B.RingOff
				.Fields("RingDelay").Value = B.RingDelay
				.Fields("business_phone_2").Value = B.business_phone_2
				.Fields("cell_phone_2").Value = B.cell_phone_2
				.Fields("email_address_2").Value = B.email_address_2
				.Fields("email_address_3").Value = B.email_address_3
				.Fields("home_phone_2").Value = B.home_phone_2
				.Fields("fax_home").Value = B.fax_home
				.Fields("fax_work").Value = B.fax_work
				.Fields("company_name").Value = B.company_name
				.Fields("pager_pin").Value = B.pager_pin
				.Fields("cid_group_category").Value = B.cid_group_category
				.Fields("business_address_1").Value = B.business_address_1
				.Fields("business_address_2").Value = B.business_address_2
				.Fields("business_address_3").Value = B.business_address_3
				.Fields("business_city").Value = B.business_city
				.Fields("business_country").Value = B.business_country
				.Fields("business_postal_code").Value = B.business_postal_code
				.Fields("business_state_province").Value = B.business_state_province
				.Fields("home_address_1").Value = B.home_address_1
				.Fields("home_address_2").Value = B.home_address_2
				.Fields("home_address_3").Value = B.home_address_3
				.Fields("home_city").Value = B.home_city
				.Fields("home_country").Value = B.home_country
				.Fields("home_postal_code").Value = B.home_postal_code
				.Fields("home_state_province").Value = B.home_state_province
				.Fields("misc1").Value = B.Misc1
				.Fields("misc2").Value = B.Misc2
				.Fields("misc3").Value = B.Misc3
				.Fields("misc4").Value = B.Misc4
				.Fields("misc5").Value = B.Misc5
				.Fields("misc6").Value = B.Misc6
				.Fields("miscnum1").Value = B.MiscNum1
				.Fields("miscnum2").Value = B.MiscNum2
				.Fields("miscnum3").Value = B.MiscNum3
				.Fields("miscnum4").Value = B.MiscNum4
				.Fields("LastCalled").Value = B.LastCalled
				.Update()

			End With
		Next B
		If System.IO.File.Exists(gExePath & "\config\addressbook.xml") Then
			' FileCopy overwrites an existing addressbook.bak. Unlike the mailbox save, this file
			' is rewritten even when the book is empty.
			FileCopy(gExePath & "\config\addressbook.xml", gExePath & "\config\addressbook.bak")
			Err.Clear()
			File.Delete(gExePath & "\config\addressbook.xml")
			If Err.Number <> 0 Then
				PhoneAppRef.log("Error", "Failed to delete \Config\AddressBook.xml in preparation for writing.  Error is: " & Err.Description)
			End If
		End If
		rs.Save(gExePath & "\config\addressbook.xml", ADODB.PersistFormatEnum.adPersistXML)
		rs.Close()
	End Sub

	Public Sub LoadAddressBook()
		Dim B As clsContact
		Dim ooa_exists, private_exists As Boolean
		Dim I As Integer
		Dim error_message As String = ""

		On Error Resume Next
		' If the addressbook file does not exist create a default one
		If System.IO.File.Exists(gExePath & "\config\addressbook.xml") = False Then
			PhoneAppRef.log("Warning", "No addressbook.xml file exists, creating default")

			B = New clsContact
			B.First = "Private"
			' 32 and 64 are the private and out-of-area cidflags bits that the duplicate repair
			' below checks.
			B.cidflags = 32
			B.Ref = GenContactRef()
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
		rs = New ADODB.Recordset
		rs.Open(gExePath & "\config\addressbook.xml")

		' Delete old copy of Addressbook
		While PhoneApp.AddressBook.Count > 0
			PhoneApp.AddressBook.Remove(1)
		End While

		' Load in this addressbook
		For I = 1 To rs.RecordCount
			B = New clsContact
			B.announce_local_wav = rs.Fields("announce_local_wav").Value
			B.announce_wav = rs.Fields("announce_wav").Value
			B.announcement = rs.Fields("announcement").Value
			B.business_phone = rs.Fields("business_phone").Value
			B.cell_phone = rs.Fields("cell_phone").Value
			B.cidflags = rs.Fields("cidflags").Value
			B.email_address = rs.Fields("email_address").Value
			B.First = rs.Fields("first").Value
			B.flags = rs.Fields("flags").Value
			B.home_phone = rs.Fields("home_phone").Value
			B.Last = rs.Fields("last").Value
			B.pager_phone = rs.Fields("pager_phone").Value
			B.answer_rings = rs.Fields("answer_rings").Value
			B.answer_rings_count = rs.Fields("answer_rings_count").Value
			B.cid_name = rs.Fields("cid_name").Value
			B.profile = rs.Fields("profile").Value
			B.EnableRingPattern = rs.Fields("EnableRingPattern").Value
			' The ring values are stored as strings and converted back with CInt.
			B.RingOn = CInt(rs.Fields("RingOn").Value)
			B.RingOff = CInt(rs.Fields("RingOff").Value)
			B.RingDelay = CInt(rs.Fields("RingDelay").Value)
			B.custom1 = rs.Fields("custom1").Value
			B.custom2 = rs.Fields("custom2").Value
			B.business_phone_2 = rs.Fields("business_phone_2").Value
			B.cell_phone_2 = rs.Fields("cell_phone_2").Value
			B.email_address_2 = rs.Fields("email_address_2").Value
			B.email_address_3 = rs.Fields("email_address_3").Value
			B.home_phone_2 = rs.Fields("home_phone_2").Value
			B.fax_home = rs.Fields("fax_home").Value
			B.fax_work = rs.Fields("fax_work").Value
			B.company_name = rs.Fields("company_name").Value
			B.pager_pin = rs.Fields("pager_pin").Value
			B.cid_group_category = rs.Fields("cid_group_category").Value
			B.business_address_1 = rs.Fields("business_address_1").Value
			B.business_address_2 = rs.Fields("business_address_2").Value
			B.business_address_3 = rs.Fields("business_address_3").Value
			B.business_city = rs.Fields("business_city").Value
			B.business_country = rs.Fields("business_country").Value
			B.business_postal_code = rs.Fields("business_postal_code").Value
			B.business_state_province = rs.Fields("business_state_province").Value
			B.home_address_1 = rs.Fields("home_address_1").Value
			B.home_address_2 = rs.Fields("home_address_2").Value
			B.home_address_3 = rs.Fields("home_address_3").Value
			B.home_city = rs.Fields("home_city").Value
			B.home_country = rs.Fields("home_country").Value
			B.home_postal_code = rs.Fields("home_postal_code").Value
			B.home_state_province = rs.Fields("home_state_province").Value
			B.Misc1 = rs.Fields("misc1").Value
			B.Misc2 = rs.Fields("misc2").Value
			B.Misc3 = rs.Fields("misc3").Value
			B.Misc4 = rs.Fields("misc4").Value
			B.Misc5 = rs.Fields("misc5").Value
			B.Misc6 = rs.Fields("misc6").Value
			B.MiscNum1 = rs.Fields("miscnum1").Value
			B.MiscNum2 = rs.Fields("miscnum2").Value
			B.MiscNum3 = rs.Fields("miscnum3").Value
			B.MiscNum4 = rs.Fields("miscnum4").Value
			B.LastCalled = rs.Fields("LastCalled").Value
			' Set default ring pattern
			If B.RingDelay = 0 And B.RingOff = 0 And B.RingOn = 0 Then
				B.RingOn = 3
				B.RingOff = 2
				B.RingDelay = 10
			End If
			' Ref is not stored in addressbook.xml, so every load issues new Refs. The "K" & Ref
			' keys are therefore not stable from one run to the next.
			B.Ref = GenContactRef()
			PhoneApp.AddressBook.Add(B, "K" & B.Ref.ToString)
			rs.MoveNext()
		Next I
		rs.Close()

		' Make sure we have  an outside address if we need one
		ooa_exists = False
		private_exists = False
		For Each B In PhoneApp.AddressBook
			' Bit 64 of cidflags marks the out-of-area contact. Only a duplicate triggers repair;
			' when no contact carries the bit, nothing is added here.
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
			For Each B In PhoneApp.AddressBook
				' This clears only bit 64 on every contact, e.g. cidflags 96 becomes 32, before
				' one contact is chosen to carry it again.
				B.cidflags = B.cidflags And Not (64)
			Next B

			' Append a name to this contact for this out of area caller
			ooa_exists = False
			For Each B In PhoneApp.AddressBook
				' The match is on First equal to exactly "Out of Area", and the first such contact
				' in collection order gets the flag.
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
			' Bit 32 of cidflags marks the private contact, and the same rule applies: a duplicate
			' is repaired, a missing one is not created. These repairs change only the in-memory
			' book until SaveAddressBook runs.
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


	Function GenContactRef() As Integer
		On Error Resume Next

		Dim I As Integer
		Dim B As clsContact
		I = CInt(DateAndTime.Timer)
		Do
			Err.Clear()
			B = Nothing
			' Contains is checked before indexing because looking up a missing key raises an
			' error.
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
End Class
