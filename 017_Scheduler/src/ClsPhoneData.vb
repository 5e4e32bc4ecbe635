Imports ADODB
Imports System.IO

''' <summary>
''' Loads and saves mailboxes, their messages and the address book as ADO recordsets persisted to
''' XML under gExePath. gExePath must be set before any Save or Load call, since every path is built
''' from it.
''' </summary>
Public Class ClsPhoneData

    Public gExePath As String
    Public PhoneAppRef As PhoneApp = Nothing

    Dim Rst As DataTable
    ''' <summary>
    ''' The seed is the seconds elapsed since midnight, rounded to an Integer, so it falls in 0 to
    ''' 86400. For example, 01:00:30 gives 3630. Two instances created within the same second get
    ''' the same sequence.
    ''' </summary>
    Private RandomGen As Random = New Random(DateTime.Now.Subtract(New DateTime(Now.Year, Now.Month, Now.Day)).TotalSeconds)

    ''' <summary>
    ''' Call this before LoadMailboxes or LoadAddressBook, because both log through PhoneAppRef.
    ''' </summary>
    Sub Init(ByVal phone_app As PhoneApp)
        PhoneAppRef = phone_app
    End Sub

    ''' <summary>
    ''' Writes mailboxes to Data\HSPhone\mailboxes.xml and all their messages to
    ''' Config\messages.xml. Each existing file is copied to a .bak first.
    ''' </summary>
    Sub SaveMailboxes()

        Rst = New ADODB.Recordset
        With Rst
            .Fields.Append("attributes", DataTypeEnum.adBigInt)
            .Fields.Append("cellphone_number", DataTypeEnum.adBSTR)
            .Fields.Append("email_forward", DataTypeEnum.adBSTR)
            .Fields.Append("greeting", DataTypeEnum.adBSTR)
            .Fields.Append("notify_hi_water", DataTypeEnum.adBigInt)
            .Fields.Append("number", DataTypeEnum.adBigInt)
            .Fields.Append("pager_number", DataTypeEnum.adBSTR)
            .Fields.Append("passcode", DataTypeEnum.adBSTR)
            .Fields.Append("username", DataTypeEnum.adBSTR)

            .CursorType = CursorTypeEnum.adOpenStatic
            .LockType = LockTypeEnum.adLockOptimistic
            .Open()
        End With

        Dim MB As clsMailbox
        Dim MF As clsMessageFile
        ' Int16 caps the count at 32767, and one more raises an overflow. In the second pass this
        ' counts messages across all mailboxes.
        Dim MsgCount As Int16 = 0

        'Save the mailboxes and count them
        For Each MB In PhoneApp.MailBoxes
            MsgCount += 1

            With Rst
                .AddNew()
                .Fields("attributes").Value = MB.attributes
                .Fields("cellphone_number").Value = MB.cellphone_number
                .Fields("email_forward").Value = MB.email_forward
                .Fields("greeting").Value = MB.greeting
                .Fields("notify_hi_water").Value = MB.notify_hi_water
                .Fields("number").Value = MB.Number
                .Fields("pager_number").Value = MB.pager_number
                .Fields("passcode").Value = MB.passcode
                .Fields("username").Value = MB.username
                .update()
            End With

        Next

        If MsgCount > 0 Then
            If My.Computer.FileSystem.FileExists(gExePath & "\Data\HSPhone\mailboxes.xml") Then
                ' The old backup is deleted first because File.Copy will not overwrite an existing
                ' file. File.Delete does nothing when the .bak is absent.
                IO.File.Delete(gExePath & "\Data\HSPhone\mailboxes.bak")
                IO.File.Copy(gExePath & "\Data\HSPhone\mailboxes.xml", gExePath & "\Data\HSPhone\mailboxes.bak")
                ' Recordset.Save raises an error if the target file already exists, so the XML has
                ' to be removed before saving.
                IO.File.Delete(gExePath & "\Data\HSPhone\mailboxes.xml")
            End If
            Rst.Save(gExePath & "\Data\HSPhone\mailboxes.xml", PersistFormatEnum.adPersistXML)
        Else
            ' With zero mailboxes, the existing mailboxes.xml is backed up but left in place. The
            ' next load therefore reads the previous mailboxes back instead of an empty list.
            If My.Computer.FileSystem.FileExists(gExePath & "\Data\HSPhone\mailboxes.xml") Then
                IO.File.Delete(gExePath & "\Data\HSPhone\mailboxes.bak")
                IO.File.Copy(gExePath & "\Data\HSPhone\mailboxes.xml", gExePath & "\Data\HSPhone\mailboxes.bak")
            End If
        End If

        Rst.Close()

        Rst = New ADODB.Recordset
        With Rst
            .Fields.Append("CIDNumber", DataTypeEnum.adBSTR)
            .Fields.Append("CIDName", DataTypeEnum.adBSTR)
            .Fields.Append("FileName", DataTypeEnum.adBSTR)
            .Fields.Append("HasBeenRead", DataTypeEnum.adBoolean)
            .Fields.Append("length", DataTypeEnum.adBigInt)
            .Fields.Append("MailboxName", DataTypeEnum.adBSTR)
            .Fields.Append("mdate", DataTypeEnum.adDate)
            .Fields.Append("tag", DataTypeEnum.adInteger)
            .Fields.Append("LineNum", DataTypeEnum.adInteger)

            .CursorType = CursorTypeEnum.adOpenStatic
            .LockType = LockTypeEnum.adLockOptimistic
            .Open()
        End With

        ' The counter is reset so the zero test below reflects messages only, not mailboxes.
        MsgCount = 0

        'Save the messages and count them while we're looping thru the mailboxes
        For Each MB In PhoneApp.MailBoxes
            For Each MF In MB.messages
                MsgCount += 1

                With Rst
                    .AddNew()
                    .Fields("CIDNumber").Value = MF.CIDNumber
                    .Fields("CIDName").Value = MF.CIDName
                    .Fields("FileName").Value = MF.FileName
                    .Fields("HasBeenRead").Value = MF.HasBeenRead
                    .Fields("length").Value = MF.length
                    .Fields("MailboxName").Value = MF.MailboxName
                    .Fields("mdate").Value = MF.mdate
                    .Fields("tag").Value = MF.tag
                    .Fields("LineNum").Value = MF.LineNum
                    .update()
                End With
            Next
        Next

        If MsgCount > 0 Then
            If My.Computer.FileSystem.FileExists(gExePath & "\Config\messages.xml") Then
                IO.File.Delete(gExePath & "\Config\messages.bak")
                IO.File.Copy(gExePath & "\Config\messages.xml", gExePath & "\Config\messages.bak")
                IO.File.Delete(gExePath & "\Config\messages.xml")
            End If

            Rst.Save(gExePath & "\Config\messages.xml", PersistFormatEnum.adPersistXML)
        Else
            ' With zero messages, unlike mailboxes, messages.xml is backed up and then deleted.
            ' The next load sees no messages file.
            If My.Computer.FileSystem.FileExists(gExePath & "\Config\messages.xml") Then
                IO.File.Delete(gExePath & "\Config\messages.bak")
                IO.File.Copy(gExePath & "\Config\messages.xml", gExePath & "\Config\messages.bak")
                IO.File.Delete(gExePath & "\Config\messages.xml")
            End If
        End If

        Rst.Close()

    End Sub

    ''' <summary>
    ''' Replaces the in-memory mailboxes with those in mailboxes.xml, then attaches each message
    ''' from messages.xml to the mailbox named by its MailboxName. If mailboxes.xml is missing, a
    ''' single "Default" mailbox is created and saved instead.
    ''' </summary>
    Sub LoadMailboxes()

        ' Any failing line is skipped. A field missing from an older XML file leaves that property
        ' at its default, and the load carries on.
        On Error Resume Next

        Dim i As Integer

        If IO.File.Exists(gExePath & "\Data\HSPhone\mailboxes.xml") = False Then
            PhoneAppRef.log("Warning", "No mailboxes.xml file exists, creating default")

            Dim fmy As New clsMailbox

            fmy.attributes = 10
            fmy.Number = 1
            fmy.username = "Default"
            fmy.greeting = "Please leave your message at the beep"
            fmy.messages = New Collection
            ' The default mailbox is keyed by its username, "Default". Message lookups by
            ' MailboxName use this key.
            PhoneApp.MailBoxes.Add(fmy, fmy.username)
            ' Saving right away writes mailboxes.xml, so the next start takes the normal load
            ' path.
            SaveMailboxes()
            Exit Sub
        End If

        Rst = New ADODB.Recordset
        Rst.Open(gExePath & "\Data\HSPhone\mailboxes.xml")

        ' A Collection is 1-based, so removing index 1 until Count is 0 empties it.
        While PhoneApp.MailBoxes.Count > 0
            PhoneApp.MailBoxes.Remove(1)
        End While

        Dim RecCount As Integer = Rst.RecordCount
        For i = 1 To RecCount
            Dim M As New clsMailbox
            M.attributes = Rst.Fields("attributes").Value
            M.cellphone_number = Rst.Fields("cellphone_number").Value
            M.email_forward = Rst.Fields("email_forward").Value
            M.greeting = Rst.Fields("greeting").Value
            M.notify_hi_water = Rst.Fields("notify_hi_water").Value
            M.Number = Rst.Fields("number").Value
            M.pager_number = Rst.Fields("pager_number").Value
            M.passcode = Rst.Fields("passcode").Value
            M.username = Rst.Fields("username").Value
            M.messages = New Collection
            ' The key is the username. A record whose username is already present fails to Add and
            ' is silently dropped, so only the first of any duplicates is kept.
            PhoneApp.MailBoxes.Add(M, M.username)
            Rst.MoveNext()
        Next

        Rst.Close()

        ' With no messages file, every mailbox keeps an empty message collection. This is the
        ' normal state after a save that found zero messages, because that save deletes the file.
        If IO.File.Exists(gExePath & "\Config\messages.xml") = False Then
            Exit Sub
        End If

        Rst = New ADODB.Recordset
        Rst.Open(gExePath & "\Config\messages.xml")

        RecCount = Rst.RecordCount
        For i = 1 To RecCount
            Dim M As New clsMessageFile
            M.CIDNumber = Rst.Fields("CIDNumber").Value
            M.CIDName = Rst.Fields("CIDName").Value
            M.FileName = Rst.Fields("FileName").Value
            M.HasBeenRead = Rst.Fields("HasBeenRead").Value
            M.length = Rst.Fields("length").Value
            M.MailboxName = Rst.Fields("MailboxName").Value
            M.mdate = Rst.Fields("mdate").Value
            M.tag = Rst.Fields("tag").Value
            M.LineNum = Rst.Fields("LineNum").Value

            Dim MB As clsMailbox = Nothing
            ' Err is cleared first so that an earlier skipped error cannot block this message from
            ' being added.
            Err.Clear()
            MB = PhoneApp.MailBoxes.Item(M.MailboxName)

            ' A message whose MailboxName matches no mailbox key is dropped. Since SaveMailboxes
            ' writes only messages reachable from mailboxes, it is gone from messages.xml after
            ' the next save.
            If Err.Number = 0 And MB Is Nothing = False Then
                MB.messages.Add(M)
            End If

            Rst.MoveNext()
        Next

        Rst.Close()

        Dim MB1 As clsMailbox
        Dim FoundOne As Boolean

        For Each MB1 In PhoneApp.MailBoxes
            ' And -1 keeps every bit, so any mailbox whose attributes value is nonzero counts as
            ' found.
            If (MB1.attributes And -1) Then
                FoundOne = True
                Exit For
            End If
        Next

        If FoundOne = False Then
            WriteMon("Error", "No default mailbox is set in your mailbox configuration. Edit your mailboxes and set one mailbox as your default", "", 0, "", 0, True)
        End If

    End Sub

    ''' <summary>
    ''' Writes every contact to addressbook.xml after first copying the existing file to
    ''' addressbook.bak. Ref is not among the saved fields.
    ''' </summary>
    Sub SaveAddressBook()

        Rst = New ADODB.Recordset
        With Rst
            .Fields.Append("announce_wav", DataTypeEnum.adBSTR)
            .Fields.Append("announcement", DataTypeEnum.adBSTR)
            .Fields.Append("business_phone", DataTypeEnum.adBSTR)
            .Fields.Append("business_phone_2", DataTypeEnum.adBSTR)
            .Fields.Append("cell_phone", DataTypeEnum.adBSTR)
            .Fields.Append("cell_phone_2", DataTypeEnum.adBSTR)
            .Fields.Append("cidflags", DataTypeEnum.adBigInt)
            .Fields.Append("email_address", DataTypeEnum.adBSTR)
            .Fields.Append("email_address_2", DataTypeEnum.adBSTR)
            .Fields.Append("email_address_3", DataTypeEnum.adBSTR)
            .Fields.Append("first", DataTypeEnum.adBSTR)
            .Fields.Append("flags", DataTypeEnum.adBigInt)
            .Fields.Append("home_phone", DataTypeEnum.adBSTR)
            .Fields.Append("home_phone_2", DataTypeEnum.adBSTR)
            .Fields.Append("fax_home", DataTypeEnum.adBSTR)
            .Fields.Append("fax_work", DataTypeEnum.adBSTR)
            .Fields.Append("last", DataTypeEnum.adBSTR)
            .Fields.Append("company_name", DataTypeEnum.adBSTR)
            .Fields.Append("pager_phone", DataTypeEnum.adBSTR)
            .Fields.Append("pager_pin", DataTypeEnum.adBSTR)
            .Fields.Append("custom1", DataTypeEnum.adBSTR)
            .Fields.Append("custom2", DataTypeEnum.adBSTR)
            .Fields.Append("answer_rings", DataTypeEnum.adBoolean)
            .Fields.Append("answer_rings_count", DataTypeEnum.adBSTR)
            .Fields.Append("cid_name", DataTypeEnum.adBSTR)
            .Fields.Append("cid_group_category", DataTypeEnum.adBSTR)
            .Fields.Append("profile", DataTypeEnum.adBSTR)
            .Fields.Append("announce_local_wav", DataTypeEnum.adBSTR)

            .Fields.Append("business_address_1", DataTypeEnum.adBSTR)
            .Fields.Append("business_address_2", DataTypeEnum.adBSTR)
            .Fields.Append("business_address_3", DataTypeEnum.adBSTR)
            .Fields.Append("business_city", DataTypeEnum.adBSTR)
            .Fields.Append("business_country", DataTypeEnum.adBSTR)
            .Fields.Append("business_postal_code", DataTypeEnum.adBSTR)
            .Fields.Append("business_state_province", DataTypeEnum.adBSTR)
            .Fields.Append("home_address_1", DataTypeEnum.adBSTR)
            .Fields.Append("home_address_2", DataTypeEnum.adBSTR)
            .Fields.Append("home_address_3", DataTypeEnum.adBSTR)
            .Fields.Append("home_city", DataTypeEnum.adBSTR)
            .Fields.Append("home_country", DataTypeEnum.adBSTR)
            .Fields.Append("home_postal_code", DataTypeEnum.adBSTR)
            .Fields.Append("home_state_province", DataTypeEnum.adBSTR)
            .Fields.Append("misc1", DataTypeEnum.adBSTR)
            .Fields.Append("misc2", DataTypeEnum.adBSTR)
            .Fields.Append("misc3", DataTypeEnum.adBSTR)
            .Fields.Append("misc4", DataTypeEnum.adBSTR)
            .Fields.Append("misc5", DataTypeEnum.adBSTR)
            .Fields.Append("misc6", DataTypeEnum.adBSTR)
            .Fields.Append("miscnum1", DataTypeEnum.adBigInt)
            .Fields.Append("miscnum2", DataTypeEnum.adBigInt)
            .Fields.Append("miscnum3", DataTypeEnum.adBigInt)
            .Fields.Append("miscnum4", DataTypeEnum.adBigInt)

            .Fields.Append("EnableRingPattern", DataTypeEnum.adBoolean)
            .Fields.Append("RingOn", DataTypeEnum.adBSTR)
            .Fields.Append("RingOff", DataTypeEnum.adBSTR)
            .Fields.Append("RingDelay", DataTypeEnum.adBSTR)
            .Fields.Append("LastCalled", DataTypeEnum.adDate)

            .CursorType = CursorTypeEnum.adOpenStatic
            .LockType = LockTypeEnum.adLockOptimistic
            .Open()
        End With

        Dim CC As clsContact
        For Each CC In PhoneApp.AddressBook
            With Rst
                .AddNew()
                .Fields("announce_wav").Value = CC.announce_wav
                .Fields("announcement").Value = CC.announcement
                .Fields("business_phone").Value = CC.business_phone
                .Fields("cell_phone").Value = CC.cell_phone
                .Fields("cidflags").Value = CC.cidflags
                .Fields("email_address").Value = CC.email_address
                .Fields("first").Value = CC.First
                .Fields("flags").Value = CC.flags
                .Fields("home_phone").Value = CC.home_phone
                .Fields("last").Value = CC.Last
                .Fields("pager_phone").Value = CC.pager_phone
                .Fields("custom1").Value = CC.custom1
                .Fields("custom2").Value = CC.custom2
                .Fields("answer_rings").Value = CC.answer_rings
                .Fields("answer_rings_count").Value = CC.answer_rings_count
                .Fields("cid_name").Value = CC.cid_name
                .Fields("profile").Value = CC.profile
                .Fields("announce_local_wav").Value = CC.announce_local_wav
                .Fields("EnableRingPattern").Value = CC.EnableRingPattern
                .Fields("RingOn").Value = CC.RingOn
                .Fields("RingOff").Value = CC.RingOff
                .Fields("RingDelay").Value = CC.RingDelay
                .Fields("business_phone_2").Value = CC.business_phone_2
                .Fields("cell_phone_2").Value = CC.cell_phone_2
                .Fields("email_address_2").Value = CC.email_address_2
                .Fields("email_address_3").Value = CC.email_address_3
                .Fields("home_phone_2").Value = CC.home_phone_2
                .Fields("fax_home").Value = CC.fax_home
                .Fields("fax_work").Value = CC.fax_work
                .Fields("company_name").Value = CC.company_name
                .Fields("pager_pin").Value = CC.pager_pin
                .Fields("cid_group_category").Value = CC.cid_group_category

                .Fields("business_address_1").Value = CC.business_address_1
                .Fields("business_address_2").Value = CC.business_address_2
                .Fields("business_address_3").Value = CC.business_address_3
                .Fields("business_city").Value = CC.business_city
                .Fields("business_country").Value = CC.business_country
                .Fields("business_postal_code").Value = CC.business_postal_code
                .Fields("business_state_province").value = CC.business_state_province
                .Fields("home_address_1").Value = CC.home_address_1
                .Fields("home_address_2").Value = CC.home_address_2
                .Fields("home_address_3").Value = CC.home_address_3
                .Fields("home_city").Value = CC.home_city
                .Fields("home_country").Value = CC.home_country
                .Fields("home_postal_code").Value = CC.home_postal_code
                .Fields("home_state_province").Value = CC.home_state_province
                .Fields("misc1").Value = CC.Misc1
                .Fields("misc2").Value = CC.Misc2
                .Fields("misc3").Value = CC.Misc3
                .Fields("misc4").Value = CC.Misc4
                .Fields("misc5").Value = CC.Misc5
                .Fields("misc6").Value = CC.Misc6
                .Fields("miscnum1").Value = CC.MiscNum1
                .Fields("miscnum2").Value = CC.MiscNum2
                .Fields("miscnum3").Value = CC.MiscNum3
                .Fields("miscnum4").Value = CC.MiscNum4

                .Fields("LastCalled").Value = CC.LastCalled
                .Update()
            End With
        Next

        ' The existing file has to be gone before Save, which refuses to overwrite.
        If IO.File.Exists(gExePath & "\Data\HSPhone\addressbook.xml") Then
            FileCopy(gExePath & "\Data\HSPhone\addressbook.xml", gExePath & "\Data\HSPhone\addressbook.bak")
            Err.Clear()
            IO.File.Delete(gExePath & "\Data\HSPhone\addressbook.xml")
            If Err.Number <> 0 Then
                PhoneAppRef.log("Error", "Failed to delete \Data\HSPhone\AddressBook.xml in preparation for writing.  Error is: " & Err.Description)
            End If
        End If

        ' The address book is saved even when it is empty, so an empty book replaces the previous
        ' file.
        Rst.Save(gExePath & "\Data\HSPhone\addressbook.xml", PersistFormatEnum.adPersistXML)
        Rst.Close()
    End Sub

    ''' <summary>
    ''' Replaces the in-memory address book from addressbook.xml and gives each contact a fresh Ref.
    ''' It then makes sure at most one entry carries each of the OOA (64) and Private (32) caller-ID
    ''' flags. If the file is missing, a "Private" entry and an "Out of Area" entry are created and
    ''' saved.
    ''' </summary>
    Sub LoadAddressBook()

        On Error Resume Next

        Dim i As Integer
        If IO.File.Exists(gExePath & "\Data\HSPhone\addressbook.xml") = False Then
            PhoneAppRef.log("Warning", "No addressbook.xml file exists, creating default")

            'INCOMING CALLS
            Dim fmy As New clsContact
            fmy.First = "Private"
            ' 32 and 64 are the &H20 (Private) and &H40 (OOA) bits that the duplicate check below
            ' looks for.
            fmy.cidflags = 32
            fmy.Ref = GenContactRef()
            ' Each entry is added before the next GenContactRef call, so the two defaults cannot
            ' receive the same Ref.
            PhoneApp.AddressBook.Add(fmy, "K" & fmy.Ref.ToString)

            Dim fmy1 As New clsContact
            fmy1.First = "Out of Area"
            fmy1.cidflags = 64
            fmy1.Ref = GenContactRef()
            PhoneApp.AddressBook.Add(fmy1, "K" & fmy1.Ref.ToString)
            SaveAddressBook()
            Exit Sub
        End If

        Rst = New ADODB.Recordset
        Rst.Open(gExePath & "\Data\HSPhone\addressbook.xml")

        While PhoneApp.AddressBook.Count > 0
            PhoneApp.AddressBook.Remove(1)
        End While

        Dim RecCount As Integer = Rst.RecordCount
        For i = 1 To RecCount
            Dim fmy As New clsContact
            fmy.announce_local_wav = Rst.Fields("announce_local_wav").Value
            fmy.announce_wav = Rst.Fields("announce_wav").Value
            fmy.announcement = Rst.Fields("announcement").Value
            fmy.business_phone = Rst.Fields("business_phone").Value
            fmy.cell_phone = Rst.Fields("cell_phone").Value
            fmy.cidflags = Rst.Fields("cidflags").Value
            fmy.email_address = Rst.Fields("email_address").Value
            fmy.First = Rst.Fields("first").Value
            fmy.flags = Rst.Fields("flags").Value
            fmy.home_phone = Rst.Fields("home_phone").Value
            fmy.Last = Rst.Fields("last").Value
            fmy.pager_phone = Rst.Fields("pager_phone").Value
            fmy.answer_rings = Rst.Fields("answer_rings").Value
            fmy.answer_rings_count = Rst.Fields("answer_rings_count").Value
            fmy.cid_name = Rst.Fields("cid_name").Value
            fmy.profile = Rst.Fields("profile").Value
            fmy.EnableRingPattern = Rst.Fields("EnableRingPattern").Value
            fmy.RingOn = Rst.Fields("RingOn").Value
            fmy.RingOff = Rst.Fields("RingOff").Value
            fmy.RingDelay = Rst.Fields("RingDelay").Value
            fmy.custom1 = Rst.Fields("custom1").Value
            fmy.custom2 = Rst.Fields("custom2").Value
            fmy.business_phone_2 = Rst.Fields("business_phone_2").Value
            fmy.cell_phone_2 = Rst.Fields("cell_phone_2").Value
            fmy.email_address_2 = Rst.Fields("email_address_2").Value
            fmy.email_address_3 = Rst.Fields("email_address_3").Value
            fmy.home_phone_2 = Rst.Fields("home_phone_2").Value
            fmy.fax_home = Rst.Fields("fax_home").Value
            fmy.fax_work = Rst.Fields("fax_work").Value
            fmy.company_name = Rst.Fields("company_name").Value
            fmy.pager_pin = Rst.Fields("pager_pin").Value
            fmy.cid_group_category = Rst.Fields("cid_group_category").Value
            fmy.business_address_1 = Rst.Fields("business_address_1").Value
            fmy.business_address_2 = Rst.Fields("business_address_2").Value
            fmy.business_address_3 = Rst.Fields("business_address_3").Value
            fmy.business_city = Rst.Fields("business_city").Value
            fmy.business_country = Rst.Fields("business_country").Value
            fmy.business_postal_code = Rst.Fields("business_postal_code").Value
            fmy.business_state_province = Rst.Fields("business_state_province").Value
            fmy.home_address_1 = Rst.Fields("home_address_1").Value
            fmy.home_address_2 = Rst.Fields("home_address_2").Value
            fmy.home_address_3 = Rst.Fields("home_address_3").Value
            fmy.home_city = Rst.Fields("home_city").Value
            fmy.home_country = Rst.Fields("home_country").Value
            fmy.home_postal_code = Rst.Fields("home_postal_code").Value
            fmy.home_state_province = Rst.Fields("home_state_province").Value
            fmy.Misc1 = Rst.Fields("misc1").Value
            fmy.Misc2 = Rst.Fields("misc2").Value
            fmy.Misc3 = Rst.Fields("misc3").Value
            fmy.Misc4 = Rst.Fields("misc4").Value
            fmy.Misc5 = Rst.Fields("misc5").Value
            fmy.Misc6 = Rst.Fields("misc6").Value
            fmy.MiscNum1 = Rst.Fields("miscnum1").Value
            fmy.MiscNum2 = Rst.Fields("miscnum2").Value
            fmy.MiscNum3 = Rst.Fields("miscnum3").Value
            fmy.MiscNum4 = Rst.Fields("miscnum4").Value

            fmy.LastCalled = Rst.Fields("LastCalled").Value

            ' An entry with all three ring values at zero gets the defaults 3 on, 2 off, 10 delay.
            ' If any one of them is nonzero, all three are kept as stored.
            If fmy.RingDelay = 0 And fmy.RingOff = 0 And fmy.RingOn = 0 Then
                fmy.RingOn = 3
                fmy.RingOff = 2
                fmy.RingDelay = 10
            End If
            ' Refs are not written by SaveAddressBook, so each load hands out new ones. A Ref held
            ' from before a reload will not match the same contact.
            fmy.Ref = GenContactRef()
            PhoneApp.AddressBook.Add(fmy, "K" & fmy.Ref.ToString)
            Rst.MoveNext()
        Next

        Rst.Close()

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
                ' &HFFFFFFBF is the Integer -65. It sign-extends when widened, so only bit &H40
                ' (64) is cleared and every other bit of cidflags is kept.
                pi.cidflags = pi.cidflags And &HFFFFFFBF
            Next

            'Find the first one called Out of Area and mark that one with CID flag of 64
            OOASet = False
            ' Only the first contact whose First is exactly "Out of Area" gets the flag back, even
            ' if several share that name.
            For Each pi As clsContact In PhoneApp.AddressBook
                If pi.First = "Out of Area" Then
                    pi.cidflags = pi.cidflags Or &H40
                    OOASet = True
                    Exit For
                End If
            Next

            ' The new entry lives only in memory until SaveAddressBook is next called.
            If OOASet = False Then
                'If there is no entry named Out of Area, then make one and mark it with CID flag of 64
                Dim fmy As New clsContact
                fmy.First = "Out of Area"
                fmy.cidflags = 64
                fmy.Ref = GenContactRef()
                PhoneApp.AddressBook.Add(fmy, "K" & fmy.Ref.ToString)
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
                ' Same as the OOA mask: -65 becomes -33 (&HFFFFFFDF), which clears only bit &H20
                ' (32).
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
                Dim fmy As New clsContact
                fmy.First = "Private"
                fmy.cidflags = 32
                fmy.Ref = GenContactRef()
                PhoneApp.AddressBook.Add(fmy, "K" & fmy.Ref.ToString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a number n for which no address book key "K" &amp; n exists, starting from a random
    ''' value.
    ''' </summary>
    Function GenContactRef() As Integer
        On Error Resume Next

        Dim RandomNumber As Integer
        ' The upper bound of Next is exclusive, so the first candidate is 1 to 9998.
        RandomNumber = RandomGen.Next(1, 9999)

TryAgain:
        Dim C1 As clsContact = Nothing
        ' Keys have the form "K" & Ref. This must match the key used at every AddressBook.Add, or
        ' the probe will miss entries that are taken.
        If PhoneApp.AddressBook.Contains("K" & RandomNumber.ToString) Then
            C1 = PhoneApp.AddressBook.Item("K" & RandomNumber.ToString)
        End If

        If C1 Is Nothing Then Return RandomNumber
        ' This is a linear probe. If K4711 is taken and K4712 is free, 4712 is returned. The
        ' result can go past 9998 when the top of the range is full.
        RandomNumber += 1
        GoTo TryAgain

    End Function

End Class
