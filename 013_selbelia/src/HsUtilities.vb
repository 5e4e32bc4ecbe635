' Utility routines for reading file versions and contents, clearing the read-only flag, finding
' the install folder, appending text and starting programs. GetHSInstallPath reads the registry;
' ProgramFolder works from the running executable's own location instead. LaunchApp fills a
' clsLaunchApp object's fields, then runs its LaunchAppThread on a new thread, so the fields must
' be set before Start. WriteMon discards every message, so errors passed to it leave no record.
Imports System.IO

Module HsUtilities

    Public Sub WriteMon(ByVal mtype As String, ByVal msg As String)
        'do nothing
    End Sub

    Public Function GetFileVersion(ByVal fname As String) As String
        Dim theVers As FileVersionInfo

        ' An empty name gives "N/A", while an unreadable file gives an empty string, so callers
        ' can tell the two cases apart.
        If fname = "" Then Return "N/A"

        Try
            theVers = FileVersionInfo.GetVersionInfo(fname)

            GetFileVersion = theVers.FileMajorPart & "." & _
                theVers.FileMinorPart & "." & _
                theVers.FileBuildPart & "." & _
                theVers.FilePrivatePart
        Catch ex As Exception
            GetFileVersion = ""
        End Try

    End Function

    Public Function GetFile(ByVal fname As String) As String
        On Error Resume Next
        Dim d As String, flen As Integer, f As Integer

        ' A missing file (error) or a zero-length file exits before the result is assigned, so the
        ' function returns Nothing.
        flen = FileLen(fname)
        If Err.Number <> 0 Then Exit Function
        If flen = 0 Then Exit Function

        f = FreeFile()
        FileOpen(f, fname, OpenMode.Binary, OpenAccess.Read)
        flen = LOF(f)
        ' Space makes a string of flen characters, so FileGet reads exactly that many bytes into
        ' it.
        d = Space(flen)
        FileGet(f, d)
        If Err.Number <> 0 Then
            FileClose(f)
            Exit Function
        End If

        FileClose(f)

        GetFile = d

    End Function

    Public Sub SetNotReadonly(ByVal fn As String)
        On Error Resume Next

        If File.Exists(fn) Then
            Dim av As FileAttributes
            av = File.GetAttributes(fn)
            ' Clears only the ReadOnly bit and keeps the other attributes; any error, such as
            ' denied access, is ignored.
            If (av And FileAttributes.ReadOnly) Then
                File.SetAttributes(fn, av And (Not FileAttributes.ReadOnly))
            End If
        End If
    End Sub

    Public Function GetHSInstallPath() As String
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim key = "Software\BravoBex Technologies\BravoBex 2\"

        ' Tries the plain key first, then the same key under Wow6432Node; in either case a missing
        ' installdir value yields "".
        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
        If regkey Is Nothing Then
            key = "Software\Wow6432Node\BravoBex Technologies\BravoBex 2\"
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
            If regkey Is Nothing Then
                Return ""
            Else
                GetHSInstallPath = regkey.GetValue("installdir", "")
                regkey.Close()
                Return GetHSInstallPath
            End If
        End If

        GetHSInstallPath = regkey.GetValue("installdir", "")
        regkey.Close()
        Return GetHSInstallPath
    End Function

    ''' <summary>
    ''' The program folder when the registry names no install path (there is no registry here): the
    ''' folder the updater runs from, since the program starts it from its own folder. The restore
    ''' copy (hsrestore.exe) runs from the backup folder inside the program folder, so for it the
    ''' program folder is the one above.
    ''' </summary>
    Public Function ProgramFolder() As String
        Dim folder As String = Application.StartupPath
        If Path.GetFileName(Application.ExecutablePath).ToLower = "hsrestore.exe" Then folder = Path.GetDirectoryName(folder)
        Return folder
    End Function

    Public Function AppendToFile(ByVal fname As String, ByVal data As String) As String
        Dim fno As Integer
        Try
            fno = FreeFile()
            SetNotReadonly(fname)
            ' Clearing read-only first lets Append open a read-only file. The function returns ""
            ' on success or the exception message on failure.
            FileOpen(fno, fname, OpenMode.Append)
            Print(fno, data)
            FileClose(fno)
        Catch ex As Exception
            FileClose(fno)
            Return ex.Message
        End Try
        AppendToFile = ""
    End Function

    Public Function LaunchApp(ByVal file As String, Optional ByVal params As String = "", Optional ByVal directory As String = "") As Integer
        Dim lObj As clsLaunchApp
        Dim lThread As System.Threading.Thread
        Try
            lObj = New clsLaunchApp()
            ' The thread starts after the fields are set, and LaunchApp returns without waiting
            ' for the program to start; any exception here is swallowed.
            lThread = New System.Threading.Thread(AddressOf lObj.LaunchAppThread)
            lObj.file = file
            lObj.params = params
            lObj.directory = directory
            lThread.Start()
            lThread.Name = "HS LaunchApp"
            lThread.Priority = Threading.ThreadPriority.BelowNormal
        Catch ex As Exception

        End Try
    End Function

    Public Class clsLaunchApp
        Public file As String
        Public params As String
        Public directory As String

        <MTAThread()> Public Sub LaunchAppThread()
            Dim thefile As String
            Dim LaunchInfo As New ProcessStartInfo

            On Error Resume Next
            thefile = file
            ' Directory is joined only when file has no slash, backslash or colon, adding a
            ' backslash if needed, e.g. "C:\Apps" and "run.exe" give "C:\Apps\run.exe".
            If directory = Nothing Then
                'just assume file is a full path
            Else
                If InStr(thefile, "\") > 0 Or InStr(thefile, "/") > 0 Or InStr(thefile, ":") > 0 Then
                    'already a full path
                Else
                    If Right(Trim(directory), 1) = "\" Then
                        thefile = directory & file
                    Else
                        If directory = "" Then
                            'assume path already included
                        Else
                            thefile = directory & "\" & file
                        End If
                    End If
                End If
            End If

            LaunchInfo.FileName = thefile

            If params = Nothing Then
                'nothing
            Else
                LaunchInfo.Arguments = params
            End If

            ' Any failure to start the process is dropped by On Error Resume Next.
            System.Diagnostics.Process.Start(LaunchInfo)

        End Sub
    End Class

End Module
