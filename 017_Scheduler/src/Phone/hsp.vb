''' <summary>
''' The phone system's interface for the web pages and scripts: the mailboxes and their messages,
''' the address book, dialing, the caller id of a line and the voice commands of a line. It works
''' on the PhoneApp set in gPhoneApp (SC_main.StartUp_HSPhone).
''' </summary>
Public Class hsp

    Public gPhoneApp As PhoneApp

    ' The place of the last MBFirstReadMessage/MBNextReadMessage walk, per mailbox name.
    Private ReadOnly mReadWalk As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Private Function LineOf(ByVal line_number As Integer) As hspLine
        If gPhoneApp Is Nothing Then Return Nothing
        Return gPhoneApp.GetLineRef(line_number)
    End Function

#Region "Mailboxes"
    Public Function MBCount() As Integer
        Return PhoneApp.MailBoxes.Count
    End Function

    ''' <summary>The mailbox at a 1-based index, or Nothing.</summary>
    Public Function MBGet(ByVal index As Integer) As clsMailbox
        If index < 1 OrElse index > PhoneApp.MailBoxes.Count Then Return Nothing
        Return CType(PhoneApp.MailBoxes(index), clsMailbox)
    End Function

    Public Function MBGetByName(ByVal username As String) As clsMailbox
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            If String.Compare(mb.username, username, True) = 0 Then Return mb
        Next
        Return Nothing
    End Function

    ''' <summary>The default mailbox (attributes set), else the first one, else Nothing.</summary>
    Public Function MBGetDefault() As clsMailbox
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            If mb.attributes <> 0 Then Return mb
        Next
        Return MBGet(1)
    End Function

    ''' <summary>A new mailbox (number one above the highest), added to the mailboxes.</summary>
    Public Function MBNew() As clsMailbox
        Dim mb As New clsMailbox
        Dim n As Integer = 0
        For Each m As clsMailbox In PhoneApp.MailBoxes
            If m.Number > n Then n = m.Number
        Next
        mb.Number = CShort(n + 1)
        mb.username = "Mailbox " & mb.Number.ToString
        Do While MBGetByName(mb.username) IsNot Nothing
            mb.Number = CShort(mb.Number + 1)
            mb.username = "Mailbox " & mb.Number.ToString
        Loop
        mb.messages = New Collection
        PhoneApp.MailBoxes.Add(mb, mb.username)
        Return mb
    End Function

    ''' <summary>Saves the mailboxes (re-keying them by their current usernames).</summary>
    Public Sub MBSave()
        Dim all As New List(Of clsMailbox)
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            all.Add(mb)
        Next
        Do While PhoneApp.MailBoxes.Count > 0
            PhoneApp.MailBoxes.Remove(1)
        Loop
        For Each mb As clsMailbox In all
            If Not PhoneApp.MailBoxes.Contains(mb.username) Then PhoneApp.MailBoxes.Add(mb, mb.username)
        Next
        If gPhoneApp IsNot Nothing Then gPhoneApp.SaveMailboxes()
    End Sub

    ''' <summary>Sorts the messages of every mailbox by date (newest first, or oldest first by setting).</summary>
    Public Sub MBSort()
        Dim ascending As Boolean = gPhoneApp IsNot Nothing AndAlso gPhoneApp.gSortByTimeAscending
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            If mb.messages Is Nothing OrElse mb.messages.Count < 2 Then Continue For
            Dim l As New List(Of clsMessageFile)
            For Each m As clsMessageFile In mb.messages
                l.Add(m)
            Next
            l.Sort(Function(a, b) If(ascending, Date.Compare(a.mdate, b.mdate), Date.Compare(b.mdate, a.mdate)))
            Dim c As New Collection
            For Each m As clsMessageFile In l
                c.Add(m)
            Next
            mb.messages = c
        Next
    End Sub

    Public Sub MBDeleteMessage(ByVal fname As String)
        If gPhoneApp IsNot Nothing Then gPhoneApp.MBDeleteMessage(fname)
    End Sub

    Public Sub MBMarkRead(ByVal fname As String)
        SetRead(fname, True)
    End Sub

    Public Sub MBMarkUnRead(ByVal fname As String)
        SetRead(fname, False)
    End Sub

    Private Sub SetRead(ByVal fname As String, ByVal read As Boolean)
        If gPhoneApp Is Nothing Then Exit Sub
        Dim m As clsMessageFile = gPhoneApp.FindMessage(fname)
        If m Is Nothing Then Exit Sub
        m.HasBeenRead = read
        gPhoneApp.SaveMailboxes()
    End Sub

    ''' <summary>The file name of the first read message of the mailbox, or "".</summary>
    Public Function MBFirstReadMessage(ByVal line_number As Integer, ByVal mb As clsMailbox) As String
        If mb Is Nothing Then Return ""
        mReadWalk(mb.username) = 0
        Return MBNextReadMessage(line_number, mb)
    End Function

    ''' <summary>The file name of the next read message of the mailbox after the last one given, or "".</summary>
    Public Function MBNextReadMessage(ByVal line_number As Integer, ByVal mb As clsMailbox) As String
        If mb Is Nothing OrElse mb.messages Is Nothing Then Return ""
        Dim pos As Integer = 0
        mReadWalk.TryGetValue(mb.username, pos)
        For i As Integer = pos + 1 To mb.messages.Count
            Dim m As clsMessageFile = CType(mb.messages(i), clsMessageFile)
            If m.HasBeenRead Then
                ' the walk continues after this one; a deleted message shifts the rest down by one
                mReadWalk(mb.username) = i - 1
                Return m.FileName
            End If
        Next
        mReadWalk(mb.username) = mb.messages.Count
        Return ""
    End Function
