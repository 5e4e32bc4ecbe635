' Helpers for an updater. They fetch an updates control file and individual part files through the
' hs object, read and write local files with the legacy VB file functions, extract zip archives
' with SharpZipLib, build download URLs and compare dotted version strings. UpdatesFileLines and
' LastUpdatesFileLines hold the current and previous control file lines, and NeedNewNotices and
' NeedNewDescriptions compare fields of their first lines. hs must be assigned before either
' server-download function is called. Most helpers that write files return "" on success and an
' error message otherwise, but the one-argument GetFile returns the file's contents, or "" on
' failure.
Imports System.Net
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports System.Security.Cryptography


Public Module Module1

    ''' <summary>
    ''' Used by GetFile(save_path, fname) and GetUpdatesFile for logging, INI lookup and the HTTP
    ''' fetch, so it must be set before either of them runs.
    ''' </summary>
    Public hs As Scheduler.hsapplication

    ''' <summary>
    ''' Lines of the current control file; Nothing means not loaded, which makes both NeedNew
    ''' functions return True.
    ''' </summary>
    Public UpdatesFileLines() As String
    Public LastUpdatesFileLines() As String

    ''' <summary>
    ''' Field positions in the comma-separated first control line; NeedNewNotices compares field 3
    ''' (UPDATE_NOTICES) and NeedNewDescriptions compares field 4 (UPDATE_ICONS).
    ''' </summary>
    Public Const UPDATE_NAME As Short = 0
    Public Const UPDATE_UPDATER_VERSION As Short = 1
    Public Const UPDATE_SERIAL_NUMBER As Short = 2
    Public Const UPDATE_NOTICES As Short = 3
    Public Const UPDATE_ICONS As Short = 4

    Public Const PART_NAME As Short = 0
    Public Const PART_FNAME As Short = 1
    Public Const PART_PATH As Short = 2
    Public Const PART_VER As Short = 3
    Public Const PART_PRODUCT As Short = 4
    Public Const PART_SOURCE As Short = 5
    Public Const PART_FTP_HOST As Short = 6
    Public Const PART_FTP_PATH As Short = 7
    Public Const PART_FTP_FILE As Short = 8
    Public Const PART_TYPE As Short = 9
    Public Const PART_FEE As Short = 10
    Public Const PART_PROVIDER As Short = 11
    Public Const PART_REGSTRING As Short = 12
    Public Const PART_ICON As Short = 13
    Public Const PART_INFOFILE As Short = 14
    Public Const PART_SKU As Short = 15
    Public Const PART_MORE_INFO As Short = 16


    ''' <summary>
    ''' Values are distinct powers of two, so several products can be OR-ed into one mask and tested
    ''' with And.
    ''' </summary>
    Public Const PROD_STANDARD As Integer = 1
    Public Const PROD_PROSW As Integer = 2
    Public Const PROD_PROHW As Integer = 4
    Public Const PROD_HOMETROLLER As Integer = 8


    Public Const PART_TYPE_EXE As String = "1"
    Public Const PART_TYPE_INSTALLER As String = "2"
    Public Const PART_TYPE_SCRIPT As String = "3"
    Public Const PART_TYPE_PLUGIN As String = "4"
    Public Const PART_TYPE_OTHER As String = "5"

    Public ScriptOther As Boolean = False
    Public SomethingElse As Boolean = False

    Public DownLoading As Boolean = False
    Public DownLoadingNext As Boolean = False

    ' parse the script version file if it exists and return the version number for the given script
    Public Function GetScriptsVersion(ByVal gExePath As String, ByVal sName As String) As String
        Dim data As String = ""
        Dim slines() As String
        Dim lines() As String

        ' Any runtime error just moves on to the next statement, so a bad file ends the function
        ' with "" rather than an exception.
        On Error Resume Next

        ' A missing or zero-length version file comes back from GetFile as "", which means no
        ' script has a recorded version.
        data = GetFile(gExePath & "\updates2\ScriptVersions.txt")
        If data = "" Then
            Return ""
        End If

        lines = Split(data, vbCrLf)

        ' The first line whose name part equals sName exactly, case-sensitive, wins; blank lines
        ' and lines without "||" are skipped.
        For i As Short = 0 To UBound(lines)

            If lines(i).Trim = "" Then

            ElseIf InStr(lines(i), "||") > 0 Then
                ' Each line has the form name||version, so "MyScript||1.2" with sName "MyScript"
                ' returns "1.2". Only the whole line is trimmed, so a space before "||" stops a
                ' match, and any segments after the second are ignored.
                slines = Split(lines(i).Trim, "||")
                If slines(0) = sName Then
                    Return slines(1)
                End If
            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Returns False only when both control files are loaded and the trimmed fifth comma field
    ''' (index 4) of their first lines is equal, for example "a,b,c,n1,d1" against "a,b,c,n1,d2"
    ''' gives True. A missing field, an empty array or any exception also yields True.
    ''' </summary>
    Public Function NeedNewDescriptions() As Boolean

        If UpdatesFileLines Is Nothing Or LastUpdatesFileLines Is Nothing Then
            NeedNewDescriptions = True
            Exit Function
        End If

        Try
            Dim vData As String() = Split(LastUpdatesFileLines(0), ",")
            Dim mData As String() = Split(UpdatesFileLines(0), ",")

            If UBound(vData) < 4 Or UBound(mData) < 4 Then
                NeedNewDescriptions = True
            Else
                If mData(4).Trim = vData(4).Trim Then
                    NeedNewDescriptions = False
                Else
                    NeedNewDescriptions = True
                End If
            End If
        Catch ex As Exception
            NeedNewDescriptions = True
        End Try


    End Function


    ''' <summary>
    ''' Same logic as NeedNewDescriptions but on the fourth field (index 3, UPDATE_NOTICES), so
    ''' notices are refetched whenever that field changes or cannot be compared.
    ''' </summary>
    Public Function NeedNewNotices() As Boolean

        If UpdatesFileLines Is Nothing Or LastUpdatesFileLines Is Nothing Then
            NeedNewNotices = True
            Exit Function
        End If

        Try
            Dim vData As String() = Split(LastUpdatesFileLines(0), ",")
            Dim mData As String() = Split(UpdatesFileLines(0), ",")

            If UBound(vData) < 3 Or UBound(mData) < 3 Then
                NeedNewNotices = True
            Else
                If mData(3).Trim = vData(3).Trim Then
                    NeedNewNotices = False
                Else
                    NeedNewNotices = True
                End If
            End If
        Catch ex As Exception
            NeedNewNotices = True
        End Try


    End Function

    ''' <summary>
    ''' Reads a whole file into a string. It returns "" when the file is missing, is empty or cannot
    ''' be read, so callers cannot tell an empty file from a failure.
    ''' </summary>
    Public Function GetFile(ByVal fname As String) As String
        Dim FSize As Integer
        Dim FN As Integer
        Dim data As String = ""

        On Error Resume Next

        ' FileLen raises on a missing file; with Resume Next the error only shows up in Err, which
        ' is checked right after.
        FSize = FileLen(fname)

        If Err.Number <> 0 Then
            Return ""
        End If

        If FSize = 0 Then Return ""


        FN = FreeFile()
        FileOpen(FN, fname, OpenMode.Binary, OpenAccess.Read)

        FSize = LOF(FN)
        ' The string is pre-sized to the file length because Binary-mode FileGet fills exactly as
        ' many characters as the string already holds.
        data = Space(FSize)

        FileGet(FN, data)
        ' Err still reflects any failure from FileOpen or FileGet, so a partial read is discarded
        ' rather than returned.
        If Err.Number <> 0 Then data = ""
        FileClose(FN)

        Return data

    End Function
    ''' <summary>
    ''' Copies a stream to a byte array in chunks until Read returns 0. The VB declaration
    ''' bytes(4096) gives 4097 elements, and bytes.Length covers all of them.
    ''' </summary>
    Public Function ReadStream(ByVal receiveStream As Stream) As Byte()
        Dim bytes(4096) As Byte
        Dim numBytesRead As Integer
        Dim ms As New MemoryStream

        Do
            numBytesRead = receiveStream.Read(bytes, 0, bytes.Length)
            If numBytesRead <= 0 Then Exit Do
            ms.Write(bytes, 0, numBytesRead)
        Loop
        Dim rtrn As Byte() = ms.ToArray()
        Return rtrn
    End Function

    Public Function GetFileVersion(ByVal fname As String) As String

        If fname = "" Then
            Return ""
        End If
        Try
            Dim versionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fname)
            Return versionInfo.FileMajorPart & "." & versionInfo.FileMinorPart & "." & versionInfo.FileBuildPart & "." & versionInfo.FilePrivatePart
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function GetFile(ByVal save_path As String, ByVal fname As String) As String
        Dim wc As New WebClient()
        Dim localfile As String = ""
        Dim data As String = ""

        hs.WriteLog("Updater", "Downloading file: " & fname & " ...")

        hs.SetRemoteTimeout(180)
        data = hs.GetURL(hs.GetINISetting("Settings", "updatesserver", "homeseer.com"), "/updates2/" & fname, False, 80, False)

        ' An empty response counts as a failure and nothing is written to disk.
        If data = "" Then
            GetFile = "Unable to access server"
            Exit Function
        End If

        localfile = SaveToFile(save_path & "\updates2\zips\" & fname, data)

        GetFile = localfile

    End Function

    Public Function FixMessage(ByVal mess As String) As String
        ' Doubles each backslash, so "C:\a" becomes "C:\\a".
        FixMessage = Replace(mess, "\", "\\")
    End Function

    ''' <summary>
    ''' Downloads updater.txt into save_path. It returns "" on success; otherwise it returns the
    ''' exception text, "Unable to access server", the server's own ERROR reply, or a delete or save
    ''' error. The fetch happens before the old file is deleted, so a failed download leaves the
    ''' previous updater.txt in place.
    ''' </summary>
    Public Function GetUpdatesFile(ByVal save_path As String) As String
        Dim wc As New WebClient()
        Dim data As String = ""
        Dim localfile As String = ""
        Dim from_server As String = ""

        hs._s74jbkup2()

        hs.WriteLog("Updater", "Retrieving updates control file...")

        Try
            from_server = hs.GetURL(hs.GetINISetting("Settings", "updatesserver", "homeseer.com"), "/updates2/updater.txt", False, 80, False)
        Catch ex As Exception
            GetUpdatesFile = ex.Message
            Exit Function
        End Try

        If from_server = "" Then
            GetUpdatesFile = "Unable to access server"
            Exit Function
        End If

        ' A reply that begins with "ERROR" is passed back to the caller as the result and is not
        ' saved.
        If Left(from_server, 5) = "ERROR" Then
            GetUpdatesFile = from_server
            Exit Function
        End If

        data = from_server

        ' The read-only attribute is cleared first, because File.Delete throws on a read-only
        ' file.
        If My.Computer.FileSystem.FileExists(save_path & "\updater.txt") Then
            Try
                File.SetAttributes(save_path & "\updater.txt", FileAttributes.Normal)
                File.Delete(save_path & "\updater.txt")
            Catch ex As Exception
                GetUpdatesFile = "Error deleting file: " & ex.Message
                Exit Function
            End Try
        End If

        ' Appends CRLF when missing, so the saved file always ends with a line break.
        If Right(data, 2) <> vbCrLf Then
            data &= Chr(13) & Chr(10)
        End If

        localfile = SaveToFile(save_path & "\updater.txt", data)

        GetUpdatesFile = localfile
    End Function
    ''' <summary>
    ''' Writes a string to a file in Binary mode. It returns "" on success or the exception message.
    ''' </summary>
    Public Function SaveToFile(ByVal fname As String, ByVal data As String) As String

        Dim FN As Integer

        Try
            FN = FreeFile()
            ' The old file is removed because Binary-mode FileOpen does not truncate; shorter new
            ' data would otherwise leave stale trailing bytes.
            If File.Exists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
                File.Delete(fname)
            End If
            FileOpen(FN, fname, OpenMode.Binary, OpenAccess.Write)
            FilePut(FN, data)
            FileClose(FN)

        Catch ex As Exception
            ' Releases the file number when the failure happened after FileOpen succeeded.
            FileClose(FN)
            Return ex.Message
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Byte-array counterpart of SaveToFile with the same "" or message result. Attributes are
    ''' reset so a read-only file can be opened for writing.
    ''' </summary>
    Public Function SaveToFileByte(ByVal fname As String, ByVal data() As Byte) As String

        Dim FN As Integer

        Try
            FN = FreeFile()
            If My.Computer.FileSystem.FileExists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            FileOpen(FN, fname, OpenMode.Binary, OpenAccess.Write)
            FilePut(FN, data)
            FileClose(FN)

        Catch ex As Exception
            Return ex.Message
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Append mode creates the file if it is absent. Print writes data with no line terminator
    ''' added, so callers must include their own CRLF.
    ''' </summary>
    Public Function AppendToFile(ByVal fname As String, ByVal data As String) As String

        Dim FN As Integer

        Try
            FN = FreeFile()
            If My.Computer.FileSystem.FileExists(fname) Then
                File.SetAttributes(fname, FileAttributes.Normal)
            End If
            FileOpen(FN, fname, OpenMode.Append)
            Print(FN, data)
            FileClose(FN)

        Catch ex As Exception
            FileClose(FN)
            Return ex.Message
        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Extracts every entry of a zip into a destination folder and returns "" on success or a
    ''' descriptive message at the first failure. Entries already written stay on disk when a later
    ''' one fails. A blank destination means the zip's own folder; one starting with "." or lacking
    ''' ":\" is taken relative to that folder; anything else is used as a full path.
    ''' </summary>
    Public Function UnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "") As String
        Dim buffer As Byte() = New Byte(2048) {}
        Dim bufferSize As Integer = 2048
        Dim writer As BinaryWriter
        Dim FDir As String = ""
        Dim DDir As String = ""
        Dim entryFile As String = ""

        If Not My.Computer.FileSystem.FileExists(filename) Then
            UnZipFile = "Bad filename of " & filename & " passed to UnZip function."
            Exit Function
        End If

        Try
            FDir = Path.GetDirectoryName(filename)

            If destination.Trim = "" Then
                ' use current dir
                DDir = FDir
            ElseIf Left(destination.Trim, 1) = "." Then
                ' relative - turn into full 
                If Right(destination.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
                Else
                    DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
                End If
            ElseIf InStr(destination, ":\") = 0 Then
                ' relative - turn into full 
                If Right(destination.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
                Else
                    DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
                End If
            Else
                ' full Path given
                If Right(destination.Trim, 1) = "\" Then
                    DDir = Path.GetDirectoryName(destination.Trim)
                Else
                    DDir = Path.GetDirectoryName(destination.Trim & "\")
                End If
            End If
        Catch ex As Exception
            UnZipFile = "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message
            Exit Function
        End Try

        Try
            If Not Directory.Exists(DDir) Then Directory.CreateDirectory(DDir)
        Catch ex As Exception
            UnZipFile = "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message
            Exit Function
        End Try

        ' The trailing backslash lets DDir be joined directly with each entry's folder below.
        If Right(DDir, 1) <> "\" Then DDir &= "\"

        Dim zipFile As ZipInputStream
        Try
            zipFile = New ZipInputStream(CType(File.OpenRead(filename), Stream))
        Catch ex As Exception
            UnZipFile = "Error setting up input stream for " & filename & ", " & ex.Message
            Exit Function
        End Try

        Try
            ' The password is only set when one is given, so unencrypted archives open without it.
            If password <> "" Then
                zipFile.Password = password
            End If
        Catch ex As Exception
            UnZipFile = "Error setting password for zip, " & ex.Message
            Exit Function
        End Try

        Try

            Dim entry As ZipEntry
            Dim totalSize As Long

            ' attempt to extract the next file entry in the archive
            entry = zipFile.GetNextEntry()
            Do Until entry Is Nothing

                ' With IgnoreZipDirs every file lands directly in DDir; the resulting "dir\\file"
                ' double slash is normalized by GetFullPath in the check below.
                If IgnoreZipDirs Then
                    FDir = ""
                Else
                    FDir = Path.GetDirectoryName(entry.Name)
                End If
                entryFile = Path.GetFileName(entry.Name)

                ' Checked before any directory or file is created for this entry. One entry whose
                ' path escapes DDir through ".." or a rooted name aborts the remaining extraction.
                If Not IsWithinFolder(DDir, DDir & FDir & "\" & entryFile) Then
                    zipFile.Close()
                    UnZipFile = "Zip entry '" & entry.Name & "' resolves outside the output directory (" & DDir & ")"
                    Exit Function
                End If

                If Not Directory.Exists(DDir & FDir) Then
                    Try
                        Directory.CreateDirectory(DDir & FDir)
                    Catch ex As Exception
                        zipFile.Close()
                        UnZipFile = "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message
                        Exit Function
                    End Try
                End If

                ' Directory entries, names with no file part and thumbs.db in any letter case are
                ' skipped, though their folder was already created above.
                If entryFile = "" Or entry.IsDirectory OrElse LCase(entryFile) = "thumbs.db" Then
                Else

                    ' set up the output stream
                    Try
                        ' Existing files are kept unless OverWrite is set; the GoTo skips straight
                        ' to fetching the next entry.
                        If My.Computer.FileSystem.FileExists(DDir & FDir & "\" & entryFile) Then
                            If OverWrite Then
                                writer = New BinaryWriter(CType(File.Create(DDir & FDir & "\" & entryFile), Stream))
                            Else
                                ' just move on
                                GoTo NextEntry
                            End If
                        Else
                            writer = New BinaryWriter(CType(File.Create(DDir & FDir & "\" & entryFile), Stream))
                        End If
                    Catch ex As Exception
                        zipFile.Close()
                        UnZipFile = "Error creating zip output file (" & DDir & FDir & "\" & entryFile & "), " & ex.Message
                        Exit Function
                    End Try

                    ' extract the zipped file
                    bufferSize = 2048
                    totalSize = 0
                    Try
                        ' Copies the decompressed entry in buffer-sized chunks until Read returns
                        ' 0, which marks the end of the current entry.
                        Do While True
                            Try
                                bufferSize = zipFile.Read(buffer, 0, buffer.Length)
                            Catch ex As Exception
                                writer.Close()
                                zipFile.Close()
                                UnZipFile = "Zip Read exception: " & ex.Message
                                Exit Function
                            End Try
                            totalSize += bufferSize
                            If bufferSize > 0 Then
                                writer.Write(buffer, 0, bufferSize)
                            Else
                                Exit Do
                            End If
                        Loop
                        writer.Close()

                    Catch ex As Exception
                        zipFile.Close()
                        writer.Close()
                        UnZipFile = "Error processing file " & entry.Name & ", size is " & bufferSize.ToString & ", and error is " & ex.Message
                        Exit Function
                    End Try

                    Try
                        Dim NewFileInfo As New FileInfo(DDir & FDir & "\" & entryFile)
                        ' Gives the extracted file the timestamp stored in the archive for both
                        ' its last-write and creation times.
                        NewFileInfo.LastWriteTime = entry.DateTime
                        NewFileInfo.CreationTime = entry.DateTime
                    Catch ex As Exception
                        zipFile.Close()
                        UnZipFile = "Error setting creation date for file '" & entry.Name & "', error is " & ex.Message
                        Exit Function
                    End Try

                End If

NextEntry:

                Try
                    entry = zipFile.GetNextEntry()
                Catch ex As Exception
                    zipFile.Close()
                    UnZipFile = "Error in UnZipFile: " & ex.Message
                    Exit Function
                End Try

            Loop

        Catch ex As Exception
            zipFile.Close()
            UnZipFile = "Error unzipping " & filename & ", " & ex.Message & " on line " & Erl.ToString
            Exit Function
        End Try

        zipFile.Close()
        UnZipFile = ""

    End Function
    Private Function IsWithinFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseDir)
        If Not fullBase.EndsWith("\") Then fullBase &= "\"
        Dim fullTarget As String = Path.GetFullPath(target)
        If Not fullTarget.EndsWith("\") Then fullTarget &= "\"
        Return fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function WriteDescFile(ByVal desc As String, ByVal name As String, ByVal app_path As String) As String

        Dim mFile As StringBuilder = New StringBuilder
        Dim localfile As String = ""

        ' Resume Next lets a failed delete fall through to SaveToFile, which deletes any existing
        ' file again itself.
        On Error Resume Next

        mFile.Append("<html><head><title>" & vbCrLf)
        mFile.Append(name & "</title></head>" & vbCrLf)
        mFile.Append("<body background=""/images/homeseer/background.gif"" bgproperties=""fixed"">" & vbCrLf)
        mFile.Append("<p><img border=""0"" src=""/images/homeseer/KESMALL.JPG"" width=""133"" height=""25""></p>" & vbCrLf)
        mFile.Append("<p><b><font face=""Tahoma"">Description:</font></b></p>" & vbCrLf)
        mFile.Append("<font color=""#000080"" face=""Tahoma"">" & vbCrLf)
        mFile.Append(desc & vbCrLf)
        mFile.Append("</font></body></html>" & vbCrLf)

        localfile = app_path & "\html\updates2\descriptions\temp_" & name & "_.htm"

        If My.Computer.FileSystem.FileExists(localfile) Then
            File.SetAttributes(localfile, FileAttributes.Normal)
            File.Delete(localfile)
        End If

        If SaveToFile(localfile, mFile.ToString) <> "" Then Return ""

        Return "temp_" & name & "_.htm"

    End Function
    Public Function GetDownloadURL(ByVal fname As String, ByVal fhost As String, ByVal fpath As String) As String

        On Error Resume Next

        If fname.ToLower.StartsWith("http:") Then
            GetDownloadURL = fname
            Exit Function
        End If
        If fhost.ToLower.StartsWith("http:") Then
            If fpath.Trim = "" Then
                If fhost.Trim.EndsWith("\") Or fhost.Trim.EndsWith("/") Then
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        GetDownloadURL = fhost.Trim & Mid(fname.Trim, 2)
                    Else
                        GetDownloadURL = fhost.Trim & fname.Trim
                    End If
                Else
                    If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                        GetDownloadURL = fhost.Trim & fname.Trim
                    Else
                        GetDownloadURL = fhost.Trim & "/" & fname.Trim
                    End If
                End If
            Else
                Dim tmp As String = (fhost.Trim & fpath.Trim & fname.Trim)
                tmp = Replace(tmp, "//", "/")
                tmp = Replace(tmp, ":/", "://", 1, 1)
                tmp = Replace(tmp, "\\", "\")
                tmp = Replace(tmp, "\/", "\")
                tmp = Replace(tmp, "/\", "\")
                GetDownloadURL = tmp

            End If
            Exit Function
        End If

        If fhost.Trim.Length > 0 Then
            fhost = "http://" & fhost
        Else
            fhost = "http://homeseer.com"
        End If

        If fpath.Trim.Length > 0 Then
            ' A leading slash on the path is dropped only when the host already ends with one, so
            ' no doubled separator appears.
            If fpath.Trim.StartsWith("/") Or fpath.Trim.StartsWith("\") Then
                If fhost.Trim.Length > 0 Then
                    If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                        fpath = Mid(fpath.Trim, 2)
                    End If
                End If
            Else
                If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                Else
                    fhost = fhost.Trim & "/"
                End If
            End If
        End If

        If fname.Trim.Length > 0 Then
            ' The name's leading slash is dropped when the path ends with one; otherwise a missing
            ' slash is added to the path, or to the host when there is no path.
            If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
                If fpath.Trim.Length > 0 Then
                    If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then
                        fname = Mid(fname.Trim, 2)
                    End If
                End If
            Else
                If fpath.Trim.Length > 0 Then
                    If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then
                    Else
                        fpath = fpath.Trim & "/"
                    End If
                Else
                    If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
                    Else
                        fhost = fhost.Trim & "/"
                    End If
                End If
            End If
        End If

        GetDownloadURL = fhost.Trim & fpath.Trim & fname.Trim

    End Function
    ''' <summary>
    ''' Compares versions part by part on the dot-separated pieces. It returns False for an empty
    ''' argument, a different number of parts, or equal versions. "1.2.3" against "1.10.0" returns
    ''' True because 2 &lt; 10 numerically.
    ''' </summary>
    Public Function OlderVersion(ByVal this_Ver As String, ByVal installed_Ver As String) As Boolean

        ' returns true if this_Ver comes before installed_Ver

        On Error Resume Next

        If Len(this_Ver) = 0 Or Len(installed_Ver) = 0 Then
            Return False
        End If

        Dim splits2() As String = Split(this_Ver, ".")
        Dim splitsOld() As String = Split(installed_Ver, ".")

        If UBound(splits2) <> UBound(splitsOld) Then Return False


        For i As Short = 0 To UBound(splitsOld)
            If Val(splits2(i)) > Val(splitsOld(i)) Then
                Return False
            ElseIf Val(splits2(i)) < Val(splitsOld(i)) Then
                Return True
            Else
                ' When Val gives the same number, zero-padded text breaks ties, e.g. "1a" against
                ' "1b"; "01" and "1" pad to the same string and count as equal.
                If splits2(i).PadLeft(10, "0"c) > splitsOld(i).PadLeft(10, "0"c) Then
                    Return False
                ElseIf splits2(i).PadLeft(10, "0"c) < splitsOld(i).PadLeft(10, "0"c) Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function
End Module
