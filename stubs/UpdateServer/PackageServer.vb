' Stand-in for the maker's update/package server: the update lists (the legacy control file,
' e.g. /updates3/updater.txt or /updates2/updater.txt, and the package list /updates4/updaterv2.json)
' and the package zips, all plain files of the folder Root, by their path (the query, which carries
' the licence ID and version, is not needed for them). A licence is never issued here: a request for
' one (a path with "license" or "register" in it) is refused.
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class UpdateServer

    ''' <summary>The answer to a licence request.</summary>
    Public Const LicenceRefused As String = "ERROR: the update server issues no licence (refused)."

    Private Function AnswerPackages(ByVal ctx As HttpListenerContext, ByVal path As String) As Boolean
        Dim lower As String = path.ToLowerInvariant
        If lower.Contains("license") OrElse lower.Contains("licence") OrElse lower.Contains("register") Then
            AnswerText(ctx, 403, LicenceRefused)
            Return True
        End If
        If String.IsNullOrEmpty(Root) Then Return False
        Dim rel As String = path.TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar)
        If rel = "" OrElse rel.Contains("..") Then Return False
        ' the lists are asked for in the case the code writes them (Updates3, updates2): each part of
        ' the path is matched without regard to case
        Dim file As String = Root
        For Each part As String In rel.Split(IO.Path.DirectorySeparatorChar)
            Dim found As String = Nothing
            If Directory.Exists(file) Then
                For Each e As String In Directory.GetFileSystemEntries(file)
                    If String.Equals(IO.Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase) Then found = e
                Next
            End If
            If found Is Nothing Then Return False
            file = found
        Next
        If Not IO.File.Exists(file) Then Return False
        Dim type As String = "application/octet-stream"
        Select Case IO.Path.GetExtension(file).ToLowerInvariant
            Case ".txt"
                type = "text/plain"
            Case ".json"
                type = "application/json"
        End Select
        Answer(ctx, 200, type, IO.File.ReadAllBytes(file))
        Return True
    End Function

End Class
