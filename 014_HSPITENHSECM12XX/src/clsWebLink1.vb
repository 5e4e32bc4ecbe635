Public Structure Pair
    Public Name As String
    Public Value As String
End Structure
''' <summary>
''' Values are bit flags. Each _Local combination adds User_Local (4): 5 = 1 + 4, 6 = 2 + 4, 12 = 8
''' + 4.
''' </summary>
Public Enum UserRight As Integer
    User_Guest = 1
    User_Admin = 2
    User_Local = 4
    User_Normal = 8
    User_Guest_Local = 5
    User_Admin_Local = 6
    User_Normal_Local = 12
    User_Invalid = -1
End Enum
Public Class clsWebLink1
    Public link As String
    Public linktext As String
    Public page_title As String
    Public lPairs As Long
    Public tPair() As Pair

    ' This function manually generates an HTML page with a table inside a form inside a 
    ' table and returns it as a string.
    Public Function GenPage(ByRef lnk As String) As String
        Dim s As New System.Text.StringBuilder
        Dim row_even As Short = 0
        Dim sRowClass(1) As String
        Dim r As Short

        sRowClass(0) = "tableroweven"
        sRowClass(1) = "tablerowodd"

        ' Form the header
        s.Append(HTMLPublic.HTML_StartForm(""))

        s.Append(HTMLPublic.HTML_StartTable(0, 0, 60, 0))

        ' Now add a header row to the table
        s.Append("<tr>")
        s.Append(HTMLPublic.HTML_StartCell("tableheader", 6, 0, True))
        s.Append("Sample Table Inside A Web Form")
        s.Append("</td>")
        s.Append("</tr>" & vbCrLf)

        ' Embolden a cell in the table
        s.Append("<tr>")
        s.Append(HTMLPublic.HTML_StartCell("tablecolumn", 3, 0, True))
        s.Append("This Covers 3 Columns In My Table")
        s.Append("</td>")
        s.Append(HTMLPublic.HTML_StartCell("tablecolumn", 3, 0, True))
        s.Append("And this covers the OTHER 3")
        s.Append("</td>")
        s.Append("</tr>" & vbCrLf)

        ' Put a button that will launch a web page in a new window
        s.Append("<tr>")
        s.Append(HTMLPublic.HTML_StartCell("", 6, 3, False))
        s.Append(HTMLPublic.FormButton("LaunchButton", "HomeSeer New Window", "Go to the HomeSeer site in a new browser.", "", "formbutton", True))
        s.Append("</td>")
        s.Append("</tr>" & vbCrLf)
        ' row_even flips between 0 and 1 and indexes sRowClass. The two button rows flip it twice,
        ' so the first numbered row starts with "tableroweven".
        row_even = row_even Xor 1

        ' Add a button to the table
        s.Append("<tr>")
        s.Append(HTMLPublic.HTML_StartCell("", 6, 2, False))
        s.Append(HTMLPublic.FormButton("This button has this string as a value.", "DummyButton", "Click me to see my value in the log.", "", "formbutton", True))
        s.Append("</td>")
        s.Append("</tr>" & vbCrLf)
        row_even = row_even Xor 1

        ' Generate the rest of the table
        For r = 0 To 5
            s.Append("<tr>")
            s.Append(HTMLPublic.HTML_StartCell(sRowClass(row_even), r + 1, 1, False))
            s.Append("This is row " & (r + 1).ToString)
            s.Append("</td>")
            If r < 5 Then
                ' The second cell takes the opposite class to its row. Its argument 5 - r plus the
                ' first cell's r + 1 always totals 6, the header's value. The last row (r = 5) has
                ' only its first cell, which is already at 6.
                s.Append(HTMLPublic.HTML_StartCell(sRowClass(row_even Xor 1), 5 - r, 3, False))
                s.Append("Hello")
                s.Append("</td>")
            End If
            s.Append("</tr>" & vbCrLf)
            row_even = row_even Xor 1
        Next r

        s.Append("</table>" & vbCrLf)
        ' This adds the referring URL to the form data so that when the user clicked on
        ' the link, we know who sent them here.  It is a HOMESEER standard
        ' That you must follow for your forms to behave properly.
        s.Append(HTMLPublic.AddHidden("ref_page", link))

        s.Append("</form>" & vbCrLf)

        ' You return a string with the HTML page content in it.
        GenPage = s.ToString
    End Function

    ' In this function, we process the form data the user entered and return the next page
    ' to display in HTML format.
    Public Function PagePut(ByRef data As String) As String
        Dim p As Short
        Dim dummybutton_pressed As Boolean = False

        HTMLPublic.GetFormData(data, lPairs, tPair)

        ' With no pairs, nothing is logged or launched.
        If lPairs > 0 Then

            ' Loop through the values returned in the form
            For p = 0 To lPairs - 1
                ' The flag is set only by the pair named LaunchButton. The launch happens once
                ' after the loop, even if that pair repeats.
                If (tPair(p).Name = "LaunchButton") Then
                    dummybutton_pressed = True
                ElseIf (tPair(p).Value.Trim.ToLower = "dummybutton") Then
                    hs.WriteLog(IFACE_NAME, "The value of the Dummy Button is " & tPair(p).Name)
                End If
            Next p
        End If
        If (dummybutton_pressed) Then
            HTMLPublic.LaunchApp("http://HomeSeer.com", "", "")
        End If

        'The html page to which the user will be directed after the action is taken
        PagePut = ""
    End Function
End Class
