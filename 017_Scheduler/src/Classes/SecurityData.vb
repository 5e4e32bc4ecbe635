' Holds per-page, per-user access levels in a sorted list keyed by "PAGE|USER". Both parts are
' trimmed and upper-cased, so lookups ignore case and surrounding spaces. Add replaces any entry
' with the same key, Delete removes one, and GetAccess answers Deny for blank input or a missing
' entry.
Namespace Classes
    Public Class SecurityData
        Dim col As New SortedList
        Dim so As PageSecurity

        Sub Add(ByVal PS As PageSecurity)
            If PS Is Nothing Then Exit Sub
            If PS.Page Is Nothing Then Exit Sub
            If PS.UserName Is Nothing Then Exit Sub
            If PS.Page.Trim = "" Then Exit Sub
            If PS.UserName.Trim = "" Then Exit Sub
            ' Only levels from Deny (1) to AllowAdmin (6) are kept, so the field's default of 0 is
            ' rejected.
            If PS.Access < PageSecurity.PageAccess.Deny Or PS.Access > PageSecurity.PageAccess.AllowAdmin Then Exit Sub
            ' An existing entry is removed first because SortedList.Add throws on a duplicate key.
            ' For example, page " home " with user "admin" maps to the key "HOME|ADMIN".
            If col.ContainsKey(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper) Then
                ' remove it
                col.Remove(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper)
            End If
            col.Add(PS.Page.Trim.ToUpper & "|" & PS.UserName.Trim.ToUpper, PS)
        End Sub

        Sub Delete(ByVal page As String, ByVal user As String)
            If page Is Nothing Then Exit Sub
            If user Is Nothing Then Exit Sub
            If page.Trim = "" Then Exit Sub
            If user.Trim = "" Then Exit Sub
            If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
                ' remove it
                col.Remove(page.Trim.ToUpper & "|" & user.Trim.ToUpper)
            End If
        End Sub

        Public Function GetAccess(ByVal page As String, ByVal user As String) As PageSecurity.PageAccess
            Dim ps As PageSecurity
            If page Is Nothing Then Return PageSecurity.PageAccess.Deny
            If user Is Nothing Then Return PageSecurity.PageAccess.Deny
            If page.Trim = "" Then Return PageSecurity.PageAccess.Deny
            If user.Trim = "" Then Return PageSecurity.PageAccess.Deny

            If col.ContainsKey(page.Trim.ToUpper & "|" & user.Trim.ToUpper) Then
                ps = DirectCast(col.Item(page.Trim.ToUpper & "|" & user.Trim.ToUpper), PageSecurity)
            Else
                Return PageSecurity.PageAccess.Deny
            End If

            If ps Is Nothing Then Return PageSecurity.PageAccess.Deny

            Return ps.Access
        End Function

        ''' <summary>
        ''' Builds the path to Security.cfg inside the given directory, adding a trailing backslash
        ''' when one is missing, and passes it through FixPath.
        ''' </summary>
        Sub LoadSecurity(ByVal ConfigDirectory As String)
            Dim filename As String = ""
            If ConfigDirectory Is Nothing Then Exit Sub
            If ConfigDirectory.Trim = "" Then Exit Sub
            If ConfigDirectory.Trim.EndsWith("\") Then
                filename = ConfigDirectory.Trim
            Else
                filename = ConfigDirectory.Trim & "\"
            End If

            filename = FixPath(filename & "Security.cfg")

            If My.Computer.FileSystem.FileExists(filename) Then

            End If

        End Sub


    End Class

    Public Class PageSecurity
        Public Page As String = ""
        ''' <summary>
        ''' Defaults to 0, which lies outside the enum's values, so Add rejects any entry whose
        ''' Access was never set.
        ''' </summary>
        Public Access As PageAccess = 0
        Public UserName As String = ""

        Enum PageAccess As Short
            Deny = 1
            PromptNormal = 2
            PromptAdmin = 3
            Allow = 4
            AllowNormal = 5
            AllowAdmin = 6
        End Enum

    End Class
End Namespace
