' Expands placeholder tokens that start with "$" in a piece of text. It also classifies log
' messages as errors or warnings by looking for whole words. ReplacementVariables copies the input
' into one working string and runs a fixed series of passes over it: global variables, counters,
' timers, time/date, last email sender, and then device value, status and text looked up by
' address, code or reference. Each pass has its own Try/Catch that reports failures through
' WriteMon, so a failure in one pass leaves that pass's tokens in place but still lets later
' passes run. Because later passes scan the whole working string, a value inserted by an earlier
' pass that itself contains a later-pass token is expanded too. The passes read the shared globals
' gTimeVarUS_EN and gDateVarUS_EN, and the sender pass may assign gLastEmailReceived.
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Module Global_Utils

    ''' <summary>
    ''' Returns the expanded text and never writes back to sIn, even though sIn is passed ByRef.
    ''' UseHTML only affects the device-status passes, which then insert StatusHTML instead of
    ''' Status.
    ''' </summary>
    Public Function ReplacementVariables(ByRef sIn As String, Optional ByVal UseHTML As Boolean = False) As String

        If sIn Is Nothing Then Return ""
        ' Text that is only whitespace comes back as an empty string, not as the original spaces.
        If sIn.Trim() = "" Then Return ""

        ' Every token handled below contains "$", so text without one skips all passes and is
        ' returned exactly as given, untrimmed.
        If sIn.Contains("$") = False Then
            Return sIn
        End If

        Dim sOut As String = sIn

        Try

            Dim jj As Integer = 0
            ' Each pass is capped at 50 iterations. This bounds the loop if a replacement value
            ' contains the same token again, or if a replacement leaves the text unchanged.
            While sOut.ToUpper.Contains("$$GLOBALVAR:") And jj < 50
                Dim idx As Integer = sOut.IndexOf("$$GLOBALVAR:", System.StringComparison.OrdinalIgnoreCase)
                ' The token runs from "$$GLOBALVAR:" (12 characters) through the next colon. For
                ' "x $$GLOBALVAR:abc: y", idx=2 and the closing colon is at 17, so the length is
                ' 17-2+1=16, giving "$$GLOBALVAR:abc:". With no closing colon, IndexOf returns -1,
                ' the length goes negative, and Substring throws into the Catch.
                Dim varexp As String = sOut.Substring(idx, (sOut.IndexOf(":", idx + 12) - idx) + 1)
                ' Strips the 12-character prefix and the trailing colon: a length of 16-13=3 gives
                ' "abc".
                Dim varname As String = varexp.Substring(12, varexp.Length - 13)
                ' varexp keeps the casing found in the text, so String.Replace matches it exactly,
                ' and every identical occurrence is replaced in one step.
                sOut = sOut.Replace(varexp, GetVar_Real(varname).ToString())
                jj += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try

        Try

            Dim jj As Integer = 0
            While sOut.ToUpper.Contains("$$COUNTER:") And jj < 50
                Dim idx As Integer = sOut.IndexOf("$$COUNTER:", System.StringComparison.OrdinalIgnoreCase)
                ' Same slicing as the global-variable pass, with the 10-character "$$COUNTER:"
                ' prefix. For example, "$$COUNTER:c1:" has length 13 and yields the name "c1" of
                ' length 13-11=2.
                Dim counterexp As String = sOut.Substring(idx, (sOut.IndexOf(":", idx + 10) - idx) + 1)
                Dim countername As String = counterexp.Substring(10, counterexp.Length - 11)
                ' Inserts the counter's Value. An unknown name that makes CounterGet fail lands in
                ' the Catch and stops this pass.
                sOut = sOut.Replace(counterexp, EventManager.CounterGet(countername).Value.ToString())
                jj += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try

        Try

            Dim jj As Integer = 0
            While sOut.ToUpper.Contains("$$TIMER:") And jj < 50
                Dim idx As Integer = sOut.IndexOf("$$TIMER:", System.StringComparison.OrdinalIgnoreCase)
                ' The prefix "$$TIMER:" is 8 characters. This pass must run before the "$$TIME"
                ' pass, because "$$TIMER:" contains "$$TIME" and would otherwise be partly
                ' overwritten by the current time.
                Dim timerexp As String = sOut.Substring(idx, (sOut.IndexOf(":", idx + 8) - idx) + 1)
                Dim timername As String = timerexp.Substring(8, timerexp.Length - 9)
                ' The timer result is evaluated at Now and formatted as two-digit fields joined as
                ' dd.hh:mm:ss. For example, 1 day 2 h 3 min 4 s becomes "01.02:03:04".
                sOut = sOut.Replace(timerexp, EventManager.TimerGet(timername)(Now).ToString("dd\.hh\:mm\:ss"))
                jj += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of timer variable: " & ex.Message)
        End Try

        Try

            Dim j As Integer = 0
            ' The "$$" forms are replaced before the "$" forms, because "$time" is a substring of
            ' "$$time". Replacing it first would leave a stray "$" in front of plain time text
            ' instead of the say-as wrapped form.
            While sOut.ToUpper.Contains("$$TIME") And j < 50
                If gTimeVarUS_EN = True Then
                    ' With gTimeVarUS_EN set, the time uses the fixed pattern "h:mm tt", so 14:05
                    ' is inserted as "2:05 PM". Otherwise the current culture's short time format
                    ' is used.
                    sOut = FindReplace(sOut, "$$time", "<say-as type=""time"">" & Format(TimeOfDay, "h:mm tt") & "</say-as>")
                Else
                    sOut = FindReplace(sOut, "$$time", "<say-as type=""time"">" & Now.ToShortTimeString & "</say-as>")
                End If
                j += 1
            End While

            j = 0
            While sOut.ToUpper.Contains("$$DATE") And j < 50
                If gDateVarUS_EN = True Then
                    ' With gDateVarUS_EN set, the date uses the fixed pattern "dddd, MMMM d yyyy"
                    ' (weekday, month name, day without a leading zero, year). Otherwise the
                    ' culture's long date format is used.
                    sOut = FindReplace(sOut, "$$date", "<say-as type=""date"">" & Format(Today, "dddd, MMMM d yyyy") & "</say-as>")
                Else
                    sOut = FindReplace(sOut, "$$date", "<say-as type=""date"">" & Now.ToLongDateString & "</say-as>")
                End If
                j += 1
            End While

            j = 0
            ' The plain forms insert the same time and date text as above, but without the say-as
            ' wrapper.
            While sOut.ToUpper.Contains("$TIME") And j < 50
                If gTimeVarUS_EN = True Then
                    sOut = FindReplace(sOut, "$time", Format(TimeOfDay, "h:mm tt"))
                Else
                    sOut = FindReplace(sOut, "$time", Now.ToShortTimeString)
                End If
                j += 1
            End While

            j = 0
            While sOut.ToUpper.Contains("$DATE") And j < 50
                If gDateVarUS_EN = True Then
                    sOut = FindReplace(sOut, "$date", Format(Today, "dddd, MMMM d yyyy"))
                Else
                    sOut = FindReplace(sOut, "$date", Now.ToLongDateString)
                End If
                j += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of date/time variables(" & Erl().ToString & "): " & ex.Message)
        End Try

        Try

            ' An empty sender is stored back into the global as "Unknown", so this call changes
            ' shared state that later callers will see.
            If gLastEmailReceived = "" Then gLastEmailReceived = "Unknown"

            Dim tsString As String = ""


            tsString = gLastEmailReceived
            ' Removes angle brackets from the sender text, so a bracketed sender is inserted as
            ' plain characters rather than as something that looks like markup.
            tsString = Replace(tsString, "<", "")
            tsString = Replace(tsString, ">", "")

            Dim j As Integer = 0
            While sOut.ToUpper.Contains("$FROM") And j < 50
                sOut = FindReplace(sOut, "$from", tsString)
                j += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of email from variable(" & Erl().ToString & "): " & ex.Message)
        End Try

        Try
            Dim j As Integer = 0

            ' Device passes use 1-based InStr positions. The token occupies positions
            ' startloc..startloc+5, and the name ends at the next colon.
            While sOut.ToUpper.Contains("$$DVA:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DVA:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                ' The search starts right after "$$DVA:". When there is no closing colon, InStr
                ' returns 0, the guard below fails, and the pass stops.
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    ' Index startloc+5 (0-based) is the first character after the prefix. For
                    ' "$$DVA:A1:", startloc=1 and endpos=9, so Substring(6, 2)="A1". The name is
                    ' taken from the uppercased text, so the address is looked up in upper case.
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        ' A lookup that throws is treated the same as a device that was not found.
                        dv = GetDeviceByAddress(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim nv As Double = 0

                    ' A missing device is inserted as the number -1, so callers cannot tell it
                    ' apart from a real value of -1.
                    If dv Is Nothing Then
                        nv = -1
                    Else
                        nv = dv.HSdevValue
                    End If

                    ' The token is rebuilt from the uppercased name and then replaced. Any Exit
                    ' While in this pass leaves the remaining "$$DVA:" tokens unexpanded.
                    sOut = FindReplace(sOut, "$$DVA:" & val & ":", nv.ToString)

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Address: " & ex.Message)
        End Try

        'replace device values by device code
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DVC:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DVC:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        ' Same parsing as the address pass, but the uppercased name is looked up
                        ' as a device code.
                        dv = GetDeviceByCode(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim nv As Double = 0

                    If dv Is Nothing Then
                        nv = -1
                    Else
                        nv = dv.HSdevValue
                    End If

                    sOut = FindReplace(sOut, "$$DVC:" & val & ":", nv.ToString)

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Code: " & ex.Message)
        End Try

        'replace device values by device reference
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DVR:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DVR:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Dim didint As Integer
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                    ' A reference must be numeric. "$$DVR::" or "$$DVR:abc:" ends the pass without
                    ' touching the text. Values too large for Int32 make Convert throw and also
                    ' end it.
                    If IsNumeric(val) = False Then Exit While
                    didint = Convert.ToInt32(val)
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        ' The numeric reference is converted to Int32 before the lookup.
                        dv = GetDeviceByRef(didint)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim nv As Double = 0

                    If dv Is Nothing Then
                        nv = -1
                    Else
                        nv = dv.HSdevValue
                    End If

                    sOut = FindReplace(sOut, "$$DVR:" & val & ":", nv.ToString)

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by reference: " & ex.Message)
        End Try

        'replace device status by device address
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DSA:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DSA:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        dv = GetDeviceByAddress(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim s As CAPI.CAPIStatus

                    If dv IsNot Nothing Then
                        ' Status text comes from CAPIGetStatus. UseHTML selects its HTML form, for
                        ' example when the result is shown on a web page.
                        s = CAPICode.CAPIGetStatus(dv)
                        If UseHTML Then
                            sOut = FindReplace(sOut, "$$DSA:" & val & ":", s.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSA:" & val & ":", s.Status)
                        End If
                    Else
                        ' Status and text passes insert the literal "Device Not Found" instead of
                        ' the -1 used by the value passes.
                        sOut = FindReplace(sOut, "$$DSA:" & val & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Address: " & ex.Message)
        End Try

        'replace device status by device code
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DSC:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DSC:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        ' The uppercased name is looked up by device code, and the status replaces
                        ' the token in the same way as the address pass.
                        dv = GetDeviceByCode(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim s As CAPI.CAPIStatus

                    If dv IsNot Nothing Then
                        s = CAPICode.CAPIGetStatus(dv)
                        If UseHTML Then
                            sOut = FindReplace(sOut, "$$DSC:" & val & ":", s.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSC:" & val & ":", s.Status)
                        End If
                    Else
                        sOut = FindReplace(sOut, "$$DSC:" & val & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Code: " & ex.Message)
        End Try

        'replace device status by device reference
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DSR:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DSR:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Dim didint As Integer = 0
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                    ' Same numeric guard as the value-by-reference pass: non-numeric or empty
                    ' references stop this pass.
                    If IsNumeric(val) = False Then Exit While
                    didint = Convert.ToInt32(val)
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        dv = GetDeviceByRef(didint)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    Dim s As CAPI.CAPIStatus

                    If dv IsNot Nothing Then
                        s = CAPICode.CAPIGetStatus(dv)
                        If UseHTML Then
                            sOut = FindReplace(sOut, "$$DSR:" & val & ":", s.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSR:" & val & ":", s.Status)
                        End If
                    Else
                        sOut = FindReplace(sOut, "$$DSR:" & val & ":", "Device Not Found")
                    End If

                    Dim nv As Double = 0

                    sOut = FindReplace(sOut, "$$DSR:" & val & ":", nv.ToString)

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by reference: " & ex.Message)
        End Try

        'replace device string(text) by device address
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DTA:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DTA:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        dv = GetDeviceByAddress(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    If dv IsNot Nothing Then
                        ' A null device string is set to "" on the device object, so FindReplace
                        ' always receives a non-null replacement.
                        If dv.HSdevString Is Nothing Then dv.HSdevString = ""

                        sOut = FindReplace(sOut, "$$DTA:" & val & ":", dv.HSdevString)
                    Else
                        sOut = FindReplace(sOut, "$$DTA:" & val & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Address: " & ex.Message)
        End Try

        'replace device string(text) by device code
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DTC:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DTC:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        ' Device text by code follows the address pass: an empty string for null
                        ' text, and "Device Not Found" when the lookup fails.
                        dv = GetDeviceByCode(val)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    If dv IsNot Nothing Then
                        If dv.HSdevString Is Nothing Then dv.HSdevString = ""

                        sOut = FindReplace(sOut, "$$DTC:" & val & ":", dv.HSdevString)
                    Else
                        sOut = FindReplace(sOut, "$$DTC:" & val & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Code: " & ex.Message)
        End Try

        'replace device string(text) by device reference
        Try
            Dim j As Integer = 0

            While sOut.ToUpper.Contains("$$DTR:") And j < 50
                Dim startloc As Integer = InStr(sOut.ToUpper, "$$DTR:")
                If startloc <= 0 Then Exit While
                Dim endpos As Integer = 0
                endpos = InStr(startloc + 6, sOut.ToUpper, ":")
                If endpos <= startloc Then Exit While

                Dim val As String
                Dim didint As Integer = 0
                Try
                    val = sOut.ToUpper.Substring(startloc + 5, endpos - (startloc + 6))
                    ' A non-numeric reference exits before the lookup, leaving this token and any
                    ' later "$$DTR:" tokens as they are.
                    If IsNumeric(val) = False Then Exit While
                    didint = 0
                    didint = Convert.ToInt32(val)
                Catch ex As Exception
                    Exit While
                End Try
                Dim dv As DeviceClass

                Try

                    dv = Nothing
                    Try
                        dv = GetDeviceByRef(didint)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    If dv IsNot Nothing Then
                        If dv.HSdevString Is Nothing Then dv.HSdevString = ""

                        sOut = FindReplace(sOut, "$$DTR:" & val & ":", dv.HSdevString)
                    Else
                        sOut = FindReplace(sOut, "$$DTR:" & val & ":", "Device Not Found")
                    End If

                    Dim nv As Double = 0

                    sOut = FindReplace(sOut, "$$DTR:" & val & ":", nv.ToString)


                Catch ex As Exception
                    Exit While
                End Try

                j += 1
            End While


        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by reference: " & ex.Message)
        End Try

        ' The result reflects every pass that succeeded, and any token that failed to parse
        ' remains literally in the text.
        Return sOut
    End Function


    ''' <summary>
    ''' The body is empty, so a call has no effect whatever value Force has.
    ''' </summary>
    Public Sub Recheck_LF(Optional ByVal Force As Boolean = False)

    End Sub

    ''' <summary>
    ''' Returns True when "error" appears as a whole word after trimming and lowercasing. "Got error
    ''' 5", "ERROR" and "Disk error." match; "errors found" and "error:" do not.
    ''' </summary>
    Public Function CheckLogError(ByVal sLog As String) As Boolean
        ' With Resume Next, a null sLog makes Trim fail, slc stays "", no test matches, and the
        ' result is False instead of an exception.
        On Error Resume Next

        Dim slc As String = ""

        slc = sLog.Trim.ToLower

        If slc = "error" Then Return True

        ' The surrounding spaces keep words such as "terror" or "errors" from matching. The start,
        ' end and trailing-period cases below cover positions where there is no space on one side.
        If InStr(slc, " error ") > 0 Then Return True

        If slc.StartsWith("error ") Then Return True
        If slc.EndsWith(" error") Then Return True
        If slc.EndsWith(" error.") Then Return True


        Return False
    End Function

    ''' <summary>
    ''' Uses the same whole-word rules as CheckLogError for "warning". For example, "Low battery
    ''' warning." returns True, "warnings" returns False, and a null input also returns False.
    ''' </summary>
    Public Function CheckLogWarning(ByVal sLog As String) As Boolean
        On Error Resume Next

        Dim slc As String = ""

        slc = sLog.Trim.ToLower

        If slc = "warning" Then Return True

        If InStr(slc, " warning ") > 0 Then Return True

        If slc.StartsWith("warning ") Then Return True
        If slc.EndsWith(" warning") Then Return True
        If slc.EndsWith(" warning.") Then Return True

        Return False
    End Function

End Module