#End Region

#Region "Address book"
    Public ReadOnly Property ADRCount As Integer
        Get
            Return PhoneApp.AddressBook.Count
        End Get
    End Property

    ''' <summary>A new contact with a free Ref, added to the address book.</summary>
    Public Function ADRNew() As clsContact
        Dim c As New clsContact
        c.Ref = gPhoneApp.gDataBases.GenContactRef
        PhoneApp.AddressBook.Add(c, "K" & c.Ref.ToString)
        Return c
    End Function

    ''' <summary>The contact at a 1-based place in the address book, or Nothing.</summary>
    Public Function ADRGet(ByVal index As Integer) As clsContact
        If index < 1 OrElse index > PhoneApp.AddressBook.Count Then Return Nothing
        Return CType(PhoneApp.AddressBook(index), clsContact)
    End Function

    Public Function ADRGetByRef(ByVal ref As Integer) As clsContact
        If PhoneApp.AddressBook.Contains("K" & ref.ToString) Then Return CType(PhoneApp.AddressBook("K" & ref.ToString), clsContact)
        Return Nothing
    End Function

    Public Sub ADRDeleteByRef(ByVal ref As Integer)
        If PhoneApp.AddressBook.Contains("K" & ref.ToString) Then
            PhoneApp.AddressBook.Remove("K" & ref.ToString)
            ADRSave()
        End If
    End Sub

    Public Sub ADRSave()
        If gPhoneApp IsNot Nothing Then gPhoneApp.SaveAddressBook()
    End Sub
#End Region

#Region "Lines"
    ''' <summary>Dials a number on a line. Returns 0 when dialing started, -1 when there is no such line.</summary>
    Public Function LINEDial(ByVal line_number As Integer, ByVal number As String, ByVal hangup As Boolean, ByVal addprefix As Boolean) As Integer
        Dim l As hspLine = LineOf(line_number)
        If l Is Nothing Then Return -1
        l.DialNumber(number, hangup, addprefix)
        Return 0
    End Function

    Public Function CIDNumber(ByVal line_number As Integer) As String
        Dim l As hspLine = LineOf(line_number)
        If l Is Nothing OrElse l.gCIDInfo.Number Is Nothing Then Return ""
        Return l.gCIDInfo.Number
    End Function

    Public Function CIDName(ByVal line_number As Integer) As String
        Dim l As hspLine = LineOf(line_number)
        If l Is Nothing OrElse l.gCIDInfo.Name Is Nothing Then Return ""
        Return l.gCIDInfo.Name
    End Function
#End Region

#Region "Voice commands of a line"
    Public Sub AddVoiceCommand(ByVal line_number As Integer, ByVal cmd As String)
        Dim l As hspLine = LineOf(line_number)
        If l IsNot Nothing Then l.AddCommand(cmd, 0)
    End Sub

    Public Function GetLastVoiceCommand(ByVal line_number As Integer) As String
        Dim l As hspLine = LineOf(line_number)
        If l Is Nothing Then Return ""
        Return l.GetLastVoiceCommand()
    End Function

    Public Sub ClearLastVoiceCommand(ByVal line_number As Integer, ByVal value As String)
        Dim l As hspLine = LineOf(line_number)
        If l IsNot Nothing Then l.SetLastVoiceCommand(value)
    End Sub

    Public Sub RemoveAllVoiceCommands(ByVal line_number As Integer)
        Dim l As hspLine = LineOf(line_number)
        If l IsNot Nothing Then l.RemoveAllVoiceCommands()
    End Sub

    Public Sub StartListening(ByVal line_number As Integer)
        Dim l As hspLine = LineOf(line_number)
        If l IsNot Nothing Then l.StartListening()
    End Sub

    Public Sub StopListening(ByVal line_number As Integer)
        Dim l As hspLine = LineOf(line_number)
        If l IsNot Nothing Then l.StopListening()
    End Sub
#End Region

End Class
