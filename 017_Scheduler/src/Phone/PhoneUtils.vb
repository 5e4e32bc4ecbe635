' Helpers of the phone system that its callers read as members of the program's utility module.
Partial Module Global_Utils

    ''' <summary>
    ''' True when one of the contact's phone numbers is a pattern ("?" stands for any digit, "@"
    ''' for leading or trailing digits), so number matching tries the exact entries first.
    ''' </summary>
    Public Function HasWildCard(ByVal contact As clsContact) As Boolean
        If contact Is Nothing Then Return False
        For Each n As String In New String() {contact.home_phone, contact.home_phone_2, contact.cell_phone, contact.cell_phone_2,
                                              contact.business_phone, contact.business_phone_2, contact.fax_home, contact.fax_work}
            If n IsNot Nothing AndAlso (n.Contains("?") OrElse n.Contains("@")) Then Return True
        Next
        Return False
    End Function

End Module
