' Provides a natural-order string comparison, an asynchronous file downloader that exposes
' progress and completion through public fields, and a few plain data holders. The comparer walks
' both strings in step, comparing letters case-insensitively and other characters by code, and
' hands each pair of digit runs to CompareNum, which uses ScanNumEnd to measure them and moves the
' caller's positions past the run. The downloader must be constructed before use so its handlers
' are wired; callers poll busy, percent and done while the download runs.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Web
Imports System.Windows
Imports HomeSeerAPI
Imports System.Management
Imports HomeSeer.PluginSdk
Imports RssToolkit.Rss
Imports System.Net.NetworkInformation
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices.Identification



Partial Module Global_Utils

    Partial Public Class StringLogicalComparer
        ''' <summary>
        ''' Returns negative, zero or positive like a standard comparer. Nothing sorts before empty,
        ''' and empty sorts before any text, so for example Compare("", "a") returns -1.
        ''' </summary>
        Public Shared Function Compare(s1 As String, s2 As String) As Integer
            If s1 Is Nothing AndAlso s2 Is Nothing Then
                Return 0
            ElseIf s1 Is Nothing Then
                Return -1
            ElseIf s2 Is Nothing Then
                Return 1
            ElseIf s1.Equals(String.Empty) AndAlso s2.Equals(String.Empty) Then
                Return 0
            ElseIf s1.Equals(String.Empty) Then
                Return -1
            ElseIf s2.Equals(String.Empty) Then
                Return 1
            End If

            ' These flags hold letter-or-digit here, not digit only: a string opening with such a
            ' character sorts after one opening with punctuation or a space, so "_x" comes before
            ' "a".
            Dim thisIsDigit = Char.IsLetterOrDigit(s1, 0)
            Dim otherIsDigit = Char.IsLetterOrDigit(s2, 0)

            If thisIsDigit AndAlso Not otherIsDigit Then
                Return 1
            ElseIf Not thisIsDigit AndAlso otherIsDigit Then
                Return -1
            End If

            Dim s1Pos = 0
            Dim s2Pos = 0
            Dim result = 0

            Do
                thisIsDigit = Char.IsDigit(s1, s1Pos)
                otherIsDigit = Char.IsDigit(s2, s2Pos)

                ' Within the loop a non-letter sorts before a letter, and a digit sorts before any
                ' non-digit.
                If Not thisIsDigit AndAlso Not otherIsDigit Then
                    Dim thisIsLetter = Char.IsLetter(s1, s1Pos)
                    Dim otherIsLetter = Char.IsLetter(s2, s2Pos)

                    If (thisIsLetter AndAlso otherIsLetter) OrElse (Not thisIsLetter AndAlso Not otherIsLetter) Then
                        If thisIsLetter AndAlso otherIsLetter Then
                            result = Char.ToLower(s1(s1Pos)).CompareTo(Char.ToLower(s2(s2Pos)))
                        Else
                            result = s1(s1Pos).CompareTo(s2(s2Pos))
                        End If

                        If result <> 0 Then
                            Return result
                        End If
                    ElseIf Not thisIsLetter AndAlso otherIsLetter Then
                        Return -1
                    ElseIf thisIsLetter AndAlso Not otherIsLetter Then
                        Return 1
                    End If
                ElseIf thisIsDigit AndAlso otherIsDigit Then
                    ' CompareNum advances s1Pos and s2Pos by reference to the last digit of each
                    ' run, so the increments below step past the whole number. For example,
                    ' "file2" against "file10" reaches here at index 4 and returns -1.
                    result = CompareNum(s1, s1Pos, s2, s2Pos)

                    If result <> 0 Then
                        Return result
                    End If
                ElseIf thisIsDigit Then
                    Return -1
                ElseIf otherIsDigit Then
                    Return 1
                End If

                s1Pos += 1
                s2Pos += 1

                ' If both strings end together they are equal. If only s1 ends, it is a prefix of
                ' s2 and sorts first. Leaving the loop because s2 ended gives the final 1.
                If (s1Pos >= s1.Length AndAlso s2Pos >= s2.Length) Then
                    Return 0
                ElseIf s1Pos >= s1.Length Then
                    Return -1
                End If
            Loop While s2Pos < s2.Length

            Return 1
        End Function

        ''' <summary>
        ''' Both positions must point at a digit. Numbers are compared by value: a shorter
        ''' significant part is smaller, so "9" &lt; "12".
        ''' </summary>
        Private Shared Function CompareNum(s1 As String, ByRef i1 As Integer, s2 As String, ByRef i2 As Integer) As Integer
            Dim nzStart1 = i1, nzStart2 = i2
            Dim end1 = i1, end2 = i2
            ScanNumEnd(s1, i1, end1, nzStart1)
            ScanNumEnd(s2, i2, end2, nzStart2)
            Dim start1 = i1
            i1 = end1 - 1
            Dim start2 = i2
            i2 = end2 - 1

            Dim nzLength1 = end1 - nzStart1
            Dim nzLength2 = end2 - nzStart2

            ' Equal significant lengths fall through to a digit-by-digit comparison. j2 moves in
            ' step with j1, which is valid because the two lengths match.
            If nzLength1 < nzLength2 Then
                Return -1
            ElseIf nzLength1 > nzLength2 Then
                Return 1
            Else
                Dim j1 = nzStart1
                Dim j2 = nzStart2

                While j1 <= i1
                    Dim c1 = s1(j1)
                    Dim c2 = s2(j2)
                    Dim result = c1.CompareTo(c2)
                    If result <> 0 Then
                        Return result
                    End If
                    j1 += 1
                    j2 += 1
                End While

                ' Equal values are ordered by leading zeros, with more zeros first. For "007"
                ' against "7", the full lengths are 3 and 1, so -1 is returned.
                Dim fullLength1 = end1 - start1
                Dim fullLength2 = end2 - start2

                If fullLength1 = fullLength2 Then
                    Return 0
                ElseIf fullLength1 > fullLength2 Then
                    Return -1
                Else
                    Return 1
                End If
            End If
        End Function

        ''' <summary>
        ''' Sets [end] to one past the last digit, stopping at a non-digit or at the end of the
        ''' string. Sets nzStart to the first non-zero digit; for an all-zero run such as "000",
        ''' nzStart ends equal to [end], so its significant length is 0.
        ''' </summary>
        Private Shared Sub ScanNumEnd(s As String, start As Integer, ByRef [end] As Integer, ByRef nzStart As Integer)
            nzStart = start
            [end] = start
            Dim countZeros As Boolean = True

            While Char.IsDigit(s, [end])
                If countZeros AndAlso s([end]).Equals("0"c) Then
                    nzStart += 1
                Else
                    countZeros = False
                End If
                [end] += 1
                If [end] >= s.Length Then
                    Exit While
                End If
            End While
        End Sub
    End Class

    ''' <summary>
    ''' busy is true from the start of DownloadData until completion or a synchronous failure.
    ''' percent follows the progress events.
    ''' </summary>
    Public Class WebDownloadFileWithProgress
        Public busy As Boolean = False
        Private WithEvents wc As New WebClient
        Public percent As Integer
        Public done As Boolean

        Public Sub Cancel()
            wc.CancelAsync()
        End Sub

        Public Sub DownloadData(ByVal url As String, ByVal user As String, ByVal pass As String, ByVal filepath As String)
            Try
                busy = True
                Dim downloadUri As Uri
                Dim useCredentials As Boolean
                ' Credentials are set only when a user name is given; otherwise wc keeps whatever
                ' it already had.
                If user = "" Then
                    useCredentials = False
                Else
                    useCredentials = True
                End If
                If useCredentials Then
                    Me.wc.Credentials = New System.Net.NetworkCredential(user, pass, "")
                End If

                downloadUri = New Uri(url)
                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")

                wc.DownloadFileAsync(downloadUri, filepath)

            Catch ex As Exception
                ' Exceptions raised before the async start, such as a malformed URL in New Uri,
                ' only clear busy; done is left as it was.
                busy = False
            End Try

        End Sub

        ''' <summary>
        ''' Handler wiring happens here, so the progress and completion fields update only on
        ''' instances built through this constructor.
        ''' </summary>
        Public Sub New()
            AddHandler wc.DownloadFileCompleted, AddressOf Me.DownloadCompleted
            AddHandler wc.DownloadProgressChanged, AddressOf Me.DownloadProgress
        End Sub

        Private Sub DownloadProgress(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
            percent = e.ProgressPercentage
            Console.WriteLine("Download: " & percent.ToString)
        End Sub

        ''' <summary>
        ''' This runs after success, failure and cancellation alike; done is set only when the file
        ''' came whole (no error, not cancelled), busy is cleared in every case.
        ''' </summary>
        Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
            Try
                busy = False
                done = e.Error Is Nothing AndAlso Not e.Cancelled
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", "Error downloading file: " & ex.Message)
                busy = False
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Plain pair of a drive name and a space figure; this code fills neither.
    ''' </summary>
    Public Class DriveSpace
        Public drive As String
        Public space As Long
    End Class

    Public Structure ImageDimensions
        Dim Width As Integer
        Dim Height As Integer
    End Structure

End Module

''' <summary>
''' Name/value pair; both fields default to empty strings and the constructor overwrites them.
''' </summary>
Public Class dropPair
    Public name As String = ""
    Public value As String = ""
    Sub New(ByVal p_name As String, ByVal p_value As String)
        name = p_name
        value = p_value
    End Sub
End Class

''' <summary>
''' Field-only record of a menu entry with no behaviour of its own.
''' </summary>
Public Class UserMenu
    Public TopLevel As String
    Public Name As String
    Public Link As String
    Public index As Integer
End Class
