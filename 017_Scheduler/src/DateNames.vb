Imports System.Globalization

Partial Module Global_Utils

    ''' <summary>
    ''' The names of the week days, Sunday first, so that a DayOfWeek value indexes its name. The
    ''' names are the English ones that the voice commands use; LowerCase gives them in lower case
    ''' (as spoken words are compared), Abbreviated the three-letter forms.
    ''' </summary>
    Friend Function GetDayNameArray(ByVal LowerCase As Boolean, ByVal Abbreviated As Boolean) As String()
        Dim names() As String
        If Abbreviated Then
            names = CType(CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedDayNames.Clone, String())
        Else
            names = CType(CultureInfo.InvariantCulture.DateTimeFormat.DayNames.Clone, String())
        End If
        If LowerCase Then
            For i As Integer = 0 To UBound(names)
                names(i) = names(i).ToLower
            Next
        End If
        Return names
    End Function

    ''' <summary>
    ''' The twelve month names, January first, in the same English form as GetDayNameArray.
    ''' </summary>
    Friend Function GetMonthNameArray(ByVal LowerCase As Boolean, ByVal Abbreviated As Boolean) As String()
        Dim names(11) As String
        For i As Integer = 0 To 11
            If Abbreviated Then
                names(i) = CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames(i)
            Else
                names(i) = CultureInfo.InvariantCulture.DateTimeFormat.MonthNames(i)
            End If
            If LowerCase Then names(i) = names(i).ToLower
        Next
        Return names
    End Function

End Module
