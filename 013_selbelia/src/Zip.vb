Imports System
Imports System.IO
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Zip

Module Zip

    Public Sub ZipListTest()
        Dim z As ZipFile
        Dim intI As Short
        Dim zipe As ZipEntry

        Try
            z = New ZipFile("d:\software\detachxp.zip")
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        intI = 0

        For Each zipe In z
            intI += 1
        Next

    End Sub

    ''' <summary>
    ''' Appends the full path of every file under SourceDir, including subfolders, to FileList.
    ''' FileList must start as an empty array ({}) so UBound is -1 and the first file lands at index
    ''' 0. An error in one folder is logged and stops only that folder's walk; the parent carries
    ''' on.
    ''' </summary>
    Public Sub RecurseDirectories(ByVal SourceDir As String, ByRef FileList() As String)

        Dim objFSI As New DirectoryInfo(SourceDir) 'goes at the top of the function to declare the directory string
        Dim FilesInFolder() As String

        Dim CurFile As String
        Dim CurDir As DirectoryInfo

        Try

            FilesInFolder = Directory.GetFiles(SourceDir)

            For Each CurFile In FilesInFolder

                ReDim Preserve FileList(UBound(FileList) + 1)

                FileList(UBound(FileList)) = CurFile

            Next

            For Each CurDir In objFSI.GetDirectories("*")
                ' recursive call, passing in the file items
                RecurseDirectories(CurDir.FullName, FileList)

            Next

        Catch ex As Exception
            WriteMon("Error", "Error in RecurseDirectories, " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Destination rules: empty means the zip's own folder. A value starting with "." or lacking
    ''' ":\" is taken as relative to that folder. Anything else is used as an absolute path.
    ''' Existing files are skipped unless OverWrite is True.
    ''' </summary>
    Public Sub UnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "")
        ' filename-the name of the file to unzip destination- put nothing to extract to same directory as zip file
        ' IgnoreZipDirs-True if you want to throw all files in root.  False if you want to extract with folder structure
        ' OverWrite-True to always overwrite files
        ' password-if password protected

        Dim zipStream As ICSharpCode.SharpZipLib.Zip.ZipInputStream
        Dim theEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim folderName As String
        Dim filenameonly As String
        Dim outBuffer As System.IO.BinaryWriter
        Dim dataSize As Integer = 2048
        Dim data(dataSize) As Byte
        Dim totalBytesUnzipped As Long

        Dim DestinationDirectory As String

        If Not File.Exists(filename) Then
            WriteMon("Error", "Bad filename of " & filename & " passed to UnZip function.")
            Exit Sub
        End If

        Try
            folderName = Path.GetDirectoryName(filename)
            If destination.Trim() = "" Then
                'return files to same directory that zip file resides in
                DestinationDirectory = folderName
            ElseIf Left(destination.Trim(), 1) = "." Then
                'specifies a SUBdirectory within the original zip file directory
                If Right(destination.Trim(), 1) = "\" Then
                    ' A trailing "\" is ensured so GetDirectoryName returns the folder itself
                    ' rather than its parent.
                    DestinationDirectory = Path.GetDirectoryName(folderName & "\" & destination.Trim())
                Else
                    DestinationDirectory = Path.GetDirectoryName(folderName & "\" & destination.Trim() & "\")
                End If
            ElseIf InStr(destination, ":\") = 0 And Not Path.IsPathRooted(destination.Trim()) Then
                'not a full path
                If Right(destination.Trim(), 1) = "\" Then
                    DestinationDirectory = Path.GetDirectoryName(folderName & "\" & destination.Trim())
                Else
                    DestinationDirectory = Path.GetDirectoryName(folderName & "\" & destination.Trim() & "\")
                End If
            Else
                If Right(destination.Trim(), 1) = "\" Then
                    DestinationDirectory = Path.GetDirectoryName(destination.Trim())
                Else
                    DestinationDirectory = Path.GetDirectoryName(destination.Trim() & "\")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Error establishing destination directory. FDir and DDir are " & folderName & ", " & DestinationDirectory & ", and result is " & ex.Message)
        End Try


        Try
            'if the directory Is Not there, create it
            If Not Directory.Exists(DestinationDirectory) Then
                Directory.CreateDirectory(DestinationDirectory)
            End If

        Catch ex As Exception
            WriteMon("Error", "Error creating output directory (" & DestinationDirectory & ") for UnZip function: " & ex.Message)
            Exit Sub
        End Try

        'if the directory doesn't end with a "\" then put it on (root extractions)
        If Right(DestinationDirectory, 1) <> "\" Then DestinationDirectory = DestinationDirectory & "\"

        '********ok to begin unzipping now*
        'open a new zip file
        Try
            zipStream = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(IO.File.OpenRead(filename))
        Catch ex As Exception
            WriteMon("Error", "Error setting up input stream for " & filename & ", " & ex.Message)
        End Try

        'set a password (if necessary)
        Try
            ' An empty password leaves the stream's password unset.
            If password <> "" Then
                zipStream.Password = password
            End If
        Catch ex As Exception
            WriteMon("Error", "Error setting password for zip, " & ex.Message)
        End Try


        'Begin reading a file
        Try
            theEntry = zipStream.GetNextEntry()

            Do Until theEntry Is Nothing
                ' loop until all files read
                ' first let's create a directory tree to put the zip files in to
                If IgnoreZipDirs Then
                    'throw everything directly into the root directory.  No subfolders
                    folderName = ""
                Else
                    'create directories found in original zip file and throw extracted files in appropriate locations.
                    folderName = Path.GetDirectoryName(theEntry.Name)
                End If

                filenameonly = Path.GetFileName(theEntry.Name)

                ' Entry names with ".." segments or rooted parts can resolve outside
                ' DestinationDirectory. Such entries are logged and skipped before any folder or
                ' file is created.
                If Not IsInsideFolder(DestinationDirectory, DestinationDirectory & folderName & "\" & filenameonly) Then
                    WriteMon("Error", "Zip entry '" & theEntry.Name & "' resolves outside of " & DestinationDirectory & ", skipped.")
                    GoTo skipit
                End If

                ' create directory
                If Directory.Exists(DestinationDirectory + folderName) = False Then

                    Try

                        Directory.CreateDirectory(DestinationDirectory + folderName)

                    Catch ex As Exception

                        Report("Error creating zip file output directory (" & DestinationDirectory & folderName & "), " & ex.Message)
                        zipStream.Close()
                        Exit Sub

                    End Try
                End If

                ' read it and write into a New file on disk
                If filenameonly = "" Or theEntry.IsDirectory Then
                    'dont do anything here.  directory 
                Else

                    ' Reached only for file entries; directory entries stop once their folder
                    ' exists.
                    Try
                        ' we can overwrite by FileMode.Create
                        ' or File wont overwrite
                        ' its your choice
                        If File.Exists(DestinationDirectory & folderName & "\" & filenameonly) Then
                            ' Without OverWrite an existing file is left untouched, including its
                            ' timestamps, since skipit jumps past the date setting.
                            If OverWrite Then
                                outBuffer = New BinaryWriter(File.Create(DestinationDirectory & folderName & "\" & filenameonly))
                            Else
                                GoTo skipit
                            End If
                        Else
                            outBuffer = New BinaryWriter(File.Create(DestinationDirectory & folderName & "\" & filenameonly))
                        End If

                    Catch ex As Exception
                        Report("Error creating zip output file (file read-only or open?) (" & DestinationDirectory & folderName & "\" & filenameonly & "), " & ex.Message)
                        zipStream.Close()
                        Exit Sub

                    End Try

                    ' data is declared data(2048), so it holds 2049 bytes and each Read asks for
                    ' up to 2049.
                    dataSize = 2048
                    totalBytesUnzipped = 0
                    Try
                        Do
                            Try
                                dataSize = zipStream.Read(data, 0, data.Length)
                            Catch ex As Exception
                                WriteMon("Error", "Zip Read exception: " & ex.Message)
                                ' A read error abandons the whole archive, not just this entry.
                                zipStream.Close()
                                Exit Sub
                            End Try
                            totalBytesUnzipped += dataSize

                            If dataSize > 0 Then
                                outBuffer.Write(data, 0, dataSize)
                                ' Copying ends when the running total reaches the entry's size or
                                ' Read returns 0, e.g. a 5000-byte entry takes reads of 2049, 2049
                                ' and 902. An entry written as a stream has no size before its data
                                ' (-1), and is copied until Read returns 0.
                                If theEntry.Size >= 0 AndAlso totalBytesUnzipped >= theEntry.Size Then
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                        outBuffer.Close()
                    Catch ex As Exception
                        Report("Error processing file " & theEntry.Name & ", size is " & dataSize.ToString & ", and error is " & ex.Message)
                    End Try

                    Try
                        Dim finf As FileInfo
                        finf = New FileInfo(DestinationDirectory & folderName & "\" & filenameonly)
                        ' Both times come from the entry's stored date so extracted files keep the
                        ' archive's timestamps; a failure here is only logged.
                        finf.LastWriteTime = theEntry.DateTime
                        finf.CreationTime = theEntry.DateTime
                    Catch ex As Exception
                        WriteMon("Error", "Error setting creation date for file '" & theEntry.Name & "', error is " & ex.Message)
                    End Try


                End If

' Every entry, skipped or written, advances here. A read error ends the loop by setting theEntry
' to Nothing.
skipit:
                Try
                    theEntry = zipStream.GetNextEntry()
                Catch ex As Exception
                    WriteMon("Error", "Error in UnZipFile: " & ex.Message)
                    theEntry = Nothing
                End Try

            Loop
        Catch ex As Exception
            WriteMon("Error", "Error unzipping " & filename & ", " & ex.Message & " on line " & Erl().ToString())
        End Try

        If zipStream IsNot Nothing Then zipStream.Close()

    End Sub

    ''' <summary>
    ''' The updater's unzip (the program's package installer calls it): UnZipFile, except that its
    ''' errors go to the log instead of a message box, since the updater runs on a thread of the
    ''' program with nobody at the screen.
    ''' </summary>
    Public Sub Updater_UnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "")
        Quiet = True
        Try
            UnZipFile(filename, destination, IgnoreZipDirs, OverWrite, password)
        Finally
            Quiet = False
        End Try
    End Sub

    ''' <summary>
    ''' Set while Updater_UnZipFile runs on this thread.
    ''' </summary>
    <ThreadStatic()> Private Quiet As Boolean

    ''' <summary>
    ''' An unzip error: a message box, or the log for the updater's unzip.
    ''' </summary>
    Private Sub Report(ByVal msg As String)
        If Quiet Then
            WriteMon("Error", msg)
        Else
            MsgBox(msg)
        End If
    End Sub

    ''' <summary>
    ''' Both paths are made absolute and given a trailing separator before the prefix test. So
    ''' "C:\Up\" does not match "C:\Update\x", and a target equal to the base counts as inside. Case
    ''' is ignored, as with Windows paths. Any path error counts as outside.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseDir As String, ByVal target As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(baseDir)
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then basePath &= Path.DirectorySeparatorChar
            Dim fullTarget As String = Path.GetFullPath(target)
            If Not fullTarget.EndsWith(Path.DirectorySeparatorChar.ToString()) Then fullTarget &= Path.DirectorySeparatorChar
            Return fullTarget.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ToZip may be a folder, zipped with all its subfolders, or a single file. Each file is read
    ''' whole into memory before it is written. An existing zipFileName is replaced.
    ''' </summary>
    Public Sub ZipFile(ByVal ToZip As String, ByVal zipFileName As String, Optional ByVal level As Short = 6, Optional ByVal pass As String = "", Optional ByVal RemoveBase As Boolean = True, Optional ByVal Flatten As Boolean = False)
        ' Depending on the directory this could be very large and become memory bound

        ' ToZip = name of the directory/file to be zipped up.  If a file, then enter just the filename and the extension. If a wildcard, then the filename and extention should contain wildcards
        ' zipFileName = name of the zip file to create

        Dim strBaseDir As String ' only the name of the folder to compress called ToZip
        Dim crc As New Crc32()
        Dim entry As ZipEntry
        Dim cEntry As String
        Dim sZipFile As FileStream
        Dim aBuffer() As Byte
        Dim astrFileNames() As String = {}
        Dim zipWriter As ZipOutputStream


        ' The extension check ignores case. "report" and "report." both become "report.zip".
        If Not Path.GetExtension(zipFileName).Trim.ToUpper = ".ZIP" Then
            'must not have specified a zip file extension
            If Right(zipFileName.Trim(), 1) = "." Then
                zipFileName = zipFileName & "zip"
            Else
                zipFileName = zipFileName & ".zip"
            End If
        End If

        If File.Exists(ToZip) Or Directory.Exists(ToZip) Then
            If Directory.Exists(ToZip) And Not File.Exists(ToZip) Then
                strBaseDir = ToZip
                RecurseDirectories(ToZip, astrFileNames)
            ElseIf File.Exists(ToZip) Then
                strBaseDir = ""
                ReDim Preserve astrFileNames(UBound(astrFileNames) + 1)
                astrFileNames(UBound(astrFileNames)) = ToZip
            End If
        Else
            ' The archive is still created, with no entries.
            WriteMon("Error", "Invalid zip file referenced passed to ZipFile: " & ToZip)
        End If

        'create the output file
        If File.Exists(zipFileName) Then
            zipWriter = New ZipOutputStream(File.Create(zipFileName)) 'OverWrite existing file
        Else
            zipWriter = New ZipOutputStream(File.Create(zipFileName)) 'Create a new one
        End If
        ' 0 stores files uncompressed and 9 compresses most.
        zipWriter.SetLevel(level) 'This can from 0-9

        If pass <> "" Then
            zipWriter.Password = pass 'Add the password
        End If

        ' The drive root is stripped from both the base folder and each file name, so Replace
        ' below compares like with like, e.g. "C:\Data\Logs" becomes "Data\Logs".
        If Path.IsPathRooted(strBaseDir) Then
            strBaseDir = strBaseDir.Substring(Path.GetPathRoot(strBaseDir).Length)
        End If

        For Each cEntry In astrFileNames

            'read in the source file (stream)
            sZipFile = File.OpenRead(cEntry)
            ReDim aBuffer((sZipFile.Length) - 1) 'Make the buffer size equal to the filesize
            sZipFile.Read(aBuffer, 0, aBuffer.Length) 'Read the file into the buffer

            If Path.IsPathRooted(cEntry) Then
                cEntry = cEntry.Substring(Path.GetPathRoot(cEntry).Length)
            End If

            ' With RemoveBase, "C:\Data\Logs\a.txt" under base "C:\Data\Logs" is stored as
            ' "a.txt". Without it, it is stored as "Data\Logs\a.txt".
            If RemoveBase Then
                'do we remove the base directory(folder) into which we are compressing?
                If InStr(cEntry, strBaseDir) = 1 Then
                    'remove base directory (the leading one only)
                    cEntry = Mid(cEntry, Len(strBaseDir) + 1)

                    If Left(cEntry, 1) = Path.DirectorySeparatorChar Then
                        'remove leading directory separator (if present)
                        cEntry = cEntry.Substring(1)
                    End If
                End If
            End If

            'generate a label for this entry (to insert to the new folder) 
            'or do we flatten the file - ie place it as the root folder.
            If Flatten Then
                ' Flatten keeps only the file name, dropping every folder level.
                entry = New ZipEntry(Path.GetFileName(cEntry))
            Else
                entry = New ZipEntry(cEntry)
            End If

            ' The entry gets the current time, not the source file's time.
            entry.DateTime = System.DateTime.Now() 'Assign the zipEntry the date/time 
            entry.Size = sZipFile.Length()         'Assign the entry the marked size
            sZipFile.Close()                       'Close the file

            ' The CRC covers the whole buffer, i.e. the full file contents read above.
            crc.Reset()          'Reset the CRC
            crc.Update(aBuffer)  'Update the CRC with the sourcefile
            entry.Crc = crc.Value                  'Assign the zipentry the CRC of the Sourcefile Value(the CRC must match for both files so it is checked when unzipping)
            zipWriter.PutNextEntry(entry)          'sZipFile to the ZipFile
            zipWriter.Write(aBuffer, 0, aBuffer.Length)
        Next

        ' Finish writes the zip's central directory; without it the archive cannot be read.
        zipWriter.Finish() 'Included so that you can call it durring the download of a Zip file
        zipWriter.Close()  'Close the file

    End Sub

End Module
