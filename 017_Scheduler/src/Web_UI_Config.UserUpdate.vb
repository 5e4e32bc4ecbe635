' Applies one submitted web-user form field to the matching entry in TwuWebUsers and supplies the
' alternating row class for table rows. The first 10 characters of the field name choose the
' action, and the rest of the name holds the username. A successful change sets bConfigSaved to
' True and clears bChanged. On Error Resume Next means a failing statement is skipped rather than
' stopping the update.
Option Strict Off
Option Explicit On

Partial Module Web_UI_Config

    ''' <summary>
    ''' Negative odd numbers also give "tablerowodd", because -3 Mod 2 is -1, not 0.
    ''' </summary>
    Public Function TROddEven(ByRef RowNumber As Integer) As String
        If RowNumber Mod 2 = 0 Then
            TROddEven = "tableroweven"
        Else
            TROddEven = "tablerowodd"
        End If
    End Function

    Private Sub UpdateWUUser(ByRef formname As String, ByRef formvalue As String)
        On Error Resume Next
        Dim CurrUser As Users
        Dim newrights As Integer
        Dim localusername As String = ""
        ' need to find out which previously set user this request is for.
        Select Case Left(formname, 10)
            ' the one case where we need to use the new not previously submitted username is for the username change,
            ' so this requires a slightly different approach
            Case "wuUSERNAME", "wuUSERPASS"
                ' For example, "wuUSERPASSbob" gives "bob".
                localusername = Mid(formname, 11)
            Case "wuUSERRIGH", "wuUSERCHAN", "wuUSERDELE"
                ' These prefixes skip 12 characters, so the username starts at character 13.
                localusername = Mid(formname, 13)
        End Select
        Dim index As Short
        index = 1
        ' index counts from 1 and is passed to Remove. The match ignores case, and only the first
        ' matching user is changed.
        For Each CurrUser In TwuWebUsers
            If LCase(CurrUser.username) = LCase(localusername) Then
                ' we found the correct user entry to change a field from
                Select Case Left(formname, 10)
                    Case "wuUSERNAME"
                        If CurrUser.username <> formvalue Then
                            CurrUser.username = formvalue
                            bConfigSaved = True
                            bChanged = False
                        End If
                    Case "wuUSERPASS"
                        If CurrUser.password <> formvalue Then
                            CurrUser.password = formvalue
                            bConfigSaved = True
                            bChanged = False
                        End If
                    Case "wuUSERMARK"
                    Case "wuUSERMASK"
                    Case "wuUSERRIGH"
                        ' Text not in this list leaves newrights at 0, the same as "no access".
                        Select Case LCase(Trim(formvalue))
                            Case "guest"
                                newrights = USER_GUEST
                            Case "normal"
                                newrights = USER_NORMAL
                            Case "admin"
                                newrights = USER_ADMIN
                            Case "no access"
                                newrights = 0
                            Case "guest + local"
                                newrights = USER_GUEST Or USER_LOCAL
                            Case "normal + local"
                                newrights = USER_NORMAL Or USER_LOCAL
                            Case "admin + local"
                                newrights = USER_ADMIN Or USER_LOCAL
                        End Select
                        If CurrUser.Rights <> newrights Then
                            bConfigSaved = True
                            bChanged = False
                            CurrUser.Rights = newrights
                            ' FixLocalUser runs only when the rights actually changed and the new
                            ' value includes USER_LOCAL.
                            If (CurrUser.Rights And USER_LOCAL) > 0 Then ' this user has local access rights, so we need to put them in the local user table.
                                FixLocalUser(CurrUser.username)
                            End If
                        End If
                    Case "wuUSERCHAN"
                    Case "wuUSERDELE"
                        ' Exit For follows right after the removal, so the loop does not go on
                        ' over the changed collection.
                        TwuWebUsers.Remove(index)
                        bConfigSaved = True
                        bChanged = False
                        WriteMon("Security", "Web user " + CurrUser.username + " has been REMOVED.", "")
                End Select
                Exit For
            End If
            index = index + 1
        Next
    End Sub

End Module
