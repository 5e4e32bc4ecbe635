' Keeps two kinds of per-user state: a short-lived store of view and sort state objects, and
' per-user selector lists that filter which devices and events are shown, saved to and loaded from
' files under Config\Selectors. GetSelector is the way in for selector data: it checks the
' in-memory list for the user, then the user's file, and otherwise builds a default where every
' selector is "All", and it caches the result. MatchesSelector tests one value against one
' selector list. The two MatchesSelectors overloads chain those tests for a device or an event and
' stop at the first selector that fails. The view-state store keys entries as "K" plus an integer
' and drops entries idle for about a day, checking at most once every ten minutes and only when an
' entry is read.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' All state lives in instance fields, so separate instances keep separate caches and separate
''' purge timers. The user lists are synchronized wrappers, and the add paths also lock their
''' SyncRoot so that a check and the insert that follows it happen as one step.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Friend Class clsSelector
    ''' <summary>
    ''' The raw list is only wrapped on the next line; all access goes through UsersD. Its keys are
    ''' the trimmed, lowercased user name, and its values are device selector data.
    ''' </summary>
    Private slUsersD As New SortedList
    Private UsersD As SortedList = SortedList.Synchronized(slUsersD)
    ''' <summary>
    ''' Event counterpart of the device lists above, with the same key form; its values are event
    ''' selector data.
    ''' </summary>
    Private slUsersE As New SortedList
    Private UsersE As SortedList = SortedList.Synchronized(slUsersE)

    ''' <summary>
    ''' View and sort state entries keyed "K" &amp; DataKey. This list is not a synchronized
    ''' wrapper, so the methods that change it lock its SyncRoot themselves.
    ''' </summary>
    Private colSelectorData As New SortedList
    ''' <summary>
    ''' MinValue means no purge check has run yet. The first read only records the time, so the
    ''' first real purge comes at least ten minutes after that read.
    ''' </summary>
    Private LastCheck As Date = System.DateTime.MinValue
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A missing key is a no-op, and a null list is recreated empty.
    ''' </summary>
    Public Sub SDRemove(ByVal Key As Integer)
        If colSelectorData Is Nothing Then
            colSelectorData = New SortedList
            Exit Sub
        End If
        If colSelectorData.ContainsKey("K" & Key.ToString) = True Then
            Try
                Dim SyncObject As Object = colSelectorData.SyncRoot
                SyncLock SyncObject
                    colSelectorData.Remove("K" & Key.ToString)
                End SyncLock
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores VD and replaces any entry already under the same key. LastAccessed is stamped, so a
    ''' new entry starts its one-day idle window now.
    ''' </summary>
    Public Sub SDAdd(ByVal VD As clsViewSortStateData)
        If colSelectorData Is Nothing Then
            colSelectorData = New SortedList
        End If

        ' A key below 1 counts as unassigned. VD.DataKey is changed in place, so the caller can
        ' read from VD the key the entry was stored under.
        If VD.DataKey < 1 Then
            'Does the stuff to find an unused data key
            Dim Count As Integer = 0
            ' Count starts at 0, so the first try is the rounded timer value itself. If K3601 and
            ' K3602 are taken, the third pass yields 3603 and exits. If the conversion throws,
            ' DataKey keeps its old value and the ContainsKey test below still decides.
            Do
                Try
                    ' DateAndTime.Timer is seconds since midnight, rounded here to a whole number;
                    ' e.g. 3600.7 gives 3601. Calls in the same second get the same value, so each
                    ' retry adds the try count to move on to the next key until a free one is found.
                    VD.DataKey = Convert.ToInt32(DateAndTime.Timer) + Count
                Catch ex As Exception

                End Try
                Count += 1
                If colSelectorData.ContainsKey("K" & VD.DataKey.ToString) = False Then
                    Exit Do
                End If
            Loop
        End If

        Try
            ' Clearing the old entry first lets the Add below store the new object rather than
            ' keep the old one under the same key.
            SDRemove(VD.DataKey)
        Catch ex As Exception

        End Try

        Try
            VD.LastAccessed = Now
            Dim SyncObject As Object = colSelectorData.SyncRoot
            SyncLock SyncObject
                ' Between the remove above and this lock, another thread may store the same key.
                ' The guard then keeps its entry rather than letting Add throw.
                If colSelectorData.ContainsKey("K" & VD.DataKey.ToString) = False Then
                    colSelectorData.Add("K" & VD.DataKey.ToString, VD)
                End If
            End SyncLock


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A null list is recreated empty instead of cleared.
    ''' </summary>
    Public Sub SDClear()
        If colSelectorData Is Nothing Then
            colSelectorData = New SortedList
            Exit Sub
        End If
        Try
            Dim SyncObject As Object = colSelectorData.SyncRoot
            SyncLock SyncObject
                colSelectorData.Clear()

            End SyncLock


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The count still includes entries past the idle limit until the next purge pass, which runs
    ''' only from SDGet.
    ''' </summary>
    Public Function SDCount() As Integer
        If colSelectorData Is Nothing Then
            colSelectorData = New SortedList
            Return 0
        Else
            Return colSelectorData.Count
        End If
    End Function
    ''' <summary>
    ''' Returns the entry for Key, or Nothing. A hit refreshes LastAccessed, and only reads through
    ''' this method keep an entry alive. Each hit also gives the purge pass a chance to run.
    ''' </summary>
    Public Function SDGet(ByVal Key As Integer) As clsViewSortStateData
        If colSelectorData Is Nothing Then
            colSelectorData = New SortedList
            Return Nothing
        End If
        If colSelectorData.ContainsKey("K" & Key.ToString) = False Then
            Return Nothing
        End If
        Dim oReturn As clsViewSortStateData = Nothing
        Try
            oReturn = CType(colSelectorData.Item("K" & Key.ToString), clsViewSortStateData)
        Catch ex As Exception
            oReturn = Nothing
        End Try
        If oReturn Is Nothing Then Return Nothing
        ' Stamping before the purge means the entry just read is never the one removed.
        oReturn.LastAccessed = Now
        Try
            ' Purge errors are swallowed so that a successful read still returns its entry.
            WipeOutCheck()
        Catch ex As Exception
        End Try
        Return oReturn
    End Function
    ''' <summary>
    ''' Removes entries that are null, or whose LastAccessed is more than about 24 hours old, at
    ''' most once every ten minutes. For example, with LastCheck at 10:00, a read at 10:09 returns
    ''' early, while a read at 10:10 sets LastCheck to 10:10 and scans.
    ''' </summary>
    Private Sub WipeOutCheck()
        If colSelectorData Is Nothing Then Exit Sub
        If colSelectorData.Count < 1 Then Exit Sub
        ' The first call only starts the ten-minute clock and scans nothing.
        If LastCheck = System.DateTime.MinValue Then LastCheck = Now : Exit Sub
        If ((Now.Subtract(LastCheck)).TotalMinutes >= 10) = False Then Exit Sub
        LastCheck = Now

        Dim xObj As clsViewSortStateData = Nothing
        Dim SyncObject As Object = colSelectorData.SyncRoot
        SyncLock SyncObject
' RemoveAt shifts the later indexes down, so the jump restarts the scan at index 0. The For
' statement runs again and recomputes Count - 1, which keeps the loop in range. Removing n entries
' can take up to n+1 passes.
ResetFor:
            For i As Integer = 0 To colSelectorData.Count - 1
                xObj = CType(colSelectorData.GetByIndex(i), clsViewSortStateData)

                If xObj Is Nothing Then
                    colSelectorData.RemoveAt(i)
                    GoTo ResetFor
                Else
                    Try
                        ' 23.99999 hours is just short of a full day. An entry last read 24 hours
                        ' ago is removed, while one read 23 hours ago stays.
                        If ((Now.Subtract(xObj.LastAccessed)).TotalHours > 23.99999) = True Then
                            colSelectorData.RemoveAt(i)
                            GoTo ResetFor
                        End If
                    Catch ex As Exception
                        ' If the age test throws, the entry's clock is reset to now instead of the
                        ' entry being removed.
                        xObj.LastAccessed = Now
                    End Try
                End If
            Next i
        End SyncLock
    End Sub

#Region "Storage"
    ''' <summary>
    ''' Builds the device selector file name: the user is lowercased and trimmed, ".D.dat" is
    ''' appended, then every character the file system forbids in a name is stripped. For example,
    ''' "Bob/Smith " gives "bobsmith.D.dat". Names that differ only in stripped characters map to
    ''' the same file. If anything throws, such as on a null User, the result is an empty string.
    ''' </summary>
    Private Function GetFND(ByVal User As String) As String
        Try
            Dim sString As String = User.ToLower.Trim & ".D.dat"
            For Each c As Char In IO.Path.GetInvalidFileNameChars
                If sString.Contains(c) = True Then
                    sString = Replace(sString, c, "")
                End If
            Next c
            Return sString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same rules as GetFND but with ".E.dat", so each user's device and event selectors are kept
    ''' in separate files.
    ''' </summary>
    Private Function GetFNE(ByVal User As String) As String
        Try
            Dim sString As String = User.ToLower.Trim & ".E.dat"
            For Each c As Char In IO.Path.GetInvalidFileNameChars
                If sString.Contains(c) = True Then
                    sString = Replace(sString, c, "")
                End If
            Next c
            Return sString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes the cached selector data for User. If the user has no entry in the matching cache it
    ''' does nothing, so no file is written for a user that GetSelector has not loaded. An existing
    ''' file is overwritten, since append is False.
    ''' </summary>
    Friend Sub Save(ByVal User As String, ByVal Which As D_or_E)
        If User Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(User.Trim) Then Exit Sub
        ' Rejects integer casts outside the enum, such as CType(0, D_or_E), which would otherwise
        ' take the event branch below.
        If [Enum].IsDefined(GetType(D_or_E), Which) = False Then
            Exit Sub
        End If

        Dim Selector_Data As clsSelectorData = Nothing

        Dim sString As String = ""
        Dim fName As String = ""
        Dim binary_data() As Byte

        If Which = D_or_E._Device Then
            Try
                ' Reading a missing key from a non-generic SortedList gives Nothing rather than an
                ' exception, so the test below covers both a miss and a failure.
                Selector_Data = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                Selector_Data = Nothing
            End Try
            If Selector_Data Is Nothing Then Exit Sub

            sString = GetFND(User)
            fName = Global_Utils.FixPath(gExePath & "\Config\Selectors\" & sString)
            binary_data = Nothing
            Try
                ' A False result ends the call before any write, which leaves the file already on
                ' disk untouched.
                If Global_Utils.SerializeObject(Selector_Data, binary_data) = False Then Exit Sub
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(fName, binary_data, False)
            Catch ex As Exception
            End Try
        Else
            Selector_Data = Nothing
            Try
                ' Same steps as the device branch, using UsersE and the .E.dat name.
                Selector_Data = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                Selector_Data = Nothing
            End Try
            If Selector_Data Is Nothing Then Exit Sub

            sString = GetFNE(User)
            fName = Global_Utils.FixPath(gExePath & "\Config\Selectors\" & sString)
            binary_data = Nothing
            Try
                If Global_Utils.SerializeObject(Selector_Data, binary_data) = False Then Exit Sub
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(fName, binary_data, False)
            Catch ex As Exception
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Writes SD directly without looking at either cache; SaveAll goes through here. The name
    ''' comes from SD.User, which the constructor stores trimmed and lowercased. That yields the
    ''' same file that Save(User, ...) and GetSelector derive for that user.
    ''' </summary>
    Friend Sub Save(ByRef SD As clsSelectorData, ByVal Which As D_or_E)
        If SD Is Nothing Then Exit Sub

        If [Enum].IsDefined(GetType(D_or_E), Which) = False Then
            Exit Sub
        End If


        Dim sString As String = ""
        Dim fName As String = ""
        Dim binary_data() As Byte


        ' Once IsDefined has passed, any value other than _Device is _Event, so the Else branch
        ' takes the event file name.
        If Which = D_or_E._Device Then
            'we are saving the device selector data
            sString = GetFND(SD.User)

        Else


            sString = GetFNE(SD.User)
        End If

        ' Both kinds of file share the Selectors folder under gExePath and differ only by the .D
        ' or .E part of the name.
        fName = Global_Utils.FixPath(gExePath & "\Config\Selectors\" & sString)
        binary_data = Nothing
        Try
            If Global_Utils.SerializeObject(SD, binary_data) = False Then Exit Sub
        Catch ex As Exception
        End Try

        Try
            My.Computer.FileSystem.WriteAllBytes(fName, binary_data, False)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes every cached selector to its file, the device list first and then the event list.
    ''' Each Save has its own Try, so one user's failure does not stop the rest. Only users already
    ''' loaded into the caches are written.
    ''' </summary>
    Friend Sub SaveAll()
        Dim SD As clsSelectorData = Nothing
        If UsersD Is Nothing = False Then
            If UsersD.Count > 0 Then
                ' GetByIndex walks entries in key order, which is alphabetical by lowercased user
                ' name.
                For i As Integer = 0 To UsersD.Count - 1
                    SD = CType(UsersD.GetByIndex(i), clsSelectorData)
                    If SD Is Nothing = False Then
                        Try
                            Save(SD, D_or_E._Device)
                        Catch ex As Exception

                        End Try
                    End If
                Next i
            End If
        End If

        If UsersE Is Nothing = False Then
            If UsersE.Count > 0 Then
                For i As Integer = 0 To UsersE.Count - 1
                    SD = CType(UsersE.GetByIndex(i), clsSelectorData)
                    If SD Is Nothing = False Then
                        Try
                            Save(SD, D_or_E._Event)
                        Catch ex As Exception

                        End Try
                    End If
                Next i
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the selector data for User, creating it on first use. It tries the cache, then the
    ''' user's file, and falls back to a default with lists 1, 2 and 4 set to "All". A failed load,
    ''' whether DeSerializeObject returns False or an exception is thrown, also gives that default.
    ''' Nothing comes back only for a null or blank user or an undefined Which. A default is cached
    ''' but not written to disk until a Save.
    ''' </summary>
    Friend Function GetSelector(ByVal User As String, ByVal Which As D_or_E) As clsSelectorData
        If User Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(User.Trim) Then Return Nothing
        If [Enum].IsDefined(GetType(D_or_E), Which) = False Then
            Return Nothing
        End If

        Dim Selector_Data As clsSelectorData = Nothing

        If Which = D_or_E._Device Then
            Try
                Selector_Data = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                Selector_Data = Nothing
            End Try

            If Selector_Data Is Nothing Then

                'We need to create the selector data
                Dim binary_data() As Byte = Nothing
                Dim sString As String = GetFND(User)
                Dim fName As String = Global_Utils.FixPath(gExePath & "\Config\Selectors\" & sString)

                Try
                    If IO.File.Exists(fName) = True Then
                        binary_data = My.Computer.FileSystem.ReadAllBytes(fName)
                        ' Selector_Data is created first so that DeSerializeObject has a target
                        ' object. On a False result it is thrown away and replaced by a fresh
                        ' default.
                        Selector_Data = New clsSelectorData(User)
                        If Global_Utils.DeSerializeObject(binary_data, Selector_Data) = False Then
                            Global_Utils.WriteMon("Warning", "Unable to load device selectors(1).", "", 0, "HomeSeer", 0, True)
                            Selector_Data = New clsSelectorData(User)
                            ' SetToAll puts "All" in lists 1, 2 and 4 and leaves list 3 empty,
                            ' which MatchesSelector treats as no category filter.
                            Selector_Data.SetToAll()
                        End If
                    Else
                        Selector_Data = New clsSelectorData(User)
                        Selector_Data.SetToAll()
                    End If

                Catch ex As Exception
                    Selector_Data = New clsSelectorData(User)
                    Selector_Data.SetToAll()
                End Try


                'We need to add it to the list

                If Selector_Data Is Nothing = False Then
                    Try
                        Dim SyncObject As Object = UsersD.SyncRoot
                        ' The check is repeated under the lock for two threads loading the same
                        ' user at once. The thread that loses returns the instance already stored,
                        ' so all callers share one object per user.
                        SyncLock SyncObject
                            If UsersD.ContainsKey(User.Trim.ToLower) Then
                                Selector_Data = CType(UsersD.Item(User.Trim.ToLower), clsSelectorData)
                            Else
                                UsersD.Add(User.Trim.ToLower, Selector_Data)
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try
                End If
            End If



        Else
            Try
                ' Event branch, with the same load, default and cache steps as the device branch
                ' but using UsersE and the .E.dat file.
                Selector_Data = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
            Catch ex As Exception
                Selector_Data = Nothing
            End Try
            If Selector_Data Is Nothing Then

                'We need to create the selector data
                Dim binary_data() As Byte = Nothing
                Dim sString As String = GetFNE(User)
                Dim fName As String = Global_Utils.FixPath(gExePath & "\Config\Selectors\" & sString)

                Try
                    If IO.File.Exists(fName) = True Then
                        binary_data = My.Computer.FileSystem.ReadAllBytes(fName)
                        Selector_Data = New clsSelectorData(User)
                        If Global_Utils.DeSerializeObject(binary_data, Selector_Data) = False Then
                            Global_Utils.WriteMon("Warning", "Unable to load device selectors(2).", "", 0, "HomeSeer", 0, True)
                            Selector_Data = New clsSelectorData(User)
                            Selector_Data.SetToAll()
                        End If
                    Else
                        Selector_Data = New clsSelectorData(User)
                        Selector_Data.SetToAll()
                    End If

                Catch ex As Exception
                    Selector_Data = New clsSelectorData(User)
                    Selector_Data.SetToAll()
                End Try


                'We need to add it to the list

                If Selector_Data Is Nothing = False Then
                    Try
                        Dim SyncObject As Object = UsersE.SyncRoot
                        SyncLock SyncObject
                            If UsersE.ContainsKey(User.Trim.ToLower) Then
                                Selector_Data = CType(UsersE.Item(User.Trim.ToLower), clsSelectorData)
                            Else
                                UsersE.Add(User.Trim.ToLower, Selector_Data)
                            End If
                        End SyncLock
                    Catch ex As Exception
                    End Try
                End If

            End If
        End If

        Return Selector_Data
    End Function
    ''' <summary>
    ''' Tests Value against one of User's selector lists and returns True when the item should be
    ''' shown. Lists 1 and 2 compare trimmed values, ignoring case. List 3, for devices only, checks
    ''' categories separated by tabs. List 4 checks a device's type string together with DType and
    ''' IFace, or an event's number. An undefined enum value or missing selector data gives False.
    ''' </summary>
    Friend Function MatchesSelector(ByVal User As String, ByVal Which As D_or_E, ByVal Selector As eSelector, ByVal Value As String, Optional ByVal IFace As String = "", Optional ByVal DType As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI = -1) As Boolean
        If [Enum].IsDefined(GetType(D_or_E), Which) = False Then
            Return False
        End If
        If [Enum].IsDefined(GetType(eSelector), Selector) = False Then
            Return False
        End If

        ' A null Value is treated as empty so that the "not set" and "null" rules below apply to
        ' it.
        If Value Is Nothing Then Value = ""

        Dim Selector_Data As clsSelectorData = Nothing
        Try
            Selector_Data = GetSelector(User, Which)
        Catch ex As Exception
            Selector_Data = Nothing
        End Try
        If Selector_Data Is Nothing Then Return False 'do nothing

        If Selector = eSelector.Selector1 Then
            'location1  
            Try
                If Selector_Data.colSelect1 Is Nothing Then Return False
                If Selector_Data.colSelect1.Count < 1 Then Return False
                ' A single entry is judged on its own: a lone blank entry matches nothing and a
                ' lone "All" matches everything. Among several entries "All" has no special
                ' meaning here and only matches a Value of "all".
                If Selector_Data.colSelect1.Count = 1 Then
                    If Selector_Data.colSelect1.Item(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(Selector_Data.colSelect1.Item(0).Trim) Then Return False
                    If Selector_Data.colSelect1.Item(0).Trim.ToLower = "All".ToLower Then
                        Return True
                    End If
                End If
                For Each s As String In Selector_Data.colSelect1
                    If s Is Nothing Then
                    ElseIf String.IsNullOrEmpty(s.Trim) Then
                    ElseIf s.Trim.ToLower = "not set" And Value.Trim = "" Then
                        Return True
                    ElseIf s.Trim.ToLower = Value.Trim.ToLower Then
                        Return True
                    ElseIf s.Trim.ToLower = "null" AndAlso String.IsNullOrEmpty(Value.Trim) Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Global_Utils.WriteMon("Error, MatchesSelector(" & "1" & ")", ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        ElseIf Selector = eSelector.Selector2 Then
            'location2 
            Try
                ' List 2 follows exactly the same rules as list 1, including the lone-"All" and
                ' blank-entry cases.
                If Selector_Data.colSelect2 Is Nothing Then Return False
                If Selector_Data.colSelect2.Count < 1 Then Return False
                If Selector_Data.colSelect2.Count = 1 Then
                    If Selector_Data.colSelect2.Item(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(Selector_Data.colSelect2.Item(0).Trim) Then Return False
                    If Selector_Data.colSelect2.Item(0).Trim.ToLower = "All".ToLower Then
                        Return True
                    End If
                End If
                For Each s As String In Selector_Data.colSelect2
                    If s Is Nothing Then
                    ElseIf String.IsNullOrEmpty(s.Trim) Then
                    ElseIf s.Trim.ToLower = "not set" And Value.Trim = "" Then
                        Return True
                    ElseIf s.Trim.ToLower = Value.Trim.ToLower Then
                        Return True
                    ElseIf s.Trim.ToLower = "null" AndAlso String.IsNullOrEmpty(Value.Trim) Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Global_Utils.WriteMon("Error, MatchesSelector(" & "2" & ")", ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        ElseIf Selector = eSelector.Selector3 AndAlso Which = D_or_E._Device Then
            'categories 
            If Selector_Data.Select3 Is Nothing = False AndAlso Selector_Data.Select3.Count > 0 Then

                ' Value holds the device's categories separated by tabs. An empty Value matches
                ' only if the list holds the exact string "Not Set", and this Contains is
                ' case-sensitive, unlike the loop below.
                If Value = "" Then
                    If Selector_Data.Select3.Contains("Not Set") = True Then
                        Return True
                    Else
                        Return False
                    End If
                End If
                ' For example, "Lights" & Tab & "Outdoor" splits into two categories. The device
                ' matches if either one equals any list entry, compared in upper case.
                Dim vals() As String = Value.Split(ControlChars.Tab)
                If vals Is Nothing Then
                    If Selector_Data.Select3.Contains("Not Set") = True Then
                        Return True
                    Else
                        Return True
                    End If
                    Return True
                End If
                If vals.Count > 0 Then
                    For Each s In vals
                        s = s.ToUpper
                        For Each v As String In Selector_Data.Select3
                            ' Entries are not trimmed here. Entries stored through the Select3
                            ' setter never include nulls or blank strings.
                            If v.ToUpper = s Then Return True
                        Next v
                    Next s

                    Return False

                Else
                    If Selector_Data.Select3.Contains("Not Set") = True Then
                        Return True
                    Else
                        Return True
                    End If
                    Return True
                End If
                Return False

            End If
            ' A missing or empty category list means no category filter, so the device passes.
            Return True 'if missing or no data is present then assume everthing is ok

        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Device Then
            ' category : device type
            Try
                ' Entries here are device type strings. Entries starting with "type: " name an API
                ' kind checked against DType, a plug-in checked against IFace, or a numeric type
                ' code. Any other entry is compared with Value as plain text.
                If Selector_Data.colSelect4 Is Nothing Then Return False
                If Selector_Data.colSelect4.Count < 1 Then Return False
                If Selector_Data.colSelect4.Count = 1 Then
                    If Selector_Data.colSelect4.Item(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(Selector_Data.colSelect4.Item(0).Trim) Then Return False
                    If Selector_Data.colSelect4.Item(0).Trim.ToLower = "All".ToLower Then
                        Return True
                    End If
                End If
                For Each s As String In Selector_Data.colSelect4
                    ' Unlike lists 1 and 2, an "All" entry matches at any position in this list.
                    ' Entries are tried in order until one returns True.
                    If s Is Nothing Then
                    ElseIf String.IsNullOrEmpty(s.Trim) Then
                    ElseIf s.Trim.ToLower = "All".ToLower Then
                        Return True
                    Else
                        Select Case s.Trim.ToLower
                            Case "type: not set"
                                ' Matches when Value is empty or is itself "type: not set",
                                ' ignoring case after trimming. A Value such as "Z-Wave Switch"
                                ' moves on to the next entry.
                                If Value.Trim.ToLower <> "type: not set" And Value <> "" Then Continue For
                                Return True
                            Case "type: music api"
                                ' The named API kinds compare DType only; IFace and Value play no
                                ' part in them.
                                If DType = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            Case "type: security api"
                                If DType = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            Case "type: thermostat api"
                                If DType = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                                    Return True
                                Else
                                    Continue For
                                End If
                            Case "type: plug-in"
                                ' With DType Plug_In this matches only when IFace is blank. A
                                ' device with a named interface drops out of the Select and moves
                                ' on to the next entry.
                                If DType = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In Then
                                    If IFace Is Nothing Then IFace = ""
                                    If String.IsNullOrEmpty(IFace.Trim) Then
                                        Return True
                                    End If
                                Else
                                    Continue For
                                End If

                            Case Else
                                If s.Trim.ToLower.StartsWith("type: plug-in: ") = True Then
                                    'plugin
                                    Dim sVal As String = ""
                                    ' "type: plug-in: " is 15 characters, so Mid from position 16
                                    ' takes the rest. For example, "Type: Plug-In: Z-Wave" yields
                                    ' "Z-Wave", which must equal IFace ignoring case and
                                    ' surrounding spaces. DType is not checked on this path.
                                    sVal = Mid(s.Trim, 16)
                                    If String.IsNullOrEmpty(sVal.Trim) Then
                                        Continue For
                                    Else
                                        'ok this is a plug-in specified
                                        If IFace Is Nothing Then IFace = ""
                                        If String.IsNullOrEmpty(IFace.Trim) = False AndAlso IFace.Trim.ToLower = sVal.Trim.ToLower Then
                                            Return True
                                        Else
                                            Continue For
                                        End If

                                    End If
                                ElseIf s.Trim.ToLower.StartsWith("type: unused type=") Then
                                    ' "type: unused type=" is 18 characters, so Mid from position
                                    ' 19 gives the code. For example, "type: unused type=7"
                                    ' matches when DType converts to 7. Val returns 0 for text
                                    ' with no leading number, and only a failed conversion falls
                                    ' back to -1.
                                    Dim iVal As Integer = -1
                                    Try
                                        iVal = Convert.ToInt32(Val(Mid(s.Trim, 19).Trim))
                                    Catch ex As Exception
                                        iVal = -1
                                    End Try
                                    If Convert.ToInt32(DType) <> iVal Then Continue For

                                    'return this is a match
                                    Return True

                                ElseIf s.Trim.ToLower.StartsWith("type: undefined type=") Then
                                    ' "type: undefined type=" is 21 characters, so the code starts
                                    ' at position 22. The parsing and comparison follow the
                                    ' unused-type case above.
                                    Dim iVal As Integer = -1
                                    Try
                                        iVal = Convert.ToInt32(Val(Mid(s.Trim, 22).Trim))
                                    Catch ex As Exception
                                        iVal = -1
                                    End Try
                                    If Convert.ToInt32(DType) <> iVal Then Continue For

                                    'return this is a match
                                    Return True

                                Else
                                    ' A remaining entry is a plain device type string compared
                                    ' with Value, where "null" matches a blank Value.
                                    If Value Is Nothing Then Value = ""
                                    If s.Trim.ToLower = "null" AndAlso String.IsNullOrEmpty(Value.Trim) Then
                                        Return True

                                    ElseIf s.Trim.ToLower = Value.Trim.ToLower Then
                                        Return True

                                    Else
                                        Continue For
                                    End If
                                End If


                        End Select
                    End If
                Next
                Return False
            Catch ex As Exception
                Global_Utils.WriteMon("Error, MatchesSelector(" & "4-Device" & ")", ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try

        ElseIf Selector = eSelector.Selector3 AndAlso Which = D_or_E._Event Then
            ' Events have no category selector, so Selector3 never matches an event.
            Return False

        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Event Then
            'category : event
            Try
                ' For events, numeric entries are compared as integers with a numeric Value, and
                ' non-numeric entries other than "All" are skipped. Order matters: a blank or
                ' non-numeric Value returns False at the first numeric entry, before any later
                ' "All" is reached. For example, {"5","12"} with Value "12" fails on "5" and then
                ' matches on "12".
                If Selector_Data.colSelect4 Is Nothing Then Return False
                If Selector_Data.colSelect4.Count < 1 Then Return False
                If Selector_Data.colSelect4.Count = 1 Then
                    If Selector_Data.colSelect4.Item(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(Selector_Data.colSelect4.Item(0).Trim) Then Return False
                    If Selector_Data.colSelect4.Item(0).Trim.ToLower = "All".ToLower Then
                        Return True
                    End If
                End If
                For Each s As String In Selector_Data.colSelect4
                    If s Is Nothing Then

                    ElseIf String.IsNullOrEmpty(s.Trim) Then

                    ElseIf s.Trim.ToLower = "All".ToLower Then
                        Return True
                    ElseIf Not IsNumeric(s.Trim) Then
                    Else
                        If Value Is Nothing Then Return False
                        If String.IsNullOrEmpty(Value.Trim) Then Return False
                        If Not IsNumeric(Value.Trim) Then Return False
                        Try
                            If Convert.ToInt32(s.Trim) = Convert.ToInt32(Value.Trim) Then
                                Return True
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                Return False
            Catch ex As Exception
                Global_Utils.WriteMon("Error, MatchesSelector(" & "4-Event" & ")", ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End If

        Return False
    End Function
    ''' <summary>
    ''' Applies the four device selectors in order (location 1, location 2, categories, then type),
    ''' and the first one that fails returns False. GetSelector is called here only to confirm
    ''' selector data exists; each MatchesSelector call fetches it again from the cache. Null
    ''' location, interface and type strings on dv are set to empty strings as a side effect.
    ''' </summary>
    Friend Function MatchesSelectors(ByRef dv As Classes.DeviceClass, ByVal User As String) As Boolean
        If dv Is Nothing Then Return False
        Dim Selector_Data As clsSelectorData = Nothing
        Try
            Selector_Data = GetSelector(User, D_or_E._Device)
        Catch ex As Exception
            Selector_Data = Nothing
        End Try
        If Selector_Data Is Nothing Then Return False 'do nothing

        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""

        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        ' A Do Until whose body returns works as an If. When the test is False the body runs once
        ' and returns False; when it is True the loop is skipped.
        Do Until MatchesSelector(User, D_or_E._Device, eSelector.Selector1, dv.HSLocation) = True
            Return False
        Loop

        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        Do Until MatchesSelector(User, D_or_E._Device, eSelector.Selector2, dv.HSLocation2) = True
            Return False
        Loop
        Dim sCategories As String = ""
        ' Categories are joined with tabs because the Selector3 branch splits Value on tabs. With
        ' no categories the value is empty, which matches only a "Not Set" entry or an empty
        ' category list.
        Dim cats() As String = gCategories.GetCategoriesForDevice(dv.HSRef)
        If cats Is Nothing Then
            sCategories = ""
        Else
            sCategories = String.Join(vbTab, cats)
        End If
        Do Until MatchesSelector(User, D_or_E._Device, eSelector.Selector3, sCategories) = True
            Return False
        Loop
        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If dv.HSDevice_Type_String Is Nothing Then dv.HSDevice_Type_String = ""
        ' The device's numeric type is cast to the API enum so the Selector4 branch can compare it
        ' with the named API kinds and with numeric type codes.
        Do Until MatchesSelector(User, D_or_E._Device, eSelector.Selector4, dv.HSDevice_Type_String, dv.HSInterface, CType(dv.HSDeviceType.Device_Type, HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI)) = True
            Return False
        Loop

        Return True
    End Function
    ''' <summary>
    ''' Tests an event against the event selectors: list 1 against the event group name, list 2
    ''' against ev.sType, and list 4 as device references that the event's actions or triggers
    ''' touch. Lists 1 and 2 pass when null, empty or a lone null or "All" entry, but list 4 must
    ''' exist and match. The jumps to the labels leave each loop as soon as one entry matches.
    ''' </summary>
    Friend Function MatchesSelectors(ByRef ev As Classes.EventClass, ByVal User As String) As Boolean
        If ev Is Nothing Then Return False
        Dim Selector_Data As clsSelectorData = Nothing
        Try
            Selector_Data = GetSelector(User, D_or_E._Event)
        Catch ex As Exception
            Selector_Data = Nothing
        End Try
        If Selector_Data Is Nothing Then Return False 'do nothing

        Dim refx As Integer

        ' An event with no group is given the "Ungrouped" group, created if EventManager returns
        ' none, so the group name tests below always have a group. This changes the event itself.
        If ev.EvGroup Is Nothing Then
            Dim eg As Classes.EventGroup = Nothing
            Try
                eg = EventManager.GetEvGroup("Ungrouped")
            Catch ex As Exception
                eg = Nothing
            End Try
            If eg Is Nothing Then
                eg = New Classes.EventGroup
                eg.Group = "Ungrouped"
            End If
            EventManager.AddGroup(eg)
            ev.SetEvGroup = eg.Ref
        End If
        If ev.sType Is Nothing Then ev.sType = ""
        Dim sHTML As New Text.StringBuilder

        sHTML.Append("<div id='dyndialog'>" & vbNewLine)
        If Selector_Data.colSelect1 Is Nothing = False AndAlso Selector_Data.colSelect1.Count >= 1 Then
            ' A single null or "All" entry means no filter. Unlike MatchesSelector, a lone blank
            ' entry goes into the loop, matches nothing and rejects the event.
            If Selector_Data.colSelect1.Count = 1 AndAlso (Selector_Data.colSelect1.Item(0) Is Nothing OrElse Selector_Data.colSelect1.Item(0).Trim.ToLower = "All".ToLower) Then

            Else
                ' Entries are compared with the group name after trimming and ignoring case, and
                ' "null" matches a blank group name.
                For Each s As String In Selector_Data.colSelect1
                    If s Is Nothing Then
                    ElseIf String.IsNullOrEmpty(s.Trim) Then
                    ElseIf s.Trim.ToLower = ev.EvGroup.Group.Trim.ToLower Then

                        GoTo Select1Matched
                    ElseIf s.Trim.ToLower = "null" AndAlso String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then

                        GoTo Select1Matched
                    End If
                Next
                Return False

            End If
        End If
Select1Matched:
        If Selector_Data.colSelect2 Is Nothing = False AndAlso Selector_Data.colSelect2.Count >= 1 Then

            ' List 2 uses the same rules as list 1, but compares entries with the event's sType,
            ' which was set to empty above if null.
            If Selector_Data.colSelect2.Count = 1 AndAlso (Selector_Data.colSelect2.Item(0) Is Nothing OrElse Selector_Data.colSelect2.Item(0).Trim.ToLower = "All".ToLower) Then

            Else
                For Each s As String In Selector_Data.colSelect2
                    If s Is Nothing Then
                    ElseIf String.IsNullOrEmpty(s.Trim) Then
                    ElseIf s.Trim.ToLower = ev.sType.Trim.ToLower Then
                        GoTo Select2Matched
                    ElseIf s.Trim.ToLower = "null" AndAlso String.IsNullOrEmpty(ev.sType.Trim) Then
                        GoTo Select2Matched
                    End If
                Next
                Return False

            End If
        End If
Select2Matched:

        'this deals with selector 4
        Try
            ' A missing or empty list 4 rejects the event, unlike lists 1 and 2.
            If Selector_Data.colSelect4 Is Nothing Then Return False
            If Selector_Data.colSelect4.Count < 1 Then Return False
            If Selector_Data.colSelect4.Count = 1 Then
                If Selector_Data.colSelect4.Item(0) Is Nothing Then Return False
                If String.IsNullOrEmpty(Selector_Data.colSelect4.Item(0).Trim) Then Return False
                If Selector_Data.colSelect4.Item(0).Trim.ToLower = "All".ToLower Then
                    Return True
                End If
            End If
            For Each s As String In Selector_Data.colSelect4
                If s Is Nothing Then

                ElseIf String.IsNullOrEmpty(s.Trim) Then

                ElseIf s.Trim.ToLower = "All".ToLower Then
                    Return True
                ElseIf Not IsNumeric(s.Trim) Then

                Else
                    'if the event only has devices it can control then...
                    Try
                        ' Each numeric entry is a device reference, and the event matches if any
                        ' of its actions or triggers refers to that device.
                        refx = Convert.ToInt32(s.Trim)
                    Catch ex As Exception
                        Continue For
                    End Try

                    Dim bAdded As Boolean
                    If ev.Actions IsNot Nothing AndAlso ev.Actions.Count > 0 Then
                        bAdded = False
                        ' The first global-actions action stands for the group's GlobalActions,
                        ' which are checked once thanks to bAdded. Later global-actions entries go
                        ' to CheckAct4Device, which matches nothing for that action type.
                        For Each act As EvAct_BASE In ev.Actions.GetAll
                            'get a list of dev refs the event can modify due to actions

                            If act.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS And bAdded = False Then
                                bAdded = True
                                If ev.EvGroup IsNot Nothing Then
                                    If ev.EvGroup.GlobalActions IsNot Nothing Then
                                        If ev.EvGroup.GlobalActions.Count > 0 Then
                                            For Each act2 As EvAct_BASE In ev.EvGroup.GlobalActions.GetAll
                                                If CheckAct4Device(act2, refx) = True Then Return True
                                            Next

                                        End If
                                    End If
                                End If
                            Else
                                If CheckAct4Device(act, refx) = True Then Return True
                                Continue For
                            End If

                        Next
                    End If
                    ' Triggers are checked only when no action referred to the device. With no
                    ' triggers, the next list entry is tried.
                    If ev.Triggers Is Nothing Then Continue For
                    If ev.Triggers.Count <= 0 Then Continue For
                    bAdded = False
                    ' The first global-conditions trigger stands for the group's GlobalConditions,
                    ' which are checked once. Later ones go to CheckTrig4Device and match nothing.
                    For Each trig As EvTrig_BASE In ev.Triggers.GetAll

                        If trig.TriggerType = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS And bAdded = False Then
                            bAdded = True
                            If ev.EvGroup IsNot Nothing Then
                                If ev.EvGroup.GlobalConditions IsNot Nothing Then
                                    If ev.EvGroup.GlobalConditions.Count > 0 Then
                                        For Each trig2 As EvTrig_BASE In ev.EvGroup.GlobalConditions.GetAll
                                            If CheckTrig4Device(trig2, refx) = True Then Return True
                                        Next

                                    End If
                                End If
                            End If
                        Else
                            If CheckTrig4Device(trig, refx) = True Then Return True
                            Continue For
                        End If

                    Next
                End If
            Next
            Return False
        Catch ex As Exception
            Global_Utils.WriteMon("Error, MatchesSelector(" & "4-Event" & ")", ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reports whether one trigger refers to device dvRef. Only value-change and plug-in triggers
    ''' are examined; every other type, and any reference below 1, gives False. A failed cast is
    ''' caught and treated as no match.
    ''' </summary>
    Private Function CheckTrig4Device(ByRef Trig As EvTrig_BASE, ByVal dvRef As Integer) As Boolean
        If Trig Is Nothing Then Return False
        If dvRef < 1 Then Return False
        Select Case Trig.TriggerType
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                Dim etrig As EvTrig_DEVICE_VALUE = Nothing
                Try
                    etrig = CType(Trig, EvTrig_DEVICE_VALUE)
                Catch ex As Exception
                    etrig = Nothing
                End Try
                If etrig Is Nothing = False Then
                    If etrig.ev_trig_dvRef = dvRef Then
                        Return True
                    End If
                End If
            Case TRIGGER_TYPE.TYPE_PLUGIN
                Dim etrig As EvTrig_PLUGIN = Nothing
                Try
                    etrig = CType(Trig, EvTrig_PLUGIN)
                Catch ex As Exception
                    etrig = Nothing
                End Try
                If etrig Is Nothing = False Then
                    If etrig.TriggerReferencesDevice(dvRef) = True Then
                        Return True
                    End If
                End If
            Case Else

        End Select
        Return False
    End Function
    ''' <summary>
    ''' Reports whether one action refers to device dvRef. Device actions test their own list of
    ''' references, plug-in and remove-delayed-device actions are asked directly, and every other
    ''' type gives False.
    ''' </summary>
    Private Function CheckAct4Device(ByRef Act As EvAct_BASE, ByVal dvRef As Integer) As Boolean
        If Act Is Nothing Then Return False
        If dvRef < 1 Then Return False
        Select Case Act.Action_Type
            Case ACTION_TYPE.ACTION_DEVICE

                Dim eact As EvACT_DEVICE = Nothing
                Try
                    eact = CType(Act, EvACT_DEVICE)
                Catch ex As Exception
                    eact = Nothing
                End Try
                If eact Is Nothing = False Then
                    If eact.DVRefsContain(dvRef) = True Then
                        Return True
                    End If
                End If
            Case ACTION_TYPE.ACTION_PLUGIN
                Dim eact As EvACT_PLUGIN = Nothing
                Try
                    eact = CType(Act, EvACT_PLUGIN)
                Catch ex As Exception
                    eact = Nothing
                End Try
                If eact Is Nothing = False Then
                    If eact.ActionReferencesDevice(dvRef) = True Then
                        Return True
                    End If
                End If
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
                Dim eact As EvACT_REM_DEL_DEVICE = Nothing
                Try
                    eact = CType(Act, EvACT_REM_DEL_DEVICE)
                Catch ex As Exception
                    eact = Nothing
                End Try
                If eact Is Nothing = False Then
                    If eact.ReferencesDevice(dvRef) = True Then
                        Return True
                    End If
                End If
            Case Else

        End Select
        Return False
    End Function
#End Region

#Region "View Device and Sort Class"
    ''' <summary>
    ''' Serializable holder for a view's sort choice, column count and per-device display state,
    ''' stored in the outer store under DataKey. SDAdd and SDGet set LastAccessed, and the purge
    ''' pass reads it.
    ''' </summary>
    <System.Serializable()> Friend Class clsViewSortStateData
        ''' <summary>
        ''' Per-device state keyed "K" &amp; ref, the same key form as the outer store.
        ''' </summary>
        Private colViewDevs As New SortedList
        Friend DeviceSort As New pair
        Friend SortNameDisplay As String = ""
        Friend bSortASC As Boolean
        Friend NumCols As Integer = 8
        ''' <summary>
        ''' -1 means no key is assigned yet; SDAdd replaces any value below 1 with a generated key.
        ''' </summary>
        Friend DataKey As Integer = -1
        Friend LastAccessed As Date = System.DateTime.MinValue
        Public Sub New()
            DeviceSort.Name = ""
            DeviceSort.Value = ""
        End Sub
        ''' <summary>
        ''' An unknown ref is a no-op, and a null list is recreated empty.
        ''' </summary>
        Public Sub VDDRemove(ByVal ref As Integer)
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
                Exit Sub
            End If
            If colViewDevs.ContainsKey("K" & ref.ToString) = True Then
                Try
                    Dim SyncObject As Object = colViewDevs.SyncRoot
                    SyncLock SyncObject
                        colViewDevs.Remove("K" & ref.ToString)

                    End SyncLock


                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Replaces any existing state for VD.ref and ignores refs below 1. VD is a structure, so
        ''' the list keeps a boxed copy, and later changes to the caller's variable are not seen.
        ''' </summary>
        Public Sub VDDAdd(ByVal VD As ViewDeviceStateData)
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
            End If
            If VD.ref >= 1 Then
                Try
                    VDDRemove(VD.ref)

                Catch ex As Exception

                End Try
                Try
                    Dim SyncObject As Object = colViewDevs.SyncRoot
                    SyncLock SyncObject
                        colViewDevs.Add("K" & VD.ref.ToString, VD)

                    End SyncLock


                Catch ex As Exception
                End Try
            End If
        End Sub
        ''' <summary>
        ''' A null list is recreated empty instead of cleared.
        ''' </summary>
        Public Sub VDDClear()
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
                Exit Sub
            End If
            Try
                Dim SyncObject As Object = colViewDevs.SyncRoot
                SyncLock SyncObject
                    colViewDevs.Clear()

                End SyncLock


            Catch ex As Exception
            End Try
        End Sub
        Public Function VDDCount() As Integer
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
                Return 0
            Else
                Return colViewDevs.Count
            End If
        End Function
        ''' <summary>
        ''' A miss returns a default structure with ref 0 rather than a null, because the return
        ''' type is a value type.
        ''' </summary>
        Public Function VDDGet(ByVal ref As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
                Return Nothing
            End If
            If colViewDevs.ContainsKey("K" & ref.ToString) = False Then
                Return Nothing
            End If
            Return CType(colViewDevs.Item("K" & ref.ToString), ViewDeviceStateData)
        End Function

        ''' <summary>
        ''' Index follows key order, which is string order, so "K10" comes before "K2". An index out
        ''' of range returns the default structure.
        ''' </summary>
        Public Function VDDGetByIndex(ByVal Index As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then
                colViewDevs = New SortedList
                Return Nothing
            End If
            Try
                Return CType(colViewDevs.GetByIndex(Index), ViewDeviceStateData)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        <System.Serializable()> Friend Structure ViewDeviceStateData
            Friend ref As Integer
            Friend Value As Double
            Friend sString As String
            Friend Last As Date
            Friend InvalidValue As Boolean
        End Structure
        <System.Serializable()> Friend Structure pair
            Public Name As String
            Public Value As String
        End Structure
    End Class
#End Region


    ''' <summary>
    ''' Serializable per-user selector lists, written by Save and read back by GetSelector. Each
    ''' list holds the values allowed for one selector; MatchesSelector and MatchesSelectors apply
    ''' the matching rules.
    ''' </summary>
    <System.Serializable()> Friend Class clsSelectorData
        ''' <summary>
        ''' Stored trimmed and lowercased, the same form used as the cache key and in the file name.
        ''' </summary>
        Private mvarUser As String = ""

        'Defines the selectors.  We add/remove/modify the device maniuplations by changing the appropriate list 
        '   containers to add/remove/modify devices to be shown or leave un modified.
        Friend colSelect1 As List(Of String)  'location1 
        Friend colSelect2 As List(Of String)  'location2 
        Friend colSelect3 As List(Of String)  'categories
        Friend colSelect4 As List(Of String)  'HSDevice_Type_String

        ''' <summary>
        ''' Throws on a null or blank user, which is why GetSelector rejects such users before
        ''' constructing. All four lists start empty, and an empty list matches nothing for lists 1,
        ''' 2 and 4.
        ''' </summary>
        Public Sub New(ByVal User As String)
            If User Is Nothing Then Throw New Exception("Error, you must provide a user ID string when creating an instance of this class.")
            If String.IsNullOrEmpty(User.Trim) Then Throw New Exception("Error, the user ID supplied when creating an instance of this class cannot be empty or null.")
            mvarUser = User.Trim.ToLower

            colSelect1 = New List(Of String)
            colSelect2 = New List(Of String)
            colSelect3 = New List(Of String)
            colSelect4 = New List(Of String)
        End Sub
        ''' <summary>
        ''' Resets lists 1, 2 and 4 to a single "All" entry each, the form that matches everything.
        ''' List 3 is not touched; when empty it already lets every device through.
        ''' </summary>
        Public Sub SetToAll()
            If colSelect1 Is Nothing = True Then colSelect1 = New List(Of String)
            If colSelect2 Is Nothing = True Then colSelect2 = New List(Of String)
            If colSelect4 Is Nothing = True Then colSelect4 = New List(Of String)

            colSelect1.Clear()
            colSelect2.Clear()
            colSelect4.Clear()

            colSelect1.Add("All")
            colSelect2.Add("All")
            colSelect4.Add("All")
        End Sub

        ''' <summary>
        ''' Adds sText unless an entry equal to it after trimming and lowercasing is already
        ''' present. The text is stored as given, untrimmed, and null is ignored.
        ''' </summary>
        Public Sub Select1AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect1 Is Nothing = True Then colSelect1 = New List(Of String)
            Dim bIsThere As Boolean = False
            For Each c As String In colSelect1
                If c.Trim.ToLower = sText.Trim.ToLower Then
                    bIsThere = True
                    Exit For
                End If
            Next
            If bIsThere = False Then colSelect1.Add(sText)
        End Sub
        ''' <summary>
        ''' Same duplicate check as Select1AddIfMissing, for list 2.
        ''' </summary>
        Public Sub Select2AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect2 Is Nothing = True Then colSelect2 = New List(Of String)
            Dim bIsThere As Boolean = False
            For Each c As String In colSelect2
                If c.Trim.ToLower = sText.Trim.ToLower Then
                    bIsThere = True
                    Exit For
                End If
            Next
            If bIsThere = False Then colSelect2.Add(sText)
        End Sub

        ''' <summary>
        ''' Same duplicate check as Select1AddIfMissing, for list 4.
        ''' </summary>
        Public Sub Select4AddIfMissing(ByVal sText As String)
            If sText Is Nothing Then Exit Sub
            If colSelect4 Is Nothing = True Then colSelect4 = New List(Of String)
            Dim bIsThere As Boolean = False
            For Each c As String In colSelect4
                If c.Trim.ToLower = sText.Trim.ToLower Then
                    bIsThere = True
                    Exit For
                End If
            Next
            If bIsThere = False Then colSelect4.Add(sText)
        End Sub

#Region "Validated Data Entry"
        Public ReadOnly Property User() As String
            Get
                Return mvarUser
            End Get
        End Property
        ''' <summary>
        ''' The getter returns a copy, so editing that array does not change the list. The setter
        ''' replaces the contents and drops null and blank strings. A null or empty array leaves an
        ''' empty list, which matches nothing.
        ''' </summary>
        Public Property Select1() As String()
            Get
                If colSelect1 Is Nothing = True Then colSelect1 = New List(Of String)

                Return colSelect1.ToArray
            End Get
            Set(ByVal value As String())
                If value Is Nothing Then colSelect1 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect1 = New List(Of String) : Exit Property
                If colSelect1 Is Nothing = True Then colSelect1 = New List(Of String)
                colSelect1.Clear()
                For Each s As String In value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            colSelect1.Add(s)
                        End If
                    End If
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same copy rules as Select1, for list 2.
        ''' </summary>
        Public Property Select2() As String()
            Get
                If colSelect2 Is Nothing = True Then colSelect2 = New List(Of String)

                Return colSelect2.ToArray
            End Get
            Set(ByVal value As String())
                If value Is Nothing Then colSelect2 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect2 = New List(Of String) : Exit Property
                If colSelect2 Is Nothing = True Then colSelect2 = New List(Of String)
                colSelect2.Clear()
                For Each s As String In value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            colSelect2.Add(s)
                        End If
                    End If
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same copy rules as Select1, but here an empty result means no category filter rather
        ''' than no match.
        ''' </summary>
        Public Property Select3() As String()
            Get
                If colSelect3 Is Nothing = True Then colSelect3 = New List(Of String)

                Return colSelect3.ToArray
            End Get
            Set(ByVal value As String())
                If value Is Nothing Then colSelect3 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect3 = New List(Of String) : Exit Property
                If colSelect3 Is Nothing = True Then colSelect3 = New List(Of String)
                colSelect3.Clear()
                For Each s As String In value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            colSelect3.Add(s)
                        End If
                    End If
                Next
            End Set
        End Property
        ''' <summary>
        ''' Same copy rules as Select1, for list 4, where an empty list rejects every device and
        ''' event.
        ''' </summary>
        Public Property Select4() As String()
            Get
                If colSelect4 Is Nothing = True Then colSelect4 = New List(Of String)

                Return colSelect4.ToArray
            End Get
            Set(ByVal value As String())
                If value Is Nothing Then colSelect4 = New List(Of String) : Exit Property
                If value.Length < 1 Then colSelect4 = New List(Of String) : Exit Property
                If colSelect4 Is Nothing = True Then colSelect4 = New List(Of String)
                colSelect4.Clear()
                For Each s As String In value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            colSelect4.Add(s)
                        End If
                    End If
                Next
            End Set
        End Property
#End Region
    End Class


    ''' <summary>
    ''' Values start at 1, so 0 is undefined and fails the IsDefined checks.
    ''' </summary>
    Friend Enum D_or_E
        _Device = 1
        _Event = 2
    End Enum
    ''' <summary>
    ''' Selector3 applies only to devices; for events MatchesSelector always returns False for it.
    ''' </summary>
    Friend Enum eSelector
        Selector1 = 1
        Selector2 = 2
        Selector3 = 3
        Selector4 = 4
    End Enum
End Class
