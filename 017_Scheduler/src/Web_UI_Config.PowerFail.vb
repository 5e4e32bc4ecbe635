' Builds the HTML table for the power-failure recovery part of the configuration page. It calls
' GetConfTempValues unless bChanged is set and bConfigSaved is not, then adds four rows to one
' string builder. Each row's control is named pwEventRecover, pwHours, pwNoScripts or pwDelay and
' is seeded from the matching Tpw value.
Option Strict Off
Option Explicit On 
Imports Scheduler.Classes.clsIniClass
Imports Scheduler.Classes.clsDeviceClass
Imports Scheduler.Classes.clsEventClass


Partial Module Web_UI_Config

    Function GetConfPage_Powerfail(ByRef pagetype As Short) As String
        Dim stb As New Classes.clsString
        Dim i As Integer
        Dim url As String
        ' Both dropdowns share this list: index 0 is Yes/YES and index 1 is No/NO.
        Dim pair(1) As pair
        pair(0).Name = "Yes"
        pair(0).Value = "YES"
        pair(1).Name = "No"
        pair(1).Value = "NO"
        url = ""

        'This will load all the device settings from the ini file so if we have not made changes, reload from the file and overwrite Temp settings
        On Error Resume Next
        If bChanged = True And bConfigSaved = False Then
            'just keep current (temp) settings
        Else
            GetConfTempValues(pagetype)
        End If
        stb.Add(HTML_StartTable())
        stb.Add("<tr>")
        stb.Add(HTML_StartCell("tableheader", 8, 3))
        stb.Add("Power Failure Recovery Settings")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add("<tr>")
        stb.Add(HTML_StartCell("tablerowodd", 7, 2))
        stb.Add("Enable event catch-up upon power restoration: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell("tablerowodd", 1, 2))
        ' Index 0 (Yes) is selected only when TpwEventRecover equals 1; any other value, such as 0
        ' or 2, selects No.
        stb.Add(FormDropDown("", "pwEventRecover", pair, 2, IIf(TpwEventRecover = 1, 0, 1), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add("<tr>")
        stb.Add(HTML_StartCell("tableroweven", 7, 2))
        stb.Add("Number of hours to catch-up: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell("tableroweven", 1, 2))
        stb.Add(FormTextBox("", "pwHours", TpwHours.ToString(), 2))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add("<tr>")
        stb.Add(HTML_StartCell("tablerowodd", 7, 2))
        stb.Add("Allow scripts to run during recovery?: ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell("tablerowodd", 1, 2))
        ' Here the mapping runs the other way: TpwNoScripts 0 selects Yes (scripts allowed), and
        ' any nonzero value selects No.
        stb.Add(FormDropDown("", "pwNoScripts", pair, 2, IIf(TpwNoScripts = 0, 0, 1), False, False))
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add("<tr>")
        stb.Add(HTML_StartCell("tableroweven", 7, 2))
        stb.Add("At startup, delay recovery by ")
        stb.Add("</td>")
        stb.Add(HTML_StartCell("tableroweven", 1, 2))
        stb.Add(FormTextBox("", "pwDelay", TpwDelay.ToString(), 3))
        stb.Add("&nbsp;seconds.")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add("</table>" & vbCrLf)
        ' Every row was closed before the table end tag, so this string is a complete table.
        Return stb.value
    End Function

End Module
