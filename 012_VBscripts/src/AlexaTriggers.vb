'This is a maintinance script to update my script trigger spreadsheet with all the other misc useful info

Imports System.IO

'=====================================================================================================================
Public Class AlexaTriggers
    ''' <summary>
    ''' Rebuilds the CSV from scratch on each run by probing sections Trigger1 through Trigger200 of
    ''' the INI file. A missing section yields empty strings and is skipped by the length test
    ''' below.
    ''' </summary>
    Public Sub Main(ByVal Parms As Object)
        Dim aString(10) As String
        aString(0) = ""     'initializes the variable
        If Parms.ToString.Contains("|") Then
            aString = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            aString(0) = Parms.ToString
        End If
        Dim objWriter As System.IO.StreamWriter
        Dim ThisTrigger As String
        Dim LinkAlexaText As String
        Dim LinkName As String
        Dim TriggerMode As String
        Dim ActionText As String
        Dim LinkType As String
        Dim TriggerDevice As String
        objWriter = System.IO.File.CreateText("d:\files\temp\AlexaTriggers.csv")
        objWriter.WriteLine("""Trigger"",""Mode"",""Text"",""Device"",""Action""")

        For zCount As Integer = 1 To 200
            ThisTrigger = "Trigger" & zCount.ToString.Trim
            LinkAlexaText = hs.GetINISetting(ThisTrigger, "AlexaText", "", "Jon00Alexa.ini")
            ' Doubled pipes are collapsed before splitting, so "a||b" gives two phrases rather
            ' than an empty one between them.
            Dim CheckText() As String = LinkAlexaText.Replace("||", "|").Split(Convert.ToChar("|"))
            ' Two-digit padding keeps rows in order; for example, trigger 7 is labelled "07 " plus
            ' its name. Numbers from 100 up print in full.
            LinkName = Format(zCount, "00") & " " & hs.GetINISetting(ThisTrigger, "Name", "", "Jon00Alexa.ini")
            TriggerMode = hs.GetINISetting(ThisTrigger, "Mode", "", "Jon00Alexa.ini")
            TriggerDevice = hs.GetINISetting(ThisTrigger, "Device", "", "Jon00Alexa.ini")
            LinkType = ""
            ActionText = ""
            ' Only one action is reported: RunEvent wins over RunScript, which wins over CAPI.
            Dim CheckActionText As String = hs.GetINISetting(ThisTrigger, "RunEvent", "", "Jon00Alexa.ini")
            If CheckActionText.Length > 0 Then
                LinkType = "Event= "
                ActionText = CheckActionText
            Else
                CheckActionText = hs.GetINISetting(ThisTrigger, "RunScript", "", "Jon00Alexa.ini")
                If CheckActionText.Length > 0 Then
                    LinkType = "Script= "
                    ActionText = CheckActionText
                Else
                    CheckActionText = hs.GetINISetting(ThisTrigger, "CAPI", "", "Jon00Alexa.ini")
                    If CheckActionText.Length > 0 Then
                        LinkType = "CAPI= "
                        ' Commas become apostrophes so the CAPI text stays in one CSV column.
                        ActionText = CheckActionText.Replace(",", "'")
                    End If
                End If
            End If

            ' Triggers with no phrase, or a phrase of a single character, are left out.
            If LinkAlexaText.Length > 1 Then
                For Each WorkText As String In CheckText
                    objWriter.WriteLine(LinkName & "," & TriggerMode & "," & WorkText & "," & TriggerDevice & "," & LinkType & ActionText)
                    'only put the link name on the first line
                    LinkName = ""
                    ' Mode, device and action are cleared too, so each trigger's details appear
                    ' only on its first phrase row.
                    TriggerMode = ""
                    ActionText = ""
                    LinkType = ""
                    TriggerDevice = ""
                Next
            End If
        Next
        ' Closing flushes the buffered rows; the file is only complete after this call.
        objWriter.Close()
    End Sub
End Class
'=====================================================================================================================
