' Keeps an INI file in memory as nested ordered dictionaries, reads it with ReadINI and writes the
' whole file back after each change. Setting INIFile sets the path and calls ReadINI, and this
' must happen before any other call. Parsed dictionaries are cached in shared lists keyed by path,
' together with the file's last write time, so instances pointing at an unchanged file reuse the
' same dictionary objects. GetFile and GetSection read the dictionaries. WriteFile, DeleteSetting
' and ClearSection change them and then call SaveSettings, which rebuilds the text and records the
' new write time. All instances lock on one shared object.
Imports System.IO
Imports System.Text

Public Class CiniFile

    'This class enables you to deal with ini files i.e. C:\windows\win.ini      
    'It will create an ini file if it does not already exist, when you write to it.

    Dim AllSections As Specialized.OrderedDictionary
    ''' <summary>
    ''' Maps each lower-case section name to an OrderedDictionary keyed by the lower-cased, trimmed
    ''' setting name. Each value holds the name as written, a Chr(2) separator and the raw value,
    ''' e.g. "Port = 80" is stored under "port" as "Port " &amp; Chr(2) &amp; " 80".
    ''' </summary>
    Dim AllSectionsKeyPairs As Specialized.OrderedDictionary
    ''' <summary>
    ''' Shared by every instance, so file and cache work is serialized across all instances of this
    ''' class.
    ''' </summary>
    Shared ReadOnly SettingsLock As New Object
    ''' <summary>
    ''' This list and the two below are keyed by the same path and hold the parsed key maps, the
    ''' section maps and the last write times. ReadINI reuses a parse only while the file's write
    ''' time still matches.
    ''' </summary>
    Private Shared INIFiles As New SortedList
    Private Shared INISections As New SortedList
    Private Shared INIFileDates As New SortedList
    Public Sub New()
    End Sub
    'doesnt hang on to a file link;
    Private strInI As String = ""
    Dim iniFilePath As String
    ' <Param Name="INIPath">The path to the iniFile.
    '  The file does not have to exist. It will be created if needed.</Param>
    Public Property INIFile() As String
        Get
            Return strInI
        End Get
        Set
            ' Setting the path reloads at once, so the dictionaries always follow the last path
            ' assigned.
            strInI = FixPath(Value)
            ReadINI()
        End Set
    End Property

    ''' <summary>
    ''' Loads the file into the two dictionaries, either from the shared cache or by parsing. A
    ''' cache hit needs a recorded write time equal to the file's current one and a cached key map.
    ''' If the file has vanished, its cache entries are dropped and the dictionaries end up empty.
    ''' </summary>
    Public Sub ReadINI()
        Dim sLine, CurrentSection As String
        CurrentSection = ""
        iniFilePath = strInI
        SyncLock SettingsLock
        If INIFileDates.ContainsKey(INIFile) Then
            If Not IO.File.Exists(INIFile) Then
                INIFileDates.Remove(INIFile)
                INIFiles.Remove(INIFile)
            Else
                If IO.File.GetLastWriteTime(INIFile) = CType(INIFileDates(INIFile), Date) Then
                    If INIFiles.ContainsKey(INIFile) Then
                        ' The cached dictionaries are taken by reference, so edits made through
                        ' this instance also change what other instances on the same path see.
                        AllSectionsKeyPairs = CType(INIFiles(INIFile), Specialized.OrderedDictionary)
                        AllSections = CType(INISections(INIFile), Specialized.OrderedDictionary)
                        Exit Sub
                    End If
                End If
            End If
        End If
        End SyncLock
        ' Fresh, empty maps are made before the existence check, so a missing file reads as having
        ' no sections.
        AllSectionsKeyPairs = New Specialized.OrderedDictionary
        AllSections = New Specialized.OrderedDictionary
        If Not IO.File.Exists(strInI) Then
            Exit Sub
        End If
        Try
            SyncLock SettingsLock
                Dim sRead As String
                Dim iterations As Integer = 0
                While True
                    Try
                        ' If opening fails, the read is retried up to 100 times, 50 ms apart
                        ' (about 5 seconds). After that it gives up, leaving empty dictionaries
                        ' and no cache entry.
                        Dim FileStram As New FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim MySW As New StreamReader(FileStram)
                        sRead = MySW.ReadToEnd
                        MySW.Close()
                        FileStram.Close()
                        Exit While
                    Catch ex As Exception
                        Threading.Thread.Sleep(50)
                        iterations += 1
                        If iterations >= 100 Then Exit Sub
                    End Try
                End While
                If sRead <> "" Then
                    'OK we now have an ini file in a string, now I will read it into my storage array;
                    Dim arrLine() As String = sRead.Split(vbCrLf.ToCharArray)
                    For i = 0 To arrLine.Count - 1
                        'For each thing in file if its a section put it in section array;
                        sLine = arrLine(i)
                        ' A repeated section header continues the section already seen, and its
                        ' entries are added to that section's key map.
                        If sLine.StartsWith("[") And sLine.EndsWith("]") Then
                            ' The text between "[" and the first "]" is trimmed. For "[ Main ]",
                            ' IndexOf gives 7, Substring(1, 6) is " Main " and Trim gives "Main".
                            CurrentSection = sLine.Substring(1, sLine.IndexOf("]") - 1).Trim
                            ' The first spelling seen keeps the section's display name. A repeated
                            ' header only switches CurrentSection back to that section.
                            If Not AllSections.Contains(CurrentSection.ToLower) Then AllSections.Add(CurrentSection.ToLower, CurrentSection)
                            'section closed (or up to a comment)
                        ElseIf sLine.StartsWith(";") Or sLine.StartsWith("'") Or sLine.StartsWith("#") Then
                        ElseIf CurrentSection = "" Then
                            'dont care about blanks;
                        ElseIf sLine <> "" Then
                            'a normal line i.e. has an =
                            Dim EqPos As Integer = sLine.IndexOf("=")
                            ' Lines with no "=" or starting with "=" are ignored. Only the first
                            ' "=" splits, so "a=b=c" gives key "a" and value "b=c".
                            If EqPos > 0 Then
                                Dim sectionKeys As Specialized.OrderedDictionary
                                If AllSectionsKeyPairs.Contains(CurrentSection.ToLower) Then
                                    sectionKeys = CType(AllSectionsKeyPairs(CurrentSection.ToLower), Specialized.OrderedDictionary)
                                Else
                                    sectionKeys = New Specialized.OrderedDictionary
                                    Try
                                        AllSectionsKeyPairs.Add(CurrentSection.ToLower, sectionKeys)
                                    Catch ex As Exception
                                    End Try
                                End If
                                Try
                                    ' A duplicate key makes Add throw and the error is swallowed,
                                    ' so the first occurrence in the file wins.
                                    sectionKeys.Add(sLine.Substring(0, EqPos).ToLower.Trim, sLine.Substring(0, EqPos) & Chr(2) & sLine.Substring(EqPos + 1))
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End If
                ' Old cache entries are removed first because SortedList.Add throws on an existing
                ' key.
                If INIFiles.ContainsKey(INIFile) Then
                    Try
                        INIFiles.Remove(INIFile)
                    Catch ex As Exception
                    End Try
                End If
                If INISections.ContainsKey(INIFile) Then
                    Try
                        INISections.Remove(INIFile)
                    Catch ex As Exception
                    End Try
                End If
                Try
                    INIFiles.Add(INIFile, AllSectionsKeyPairs)
                    INISections.Add(INIFile, AllSections)
                Catch ex As Exception
                    ' If either Add fails, both caches are replaced with empty lists. This drops
                    ' every cached file, so the two lists never disagree.
                    INIFiles = New SortedList
                    INISections = New SortedList
                End Try
                Try
                    ' The write time is read after parsing. ReadINI's cache test compares against
                    ' this stored value.
                    Dim DateChange As DateTime = IO.File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, DateChange)
                Catch Ex As Exception
                End Try
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns one setting's value, matching the key case-insensitively and trimmed, and the
    ''' section name lower-cased only. The value is trimmed, and if it is wrapped in double quotes
    ''' all leading and trailing quote characters are removed, so "\"abc\"" gives abc. A missing
    ''' section or key, or any error, gives "".
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        Dim sReturn As String = ""
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    Dim sectionKeys As Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs(sectionName.ToLower()), Specialized.OrderedDictionary)
                    Dim arrStr() As String
                    Try
                        Dim sVal As String = CType(sectionKeys(settingName.ToLower.Trim), String)
                        If Not sVal Is Nothing Then
                            ' The stored text splits at Chr(2) into the name as written and the
                            ' raw value, which is at index 1.
                            arrStr = sVal.Split(Chr(2))
                            If Not arrStr Is Nothing Then
                                sReturn = arrStr(1).Trim()
                                If sReturn.StartsWith("""") And sReturn.EndsWith("""") Then
                                    sReturn = sReturn.TrimStart(CType("""", Char))
                                    sReturn = sReturn.TrimEnd(CType("""", Char))
                                End If
                                Return sReturn
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return ""

    End Function

    ''' <summary>
    ''' Returns each setting of a section as "name=value" in stored order, with name and value
    ''' exactly as read, spaces and quotes kept. An unknown section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        Dim arrSectionSettings As New ArrayList
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    Dim sectionKeys As Specialized.OrderedDictionary
                    sectionKeys = DirectCast(AllSectionsKeyPairs(sectionName.ToLower()), Specialized.OrderedDictionary)
                    Dim arrStr() As String
                    Try
                        Dim myENt As DictionaryEntry
                        Dim AA As Collections.IDictionaryEnumerator = sectionKeys.GetEnumerator()
                        While AA.MoveNext
                            myENt = CType(AA.Current, DictionaryEntry)
                            Dim sVal As String = CType(myENt.Value, String)
                            If Not sVal Is Nothing Then
                                arrStr = sVal.Split(Chr(2))
                                arrSectionSettings.Add(arrStr(0) & "=" & arrStr(1))
                            End If
                        End While
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return CType(arrSectionSettings.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Adds, updates or removes one setting, then always rewrites the file. An empty value removes
    ''' an existing key and is ignored for a new one. A new key in an unknown section creates that
    ''' section at the end, using the trimmed section name as written for its header.
    ''' </summary>
    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        'doesnt hang on to a file link.
        Dim sectionKeys As Specialized.OrderedDictionary

        ' An unknown section gets a detached map, which is attached below only when a value is
        ' actually added.
        sectionKeys = New Specialized.OrderedDictionary
        If AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
            sectionKeys = DirectCast(AllSectionsKeyPairs(sectionName.ToLower.Trim), Specialized.OrderedDictionary)
        End If
        Try
            SyncLock SettingsLock
                Dim sVal As String = CType(sectionKeys(settingName.ToLower.Trim), String)
                If Not sVal Is Nothing Then
                    'item existed in dictionary
                    If settingValue = "" Then
                        sectionKeys.Remove(settingName.ToLower.Trim)
                    Else
                        'update
                        sectionKeys(settingName.ToLower.Trim) = settingName & Chr(2) & settingValue
                    End If
                ElseIf settingValue <> "" Then 'new item and not nothing
                    sVal = settingName & Chr(2) & settingValue
                    sectionKeys.Add(settingName.ToLower.Trim, sVal)
                    If AllSections.Contains((sectionName.ToLower.Trim)) = False Then
                        AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                        AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, sectionKeys)
                    Else
                        ' Covers a section that has a header but no entries, e.g. "[Empty]" read
                        ' from the file has a name entry but no key map.
                        If AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) = False Then
                            AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, sectionKeys)
                        End If
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
        ' The file is saved even when nothing changed, e.g. when an empty value is given for a key
        ' that does not exist.
        SaveSettings()

    End Sub
    Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        ' Nothing compares equal to "" in VB string comparison, so WriteFile takes its empty-value
        ' path.
        WriteFile(sectionName, settingName, Nothing)
    End Sub


    ''' <summary>
    ''' Removes one setting and saves only if it was present. Nothing is written for an unknown
    ''' section or key.
    ''' </summary>
    Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    Dim sectionKeys As Specialized.OrderedDictionary = DirectCast(AllSectionsKeyPairs(sectionName.ToLower), Specialized.OrderedDictionary)
                    If sectionKeys.Contains(settingName.ToLower) Then
                        sectionKeys.Remove(settingName.Trim.ToLower)
                        SaveSettings()
                    End If
                End If
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Drops the whole section, header and entries, then rewrites the file. An unknown section
    ''' still causes a rewrite.
    ''' </summary>
    Public Sub ClearSection(ByRef sectionName As String)
        'doesnt hang on to a file link.
        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                    AllSectionsKeyPairs.Remove(sectionName.ToLower)
                End If
                If AllSections.Contains(sectionName.ToLower) Then
                    AllSections.Remove(sectionName.ToLower)
                End If
            End SyncLock
            SaveSettings()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the entire file from the dictionaries: each header in AllSections order, followed
    ''' by that section's "name=value" lines. Comments, blank lines, lines before the first section
    ''' and lines without "=" are not kept. A section without a key map is written as a bare header.
    ''' </summary>
    Private Sub SaveSettings()
        Dim sectionName As String = ""

        Dim DataToPutINIFile As New StringBuilder
        Dim ArrStr As String()
        Try
            SyncLock SettingsLock
                Dim myENt As DictionaryEntry
                Dim AA As Collections.IDictionaryEnumerator = AllSections.GetEnumerator()
                While AA.MoveNext
                    myENt = CType(AA.Current, DictionaryEntry)
                    sectionName = CType(myENt.Value, String)
                    DataToPutINIFile.Append("[" & sectionName & "]" & vbCrLf)
                    sectionName = sectionName.ToLower
                    If AllSectionsKeyPairs.Contains(sectionName) Then
                        Dim SectionItems As Specialized.OrderedDictionary
                        SectionItems = CType(AllSectionsKeyPairs(sectionName), Specialized.OrderedDictionary)
                        Dim AA1 As Collections.IDictionaryEnumerator = SectionItems.GetEnumerator()
                        While AA1.MoveNext
                            Dim myENt1 As DictionaryEntry = CType(AA1.Current, DictionaryEntry)
                            Dim sVal As String = CType(myENt1.Value, String)
                            If Not sVal Is Nothing Then
                                If sVal <> "" Then
                                    ArrStr = sVal.Split(Chr(2))
                                    ' The value is written exactly as stored, so surrounding
                                    ' spaces and quotes read from the file survive a round trip.
                                    DataToPutINIFile.Append(ArrStr(0) & "=" & ArrStr(1) & vbCrLf)
                                End If
                            End If
                        End While 'end of a sections entries
                    End If
                End While 'end of sections
                Dim iterations As Integer = 0

                ' Makes up to 100 attempts, 50 ms apart. If every attempt fails, the file is left
                ' as it was, but the write time is still recorded below.
                While True
                    Try
                        File.WriteAllText(strInI, DataToPutINIFile.ToString)
                        Exit While
                    Catch ex As Exception
                        Threading.Thread.Sleep(50)
                        iterations += 1
                        If iterations >= 100 Then Exit While
                    End Try
                End While

                Try
                    ' Recording the new write time makes the next ReadINI on this path a cache
                    ' hit, so it reuses the already-updated dictionaries instead of parsing again.
                    Dim DateChange As DateTime = IO.File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, DateChange)
                Catch Ex As Exception
                End Try

            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

End Class
