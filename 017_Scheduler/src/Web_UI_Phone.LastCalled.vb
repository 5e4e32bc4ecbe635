Imports System.Web
Partial Module Web_UI_Phone

#Region "Page Builder Functions"

    Private Function FormatLastCalled(ByRef LC As Date) As String
        Dim sLC As String = ""
        Dim iYears As Short
        sLC = FormatDateTime(LC, DateFormat.GeneralDate)
        ' GeneralDate drops a midnight time, so this matches only that date at midnight, in
        ' month/day/year cultures.
        If sLC = "12/30/1899" Then
            Return "Not Available"
        End If
        'first, get the date prefix
        sLC = GetDatePrefix(LC)
        'then get the difference in years between now and the last called date
        iYears = DateDiff(DateInterval.Year, LC, Now)
        If sLC <> "" Then
            'this date is a special case so return the date prefix added to the time.
            Return sLC & ", " & FormatDateTime(LC, DateFormat.LongTime)
        End If
        'unless the difference in years is zero we always want to return the year value
        If iYears = 0 Then
            ' Zero means the same calendar year, not within twelve months; DateDiff counts year
            ' boundaries.
            Return Format(LC, "dddd, MMMM d, h:mm:ss tt")
        Else
            Return Format(LC, "ddd, MMM d, yyyy h:mm:ss tt")
        End If
    End Function

#End Region

End Module
