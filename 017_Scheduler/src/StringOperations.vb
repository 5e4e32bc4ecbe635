#Region " UU Encoding "

''' <summary>
''' Conversions use Encoding.Default, the system ANSI code page, so results depend on the machine's
''' locale.
''' </summary>
Public MustInherit Class StringOperations

    ''' <summary>
    ''' Returns the byte array representation of a string
    ''' </summary>
    ''' <param name="s">String to return an array for</param>
    ''' <returns>Byte array</returns>
    Public Shared Function GetByteArray(ByVal s As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(s)
    End Function

    ''' <summary>
    ''' Returns a string from a byte array
    ''' </summary>
    ''' <param name="data">Byte array</param>
    ''' <returns>String</returns>
    Public Shared Function GetString(ByVal data As Byte()) As String
        Return System.Text.Encoding.Default.GetString(data)
    End Function

    ''' <summary>
    ''' Converts a string to a character set
    ''' </summary>
    ''' <param name="text">String to convert</param>
    ''' <param name="charset">Charset to convert to</param>
    ''' <returns>Converted string</returns>
    Public Shared Function Change(ByVal text As String, ByVal charset As String) As String
        ' A charset that is Nothing or empty leaves the text unchanged.
        If charset Is Nothing Or charset = "" Then Return text

        ' The text is turned back into ANSI bytes, and those bytes are then reread as the named
        ' charset. An unknown charset name makes GetEncoding throw.
        Dim data As Byte() = System.Text.Encoding.Default.GetBytes(text)

        Dim sb As Char() = System.Text.Encoding.GetEncoding(charset).GetChars(data)

        Return New String(sb)
    End Function

End Class

#End Region
