' Saves and restores the phone program's mailboxes, voice messages and address book as XML files
' under gExePath. Each file is built from a DataTable that is written with its schema, so ReadXml
' gets the column types back. Each Save method copies an in-memory collection reached through the
' PhoneApp type into a fresh table, keeps the previous file as a .bak copy, and writes the new
' file. Each Load method clears the matching collection and rebuilds it row by row, and creates
' and saves default entries when the file is missing. Messages are read only after mailboxes,
' because each message is attached to the mailbox whose collection key equals its MailboxName. The
' working fields Rst, Row and Pos are shared by every method, so calls must not run at the same
' time.
Imports System.Data
Imports System.IO

Public Class ClsPhoneData

    ''' <summary>
    ''' Base folder for every data file. Each path is this value plus a backslash-separated relative
    ''' path, passed through PhoneUtil.OsPath.
    ''' </summary>
    Public gExePath As String
    ''' <summary>
    ''' Instance reference used here only for logging. The mailbox and address book collections are
    ''' reached through the PhoneApp type itself, not through this reference.
    ''' </summary>
    Public PhoneAppRef As PhoneApp = Nothing

    ''' <summary>
    ''' Working table, current row and 0-based row index, reused by every Save and Load method. Each
    ''' method replaces Rst with a new table and disposes it when done.
    ''' </summary>
    Dim Rst As DataTable, Row As DataRow, Pos As Integer
    ''' <summary>
    ''' Seeded with the seconds elapsed since midnight, converted from the Double TotalSeconds; at
    ''' 08:30:00 the seed is 30600. Used only by GenContactRef.
    ''' </summary>
    Private RandomGen As Random = New Random(DateTime.Now.Subtract(New DateTime(Now.Year, Now.Month, Now.Day)).TotalSeconds)

    ''' <summary>
    ''' Must run before any path that calls PhoneAppRef.log, such as a Load method finding no file.
    ''' </summary>
    Sub Init(ByVal phone_app As PhoneApp)
        PhoneAppRef = phone_app
    End Sub

    ''' <summary>
    ''' Writes every mailbox to Data\HSPhone\mailboxes.xml and every message of every mailbox to
    ''' Config\messages.xml. It makes two passes over PhoneApp.MailBoxes, with a new table for each
    ''' file. Unlike the Load methods it has no On Error Resume Next, so a file or conversion error
    ''' reaches the caller.
    ''' </summary>
    Sub SaveMailboxes()

        ' Column names must match the names LoadMailboxes reads. A missing column makes that read
        ' raise, LoadMailboxes skips it, and that property is left unset.
        Rst = New DataTable("row")
        With Rst
            .Columns.Add("attributes", GetType(Long))
            .Columns.Add("cellphone_number", GetType(String))
            .Columns.Add("email_forward", GetType(String))
            .Columns.Add("greeting", GetType(String))
            .Columns.Add("notify_hi_water", GetType(Long))
            .Columns.Add("number", GetType(Long))
            .Columns.Add("pager_number", GetType(String))
            .Columns.Add("passcode", GetType(String))
            .Columns.Add("username", GetType(String))

            ' .CursorType = CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
            ' .LockType = LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
            ' .Open() ' ADO cursor/lock/open: no DataTable equivalent
        End With

        Dim MB As clsMailbox
        Dim MF As clsMessageFile
        ' Int16 counter: more than 32767 mailboxes, or later messages, raises an overflow error at
        ' the increment.
        Dim MsgCount As Int16 = 0

        'Save the mailboxes and count them
        For Each MB In PhoneApp.MailBoxes
            MsgCount += 1

            With Rst
                ' The row is attached to the table first and filled afterwards. DbValue turns
                ' Nothing properties into DBNull so the typed columns take them.
                Row = .NewRow() : .Rows.Add(Row)
                Row("attributes") = DbValue(MB.attributes)
                Row("cellphone_number") = DbValue(MB.cellphone_number)
                Row("email_forward") = DbValue(MB.email_forward)
                Row("greeting") = DbValue(MB.greeting)
                Row("notify_hi_water") = DbValue(MB.notify_hi_water)
                Row("number") = DbValue(MB.Number)
                Row("pager_number") = DbValue(MB.pager_number)
                Row("passcode") = DbValue(MB.passcode)
                Row("username") = DbValue(MB.username)
                Row.EndEdit()
            End With

        Next

        ' With at least one mailbox, the old .bak is deleted first because IO.File.Copy does not
        ' overwrite an existing file. The current xml then becomes the new .bak and is removed
        ' before WriteXml creates it again.
        If MsgCount > 0 Then
            If My.Computer.FileSystem.FileExists(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml")) Then
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.bak"))
                IO.File.Copy(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml"), PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.bak"))
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml"))
            End If
            ' WriteSchema stores the column types with the data, so ReadXml in LoadMailboxes
            ' returns Long and String values rather than plain text.
            Rst.WriteXml(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml"), XmlWriteMode.WriteSchema)
        Else
            ' With no mailboxes the old file is still copied to .bak, but it is left in place and
            ' not rewritten. The last saved mailbox list therefore survives an empty collection.
            If My.Computer.FileSystem.FileExists(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml")) Then
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.bak"))
                IO.File.Copy(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml"), PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.bak"))
            End If
        End If

        Rst.Dispose()

        ' Second table, for the messages, built only after the mailbox table is disposed; the
        ' shared Rst field holds one table at a time.
        Rst = New DataTable("row")
        With Rst
            .Columns.Add("CIDNumber", GetType(String))
            .Columns.Add("CIDName", GetType(String))
            .Columns.Add("FileName", GetType(String))
            .Columns.Add("HasBeenRead", GetType(Boolean))
            .Columns.Add("length", GetType(Long))
            .Columns.Add("MailboxName", GetType(String))
            .Columns.Add("mdate", GetType(Date))
            .Columns.Add("tag", GetType(Integer))
            .Columns.Add("LineNum", GetType(Integer))

            ' .CursorType = CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
            ' .LockType = LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
            ' .Open() ' ADO cursor/lock/open: no DataTable equivalent
        End With

        ' Reset so the count below covers messages only. Three mailboxes holding 0, 2 and 1
        ' messages give 3.
        MsgCount = 0

        'Save the messages and count them while we're looping thru the mailboxes
        For Each MB In PhoneApp.MailBoxes
            For Each MF In MB.messages
                MsgCount += 1

                With Rst
                    Row = .NewRow() : .Rows.Add(Row)
                    Row("CIDNumber") = DbValue(MF.CIDNumber)
                    Row("CIDName") = DbValue(MF.CIDName)
                    Row("FileName") = DbValue(MF.FileName)
                    Row("HasBeenRead") = DbValue(MF.HasBeenRead)
                    Row("length") = DbValue(MF.length)
                    Row("MailboxName") = DbValue(MF.MailboxName)
                    Row("mdate") = DbValue(MF.mdate)
                    Row("tag") = DbValue(MF.tag)
                    Row("LineNum") = DbValue(MF.LineNum)
                    Row.EndEdit()
                End With
            Next
        Next

        If MsgCount > 0 Then
            If My.Computer.FileSystem.FileExists(PhoneUtil.OsPath(gExePath & "\Config\messages.xml")) Then
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Config\messages.bak"))
                IO.File.Copy(PhoneUtil.OsPath(gExePath & "\Config\messages.xml"), PhoneUtil.OsPath(gExePath & "\Config\messages.bak"))
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Config\messages.xml"))
            End If

            ' Same schema reason as the mailbox file. LoadMailboxes needs HasBeenRead back as
            ' Boolean and mdate as Date.
            Rst.WriteXml(PhoneUtil.OsPath(gExePath & "\Config\messages.xml"), XmlWriteMode.WriteSchema)
        Else
            ' With no messages, messages.xml is backed up and then deleted rather than rewritten,
            ' so the next LoadMailboxes finds no file and loads no messages. The mailbox file is
            ' handled differently and is kept.
            If My.Computer.FileSystem.FileExists(PhoneUtil.OsPath(gExePath & "\Config\messages.xml")) Then
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Config\messages.bak"))
                IO.File.Copy(PhoneUtil.OsPath(gExePath & "\Config\messages.xml"), PhoneUtil.OsPath(gExePath & "\Config\messages.bak"))
                IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Config\messages.xml"))
            End If
        End If

        Rst.Dispose()

    End Sub

    ''' <summary>
    ''' Rebuilds PhoneApp.MailBoxes from mailboxes.xml, then attaches each message from messages.xml
    ''' to its mailbox. On Error Resume Next turns every failing statement into a skip. A row value
    ''' the property cannot take, such as a DBNull left by a saved Nothing, leaves that property at
    ''' its default, and loading goes on with the next line.
    ''' </summary>
    Sub LoadMailboxes()

        On Error Resume Next

        Dim i As Integer

        ' Missing file: one mailbox keyed Default is created and saved, and the method returns
        ' before messages.xml is read. Any messages on disk are not loaded on this path.
        If IO.File.Exists(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml")) = False Then
            PhoneAppRef.log("Warning", "No mailboxes.xml file exists, creating default")

            Dim box As New clsMailbox

            box.attributes = 10
            box.Number = 1
            box.username = "Default"
            box.greeting = "Please leave your message at the beep"
            box.messages = New Collection
            PhoneApp.MailBoxes.Add(box, box.username)
            SaveMailboxes()
            Exit Sub
        End If

        Rst = New DataTable("row")
        ' Pos is the 0-based row index. It advances alongside the 1-based loop counter i.
        Rst.ReadXml(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\mailboxes.xml")) : Pos = 0

        ' VB Collection indexes start at 1, so removing item 1 until the count is zero empties it.
        ' If ReadXml above raised before loading any row, the loop below adds nothing and the
        ' collection stays empty.
        While PhoneApp.MailBoxes.Count > 0
            PhoneApp.MailBoxes.Remove(1)
        End While

        Dim RecCount As Integer = Rst.Rows.Count
        For i = 1 To RecCount
            Dim M As New clsMailbox
            M.attributes = Rst.Rows(Pos)("attributes")
            M.cellphone_number = Rst.Rows(Pos)("cellphone_number")
            M.email_forward = Rst.Rows(Pos)("email_forward")
            M.greeting = Rst.Rows(Pos)("greeting")
            M.notify_hi_water = Rst.Rows(Pos)("notify_hi_water")
            M.Number = Rst.Rows(Pos)("number")
            M.pager_number = Rst.Rows(Pos)("pager_number")
            M.passcode = Rst.Rows(Pos)("passcode")
            M.username = Rst.Rows(Pos)("username")
            M.messages = New Collection
            ' Keyed by username, which is how messages find their mailbox below. A second mailbox
            ' with the same username makes Add raise, and that mailbox is dropped.
            PhoneApp.MailBoxes.Add(M, M.username)
            Pos += 1
        Next

        Rst.Dispose()

        ' messages.xml is optional. Without it every mailbox keeps the empty collection set above.
        If IO.File.Exists(PhoneUtil.OsPath(gExePath & "\Config\messages.xml")) = False Then
            Exit Sub
        End If

        Rst = New DataTable("row")
        Rst.ReadXml(PhoneUtil.OsPath(gExePath & "\Config\messages.xml")) : Pos = 0

        RecCount = Rst.Rows.Count
        For i = 1 To RecCount
            Dim M As New clsMessageFile
            M.CIDNumber = Rst.Rows(Pos)("CIDNumber")
            M.CIDName = Rst.Rows(Pos)("CIDName")
            M.FileName = Rst.Rows(Pos)("FileName")
            M.HasBeenRead = Rst.Rows(Pos)("HasBeenRead")
            M.length = Rst.Rows(Pos)("length")
            M.MailboxName = Rst.Rows(Pos)("MailboxName")
            M.mdate = Rst.Rows(Pos)("mdate")
            M.tag = Rst.Rows(Pos)("tag")
            M.LineNum = Rst.Rows(Pos)("LineNum")

            ' Initialised on every pass, so a failed lookup cannot leave the previous message's
            ' mailbox in MB.
            Dim MB As clsMailbox = Nothing
            ' Err is cleared just before the keyed lookup so Err.Number reflects only that lookup.
            ' A MailboxName with no matching mailbox raises there, and the message is skipped.
            Err.Clear()
            MB = PhoneApp.MailBoxes.Item(M.MailboxName)

            If Err.Number = 0 And MB Is Nothing = False Then
                MB.messages.Add(M)
            End If

            Pos += 1
        Next

        Rst.Dispose()

        Dim MB1 As clsMailbox
        Dim FoundOne As Boolean

        For Each MB1 In PhoneApp.MailBoxes
            ' -1 has every bit set, so this test holds for any mailbox whose attributes value is
            ' nonzero. The created default box has attributes 10, giving 10 And -1 = 10, so it
            ' passes.
            If (MB1.attributes And -1) Then
                FoundOne = True
                Exit For
            End If
        Next

        If FoundOne = False Then
            ' Reported through WriteMon only; the mailboxes and messages are already loaded at
            ' this point.
            WriteMon("Error", "No default mailbox is set in your mailbox configuration. Edit your mailboxes and set one mailbox as your default", "", 0, "", 0, True)
        End If

    End Sub

    ''' <summary>
    ''' Writes PhoneApp.AddressBook to Data\HSPhone\addressbook.xml. There is no count check, so an
    ''' empty book is written as a file with no rows. Ref is not a column, so contact references are
    ''' not stored.
    ''' </summary>
    Sub SaveAddressBook()

        Rst = New DataTable("row")
        With Rst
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

            ' .CursorType = CursorTypeEnum.adOpenStatic ' ADO cursor/lock/open: no DataTable equivalent
            ' .LockType = LockTypeEnum.adLockOptimistic ' ADO cursor/lock/open: no DataTable equivalent
            ' .Open() ' ADO cursor/lock/open: no DataTable equivalent
        End With

        Dim CC As clsContact
        For Each CC In PhoneApp.AddressBook
            With Rst
                Row = .NewRow() : .Rows.Add(Row)
                Row("announce_wav") = DbValue(CC.announce_wav)
                Row("announcement") = DbValue(CC.announcement)
                Row("business_phone") = DbValue(CC.business_phone)
                Row("cell_phone") = DbValue(CC.cell_phone)
                Row("cidflags") = DbValue(CC.cidflags)
                Row("email_address") = DbValue(CC.email_address)
                Row("first") = DbValue(CC.First)
                Row("flags") = DbValue(CC.flags)
                Row("home_phone") = DbValue(CC.home_phone)
                Row("last") = DbValue(CC.Last)
                Row("pager_phone") = DbValue(CC.pager_phone)
                Row("custom1") = DbValue(CC.custom1)
                Row("custom2") = DbValue(CC.custom2)
                Row("answer_rings") = DbValue(CC.answer_rings)
                Row("answer_rings_count") = DbValue(CC.answer_rings_count)
                Row("cid_name") = DbValue(CC.cid_name)
                Row("profile") = DbValue(CC.profile)
                Row("announce_local_wav") = DbValue(CC.announce_local_wav)
                Row("EnableRingPattern") = DbValue(CC.EnableRingPattern)
                Row("RingOn") = DbValue(CC.RingOn)
                Row("RingOff") = DbValue(CC.RingOff)
                Row("RingDelay") = DbValue(CC.RingDelay)
                Row("business_phone_2") = DbValue(CC.business_phone_2)
                Row("cell_phone_2") = DbValue(CC.cell_phone_2)
                Row("email_address_2") = DbValue(CC.email_address_2)
                Row("email_address_3") = DbValue(CC.email_address_3)
                Row("home_phone_2") = DbValue(CC.home_phone_2)
                Row("fax_home") = DbValue(CC.fax_home)
                Row("fax_work") = DbValue(CC.fax_work)
                Row("company_name") = DbValue(CC.company_name)
                Row("pager_pin") = DbValue(CC.pager_pin)
                Row("cid_group_category") = DbValue(CC.cid_group_category)

                Row("business_address_1") = DbValue(CC.business_address_1)
                Row("business_address_2") = DbValue(CC.business_address_2)
                Row("business_address_3") = DbValue(CC.business_address_3)
                Row("business_city") = DbValue(CC.business_city)
                Row("business_country") = DbValue(CC.business_country)
                Row("business_postal_code") = DbValue(CC.business_postal_code)
                Row("business_state_province") = DbValue(CC.business_state_province)
                Row("home_address_1") = DbValue(CC.home_address_1)
                Row("home_address_2") = DbValue(CC.home_address_2)
                Row("home_address_3") = DbValue(CC.home_address_3)
                Row("home_city") = DbValue(CC.home_city)
                Row("home_country") = DbValue(CC.home_country)
                Row("home_postal_code") = DbValue(CC.home_postal_code)
                Row("home_state_province") = DbValue(CC.home_state_province)
                Row("misc1") = DbValue(CC.Misc1)
                Row("misc2") = DbValue(CC.Misc2)
                Row("misc3") = DbValue(CC.Misc3)
                Row("misc4") = DbValue(CC.Misc4)
                Row("misc5") = DbValue(CC.Misc5)
                Row("misc6") = DbValue(CC.Misc6)
                Row("miscnum1") = DbValue(CC.MiscNum1)
                Row("miscnum2") = DbValue(CC.MiscNum2)
                Row("miscnum3") = DbValue(CC.MiscNum3)
                Row("miscnum4") = DbValue(CC.MiscNum4)

                Row("LastCalled") = DbValue(CC.LastCalled)
                Row.EndEdit()
            End With
        Next

        ' The previous file is copied to addressbook.bak and then deleted, so WriteXml starts from
        ' a new file.
        If IO.File.Exists(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml")) Then
            FileCopy(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml"), PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.bak"))
            Err.Clear()
            IO.File.Delete(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml"))
            If Err.Number <> 0 Then
                PhoneAppRef.log("Error", "Failed to delete \Data\HSPhone\AddressBook.xml in preparation for writing.  Error is: " & Err.Description)
            End If
        End If

        Rst.WriteXml(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml"), XmlWriteMode.WriteSchema)
        Rst.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds PhoneApp.AddressBook from addressbook.xml, fills in ring timing defaults, and gives
    ''' each contact a fresh Ref. It then makes sure at most one contact carries the Out of Area bit
    ''' &amp;H40 and at most one the Private bit &amp;H20. As in LoadMailboxes, On Error Resume Next
    ''' skips any assignment that fails.
    ''' </summary>
    Sub LoadAddressBook()

        On Error Resume Next

        Dim i As Integer
        ' Missing file: two contacts are created, Private with cidflags 32 and Out of Area with
        ' cidflags 64. They are saved and the method returns without the duplicate checks below.
        If IO.File.Exists(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml")) = False Then
            PhoneAppRef.log("Warning", "No addressbook.xml file exists, creating default")

            'INCOMING CALLS
            Dim privateContact As New clsContact
            privateContact.First = "Private"
            privateContact.cidflags = 32
            privateContact.Ref = GenContactRef()
            PhoneApp.AddressBook.Add(privateContact, "K" & privateContact.Ref.ToString)

            Dim outOfAreaContact As New clsContact
            outOfAreaContact.First = "Out of Area"
            outOfAreaContact.cidflags = 64
            outOfAreaContact.Ref = GenContactRef()
            PhoneApp.AddressBook.Add(outOfAreaContact, "K" & outOfAreaContact.Ref.ToString)
            SaveAddressBook()
            Exit Sub
        End If

        Rst = New DataTable("row")
        Rst.ReadXml(PhoneUtil.OsPath(gExePath & "\Data\HSPhone\addressbook.xml")) : Pos = 0

        ' Same 1-based clearing as for mailboxes. If ReadXml above raised before loading any row,
        ' the book stays empty.
        While PhoneApp.AddressBook.Count > 0
            PhoneApp.AddressBook.Remove(1)
        End While

        Dim RecCount As Integer = Rst.Rows.Count
        For i = 1 To RecCount
            Dim contact As New clsContact
            contact.announce_local_wav = Rst.Rows(Pos)("announce_local_wav")
            contact.announce_wav = Rst.Rows(Pos)("announce_wav")
            contact.announcement = Rst.Rows(Pos)("announcement")
            contact.business_phone = Rst.Rows(Pos)("business_phone")
            contact.cell_phone = Rst.Rows(Pos)("cell_phone")
            contact.cidflags = Rst.Rows(Pos)("cidflags")
            contact.email_address = Rst.Rows(Pos)("email_address")
            contact.First = Rst.Rows(Pos)("first")
            contact.flags = Rst.Rows(Pos)("flags")
            contact.home_phone = Rst.Rows(Pos)("home_phone")
            contact.Last = Rst.Rows(Pos)("last")
            contact.pager_phone = Rst.Rows(Pos)("pager_phone")
            contact.answer_rings = Rst.Rows(Pos)("answer_rings")
            contact.answer_rings_count = Rst.Rows(Pos)("answer_rings_count")
            contact.cid_name = Rst.Rows(Pos)("cid_name")
            contact.profile = Rst.Rows(Pos)("profile")
            contact.EnableRingPattern = Rst.Rows(Pos)("EnableRingPattern")
            contact.RingOn = Rst.Rows(Pos)("RingOn")
            contact.RingOff = Rst.Rows(Pos)("RingOff")
            contact.RingDelay = Rst.Rows(Pos)("RingDelay")
            contact.custom1 = Rst.Rows(Pos)("custom1")
            contact.custom2 = Rst.Rows(Pos)("custom2")
            contact.business_phone_2 = Rst.Rows(Pos)("business_phone_2")
            contact.cell_phone_2 = Rst.Rows(Pos)("cell_phone_2")
            contact.email_address_2 = Rst.Rows(Pos)("email_address_2")
            contact.email_address_3 = Rst.Rows(Pos)("email_address_3")
            contact.home_phone_2 = Rst.Rows(Pos)("home_phone_2")
            contact.fax_home = Rst.Rows(Pos)("fax_home")
            contact.fax_work = Rst.Rows(Pos)("fax_work")
            contact.company_name = Rst.Rows(Pos)("company_name")
            contact.pager_pin = Rst.Rows(Pos)("pager_pin")
            contact.cid_group_category = Rst.Rows(Pos)("cid_group_category")
            contact.business_address_1 = Rst.Rows(Pos)("business_address_1")
            contact.business_address_2 = Rst.Rows(Pos)("business_address_2")
            contact.business_address_3 = Rst.Rows(Pos)("business_address_3")
            contact.business_city = Rst.Rows(Pos)("business_city")
            contact.business_country = Rst.Rows(Pos)("business_country")
            contact.business_postal_code = Rst.Rows(Pos)("business_postal_code")
            contact.business_state_province = Rst.Rows(Pos)("business_state_province")
            contact.home_address_1 = Rst.Rows(Pos)("home_address_1")
            contact.home_address_2 = Rst.Rows(Pos)("home_address_2")
            contact.home_address_3 = Rst.Rows(Pos)("home_address_3")
            contact.home_city = Rst.Rows(Pos)("home_city")
            contact.home_country = Rst.Rows(Pos)("home_country")
            contact.home_postal_code = Rst.Rows(Pos)("home_postal_code")
            contact.home_state_province = Rst.Rows(Pos)("home_state_province")
            contact.Misc1 = Rst.Rows(Pos)("misc1")
            contact.Misc2 = Rst.Rows(Pos)("misc2")
            contact.Misc3 = Rst.Rows(Pos)("misc3")
            contact.Misc4 = Rst.Rows(Pos)("misc4")
            contact.Misc5 = Rst.Rows(Pos)("misc5")
            contact.Misc6 = Rst.Rows(Pos)("misc6")
            contact.MiscNum1 = Rst.Rows(Pos)("miscnum1")
            contact.MiscNum2 = Rst.Rows(Pos)("miscnum2")
            contact.MiscNum3 = Rst.Rows(Pos)("miscnum3")
            contact.MiscNum4 = Rst.Rows(Pos)("miscnum4")

            contact.LastCalled = Rst.Rows(Pos)("LastCalled")

            ' A contact whose three ring values are all zero gets 3, 2 and 10, so a contact saved
            ' without ring settings still loads a ring pattern. Any nonzero value keeps all three
            ' as read.
            If contact.RingDelay = 0 And contact.RingOff = 0 And contact.RingOn = 0 Then
                contact.RingOn = 3
                contact.RingOff = 2
                contact.RingDelay = 10
            End If
            ' Ref is not stored in the file, so each load assigns new references and the keys ("K"
            ' plus Ref) can differ from the last run. GenContactRef checks the keys already added,
            ' so each new key is unique.
            contact.Ref = GenContactRef()
            PhoneApp.AddressBook.Add(contact, "K" & contact.Ref.ToString)
            Pos += 1
        Next

        Rst.Dispose()

        Dim OOASet As Boolean = False
        Dim BadConfiguration As Boolean = False
        'Make sure that no more than one entry in the address book has CID flag of 64 (OOA)
        For Each pi As clsContact In PhoneApp.AddressBook
            If (pi.cidflags And &H40) Then
                If OOASet = True Then
                    BadConfiguration = True
                    Exit For
                Else
                    OOASet = True
                End If
            End If
        Next

        If BadConfiguration = True Then
            PhoneAppRef.log("Warning", "More than one address book entry is marked to handle OOA calls, database is repaired")
            'Turn off all OOA flags
            For Each pi As clsContact In PhoneApp.AddressBook
                ' &HFFFFFFBF is the Integer -65, every bit except &H40. It is sign-extended if
                ' cidflags is wider, so higher bits are kept, and 96 (&H60) becomes 32.
                pi.cidflags = pi.cidflags And &HFFFFFFBF
            Next

            'Find the first one called Out of Area and mark that one with CID flag of 64
            OOASet = False
            ' The first contact whose First is exactly Out of Area gets the bit, whether or not it
            ' had it before. Every other contact stays cleared.
            For Each pi As clsContact In PhoneApp.AddressBook
                If pi.First = "Out of Area" Then
                    pi.cidflags = pi.cidflags Or &H40
                    OOASet = True
                    Exit For
                End If
            Next

            ' With no such name a new Out of Area contact is added. These repairs change only the
            ' in-memory book; this method never calls SaveAddressBook.
            If OOASet = False Then
                'If there is no entry named Out of Area, then make one and mark it with CID flag of 64
                Dim contact As New clsContact
                contact.First = "Out of Area"
                contact.cidflags = 64
                contact.Ref = GenContactRef()
                PhoneApp.AddressBook.Add(contact, "K" & contact.Ref.ToString)
            End If
        End If

        Dim PrivateSet As Boolean = False
        BadConfiguration = False
        'Make sure that no more than one entry in the address book has CID flag of 32 (PRIVATE)
        For Each pi As clsContact In PhoneApp.AddressBook
            If (pi.cidflags And &H20) Then
                If PrivateSet = True Then
                    BadConfiguration = True
                    Exit For
                Else
                    PrivateSet = True
                End If
            End If
        Next

        If BadConfiguration = True Then
            PhoneAppRef.log("Warning", "More than one address book entry is marked to handle PRIVATE calls, database is repaired")
            'Turn off all PRIVATE flags
            For Each pi As clsContact In PhoneApp.AddressBook
                ' &HFFFFFFDF is the Integer -33 and clears only &H20 in the same way; 96 becomes
                ' 64.
                pi.cidflags = pi.cidflags And &HFFFFFFDF
            Next

            'Find the first one called Private and mark that one with CID flag of 32
            OOASet = False
            For Each pi As clsContact In PhoneApp.AddressBook
                If pi.First = "Private" Then
                    pi.cidflags = pi.cidflags Or &H20
                    OOASet = True
                    Exit For
                End If
            Next

            If OOASet = False Then
                'If there is no entry named Private, then make one and mark it with CID flag of 32
                Dim contact As New clsContact
                contact.First = "Private"
                contact.cidflags = 32
                contact.Ref = GenContactRef()
                PhoneApp.AddressBook.Add(contact, "K" & contact.Ref.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a number whose key, "K" and the number, is not yet in PhoneApp.AddressBook. It draws
    ''' a start in 1 to 9998, since the upper bound of Next is exclusive, then counts upward past
    ''' taken keys, so the result can exceed 9998. Example: draw 42, K42 is taken, K43 is free, so
    ''' it returns 43.
    ''' </summary>
    Function GenContactRef() As Integer
        On Error Resume Next

        Dim RandomNumber As Integer
        RandomNumber = RandomGen.Next(1, 9999)

TryAgain:
        Dim C1 As clsContact = Nothing
        If PhoneApp.AddressBook.Contains("K" & RandomNumber.ToString) Then
            C1 = PhoneApp.AddressBook.Item("K" & RandomNumber.ToString)
        End If

        If C1 Is Nothing Then Return RandomNumber
        ' Stepping upward instead of drawing again gives a bounded search: it ends at the first
        ' free key after the draw.
        RandomNumber += 1
        GoTo TryAgain

    End Function

    ''' <summary>A field value for a DataRow: Nothing is stored as DBNull.</summary>
    Private Shared Function DbValue(ByVal v As Object) As Object
        ' WriteXml leaves DBNull columns out of a row's element, so the matching Load method gets
        ' DBNull back for that column.
        If v Is Nothing Then Return DBNull.Value
        Return v
    End Function
End Class
