' Stand-in for the maker's cloud backup server (the account's backup file list, the preparation of a
' backup file and its download, /files/<name>?backupfilerequest=<name>, and the upload of backups).
' Cloud backup is part of the account's subscription, which is a licence: every cloud backup request
' is refused, so no backup file is listed, prepared, sent or taken.
Option Strict On

Imports System.Net

Partial Public Class UpdateServer

    ''' <summary>The answer to every cloud backup request.</summary>
    Public Const CloudBackupRefused As String = "ERROR: cloud backup needs a subscription; the cloud backup server refused the request."

    Private Function AnswerCloudBackup(ByVal ctx As HttpListenerContext, ByVal path As String) As Boolean
        Dim lower As String = path.ToLowerInvariant
        If lower.StartsWith("/files/") OrElse lower.StartsWith("/backup") OrElse ctx.Request.QueryString("backupfilerequest") IsNot Nothing Then
            AnswerText(ctx, 403, CloudBackupRefused)
            Return True
        End If
        Return False
    End Function

End Class
