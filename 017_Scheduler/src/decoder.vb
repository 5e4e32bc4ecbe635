''' <summary>
''' One fetched message. New sets every string field to "", so callers can concatenate without
''' checking for Nothing.
''' </summary>
Class mentry
    Public handled As Boolean
    Public mbody As String
    Public mdate As String
    Public mindex As Integer
    Public subject As String
    Public from As String
    Public id As String
    Public server_index As Integer

    Public Sub New()
        Me.handled = False
        Me.mbody = ""
        Me.mdate = ""
        Me.subject = ""
        Me.from = ""
        Me.id = ""
    End Sub
End Class


#Region " Quoted-Printable Encoding Class "

''' <summary>
''' Provides functions for decoding quoted-printable encoded strings.
''' </summary>
Public MustInherit Class QuotedCoding

    ''' <summary>
    ''' Returns an array of bytes decoded from a quoted-printable
    ''' string. Soft line breaks ("=" + vbCrLf) are dropped, "=XX"
    ''' sequences are turned into the byte they name and "_" becomes a space.
    ''' </summary>
    ''' <param name="s">String to decode</param>
    ''' <returns>Decoded array of bytes</returns>
    Public Shared Function GetByteArray(ByVal s As String) As Byte()
        ' Each output byte consumes at least one input character, so s.Length + 1 bytes is always
        ' enough.
        Dim a(s.Length) As Byte ' The result is never longer than the input
        Dim bi As Integer = 0   ' byte array index
        For i As Integer = 0 To s.Length - 1
            If s.Chars(i) = "=" Then
                ' An "=" within the last two characters makes Chars throw. A pair that is not hex
                ' makes Convert.ToByte throw.
                If s.Chars(i + 1) = ControlChars.Cr And s.Chars(i + 2) = ControlChars.Lf Then
                    ' soft CrLf
                Else
                    a(bi) = Convert.ToByte(s.Substring(i + 1, 2), 16)
                    bi += 1
                End If
                ' The two characters after "=" are skipped in both branches. For example, "=41"
                ' gives byte 65.
                i += 2
            ElseIf s.Chars(i) = "_" Then
                ' Special case in encoded headers mail attribute
                a(bi) = 32
                bi += 1
            Else
                ' Characters above 255 make Convert.ToByte throw an OverflowException.
                a(bi) = Convert.ToByte(s.Chars(i))
                bi += 1
            End If
        Next

        ' When bi is 0, result(-1) gives an empty array.
        Dim result(bi - 1) As Byte ' Allocate the exact size of the result
        Array.Copy(a, result, bi) ' Copy the data
        Return result
    End Function

    Public Shared Function DecodeOne(ByVal s As String) As String

        Const SPLITCHAR As Char = CChar("?")

        ' An encoded word "=?charset?enc?text?=" splits into "=", charset, encoding, text and "=".
        ' The encoding letter is compared case-sensitively.
        Dim c() As String = s.Split(SPLITCHAR)
        If Not c(0).Equals("=") Then Return s
        Dim content() As Byte
        If c(2) = "Q" Then
            '= Quoted-Printable-encoding
            content = GetByteArray(c(3))
        ElseIf c(2) = "B" Then
            '= Base64-encoding
            content = Convert.FromBase64String(c(3))
        Else
            'Unknown encoding!
            Return s
        End If
        ' GetEncoding throws for an unknown charset name.
        Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding(c(1))
        Return e.GetString(content)

    End Function

    ''' <summary>
    ''' Decodes Mime string
    ''' </summary>
    ''' <param name="s">Mime encoded String</param>
    ''' <returns>Mime decoded string</returns>
    ''' <remarks></remarks>
    Public Shared Function Decode(ByVal s As String) As String

        Const BeginString As String = "=?"
        Const EndString As String = "?="

        Dim sb As New System.Text.StringBuilder
        Dim iPosCrawl As Integer = 0 'Pos of latest handled character
        Dim iPosBegin As Integer
        Dim iPosEnd As Integer

        Do
            iPosBegin = s.IndexOf(BeginString, iPosCrawl)
            If iPosBegin = -1 Then
                sb.Append(s, iPosCrawl, s.Length - iPosCrawl)
                Decode = sb.ToString
                Exit Do
            End If
            iPosEnd = s.IndexOf("?", iPosBegin + 2) ' end of charset
            If iPosEnd <> -1 Then iPosEnd = s.IndexOf("?", iPosEnd + 1) ' end of encoding
            If iPosEnd <> -1 Then iPosEnd = s.IndexOf(EndString, iPosEnd + 1)
            ' With no closing "?=", the whole input is returned unchanged, including any words
            ' already decoded.
            If iPosEnd = -1 Then
                Decode = s 'Invalid encoded text
                Exit Do
            Else
                'Append text before decoded text
                sb.Append(s, iPosCrawl, iPosBegin - iPosCrawl)
                'Append decoded text
                sb.Append(DecodeOne(s.Substring(iPosBegin, iPosEnd - iPosBegin + 2)))
                iPosBegin = iPosEnd + 2
                ' Scanning resumes after "?=", so text between encoded words, whitespace included,
                ' is copied as it is.
                iPosCrawl = iPosEnd + 2
            End If
        Loop

    End Function

End Class

#End Region
