' Runs an external program without a shell or window. When asked to wait, it captures the
' program's output and error text and returns its exit code. Results stay in the two public fields
' for the caller to read after Execute returns.
Option Strict On
Imports System.Diagnostics
Imports System.IO
Imports System.Security

Public Class LinuxCommand
    Public StandardOutput As String
    Public StandardError As String

    Friend Function Execute(ByVal exe As String, ByVal args As String, Optional ByVal wait_for_exit As Boolean = True) As Integer
        Try
            Dim p As New ProcessStartInfo(exe, args)
            p.UseShellExecute = False
            p.CreateNoWindow = True
            If wait_for_exit Then
                p.RedirectStandardOutput = True
                p.RedirectStandardError = True
            End If
            Dim fs_out As StreamReader = Nothing
            Dim fs_err As StreamReader = Nothing
            Dim pr As System.Diagnostics.Process = Process.Start(p)
            If wait_for_exit Then
                fs_out = pr.StandardOutput
                fs_err = pr.StandardError
                ' Standard error is drained asynchronously while standard output is read, so a
                ' child that fills one pipe cannot stall waiting for the other to be emptied.
                Dim errRead As Task(Of String) = fs_err.ReadToEndAsync()
                StandardOutput = fs_out.ReadToEnd
                StandardError = errRead.Result
                pr.WaitForExit()
                Execute = pr.ExitCode
            End If
            ' When not waiting, Execute is never assigned and returns 0, and the output fields
            ' keep their earlier values.
            pr.Close()
        Catch ex As Exception
            ' On failure the message goes to StandardOutput and Execute returns -1.
            StandardOutput = ex.Message
            Execute = -1
        End Try
    End Function
End Class
