' Builds the HTML table for the location (sunrise/sunset) settings page and returns it as one
' string. It chooses between the temp values already held and a fresh load, then finds which entry
' of LocPairs matches TlocLocation so the dropdown can mark it. It emits one row each for
' location, latitude with sunset, longitude with sunrise, and timezone, alternating the row style.
Option Strict Off
Option Explicit On
Partial Friend Module Web_UI_Config

    Friend Function GetConfPage_Location(ByRef pagetype As Short) As String

        Dim strB As New Classes.clsString
        Dim loop1 As Integer
        Dim iLength As Integer
        Dim iLoc As Integer = 0

        ' Any run-time error is skipped, so a failing call leaves its variable unchanged and
        ' rendering continues.
        On Error Resume Next
        LoadSSLocations()
        'Configuration form
        If bChanged And (Not bConfigSaved) Then
            'Either user changed value or did a save
            'Use the temp values
        Else
            'First time anyone loaded this page
            GetConfTempValues(pagetype)
        End If


        ' If UBound fails, iLength stays 0, the search loop below never runs, and the dropdown
        ' gets a length of 0.
        iLength = UBound(LocPairs)
        Err.Clear()
        ' The search starts at index 1, so entry 0 is never matched. With no match the loop runs
        ' out and loop1 ends one past the end, e.g. UBound 3 gives 4, which is passed to the
        ' dropdown as the selected index.
        For loop1 = 1 To iLength
            If TlocLocation = LocPairs(loop1).Value Then Exit For
        Next loop1

        strB.Add(Global_Utils.HTML_StartTable(0, 1, 100))
        strB.Add("<tr>")
        strB.Add(Global_Utils.HTML_StartCell("tableheader", 4, 3, True, 0))

        strB.Add("Location (Sunrise/Sunset) Settings")
        strB.Add("</td>")
        strB.Add("</tr>" & vbCrLf)

        strB.Add("<tr>")

        ' iLoc is still 0 here, so this row uses the same TROddEven style as the header.
        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 1, True, 0))
        strB.Add("Location: ")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 3, 2, True, 0))

        strB.Add(Global_Utils.FormDropDown("", "locLocation", LocPairs, iLength, loop1, False, False))

        strB.Add("</td>")

        strB.Add("</tr>" & vbCrLf)

        ' Xor 1 flips iLoc between 0 and 1, so the latitude, longitude and timezone rows get
        ' styles 1, 0 and 1.
        iLoc = iLoc Xor 1
        strB.Add("<tr>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 1, True, 0))
        strB.Add("&nbsp;&nbsp;&nbsp;Latitude:&nbsp;")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, False, 0))

        strB.Add("(Enter northern hemisphere as a positive value, southern hemisphere as a negative value)&nbsp;")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, True, 0))

        strB.Add(Global_Utils.FormTextBox("", "locLatitude", TlocLatitude, 6))

        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, True, 0))
        strB.Add("&nbsp;Sunset:&nbsp;" & gSunset)

        strB.Add("</td>")

        strB.Add("</tr>" & vbCrLf)
        iLoc = iLoc Xor 1
        strB.Add("<tr>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 1, True, 0))
        strB.Add("Longitude:&nbsp;")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, False, 0))

        strB.Add("(Enter western hemisphere as a positive value, eastern hemisphere as a negative value)&nbsp;")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, True, 0))

        strB.Add(Global_Utils.FormTextBox("", "locLongitude", TlocLongitude, 6))

        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 2, True, 0))
        strB.Add("Sunrise:&nbsp;" & gSunrise)
        strB.Add("</td>")

        strB.Add("</tr>" & vbCrLf)
        iLoc = iLoc Xor 1
        strB.Add("<tr>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 1, 1, True, 0))
        strB.Add("Timezone:&nbsp;")
        strB.Add("</td>")

        strB.Add(Global_Utils.HTML_StartCell(TROddEven(iLoc), 3, 2, True, 0))

        strB.Add(gTimeZone)
        strB.Add("</td>")

        strB.Add("</tr>" & vbCrLf)

        strB.Add("</table>" & vbCrLf)
        ' The returned string holds only this table; the page around it is built elsewhere.
        GetConfPage_Location = strB.value
    End Function

End Module
