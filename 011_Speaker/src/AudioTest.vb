''' <summary>
''' Builds a string at run time from a fixed byte array by turning each byte into a character, using
''' en-US culture, and returns the result.
''' </summary>
Module AudioTest

    Friend Function Assemble3() As String
        Dim arr() As Byte = New Byte() {&H50, &H4C, &H41, &H43, &H45, &H48, &H4F, &H4C, &H44, &H45, &H52}
        Dim strreturn As String = ""

        Dim cultureinfo As New Globalization.CultureInfo("en-US")
        For i As Integer = 0 To UBound(arr)
            strreturn &= Convert.ToChar(Chr(arr(i)), cultureinfo)
        Next

        Return strreturn
    End Function
End Module
