' Runs commands found in an email body when the owning event fires from a POP mail trigger. Each
' command can trigger another event or control a device, found by name or by reference, using
' either a numeric value or a command label. The enabled flag is set through the checkbox that
' BuildUI renders and ProcessPostUI reads back, and FormatUI describes it. ActionConfigured and
' Handle both use evRef to find the owning event and its POP mail triggers. Handle then reads the
' sender, subject, time and body that the most recently fired email trigger recorded.
Option Explicit On

Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Scheduler.Classes.clsJQuery.jqCheckBox
Imports System.Web

Namespace Classes

    <Serializable>
    Public Class EvACT_eMail_COMMAND
        Implements EvAct_BASE

        ''' <summary>
        ''' Reference of the owning event. ActionConfigured and Handle look it up through
        ''' EventManager to reach its email triggers.
        ''' </summary>
        Dim mvarevref As Integer
        Dim mvaraction_order As Integer
        Dim mvarTriggerGroupID As Short
        ''' <summary>
        ''' Bit flags from evActMISC. Misc_Set, Misc_Clear and MiscCheck work on individual bits,
        ''' and the Misc property replaces the whole mask.
        ''' </summary>
        Dim mvar_aMisc As UInteger
        Dim mvarActionAdvanced As Boolean
        ''' <summary>
        ''' Starts False, so a new action does nothing until the checkbox is ticked and posted back.
        ''' </summary>
        Dim mvarEnabled As Boolean = False
        Dim mvarMessage As String = ""

        <JsonIgnore>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                ' Replaces Nothing with an empty string, so callers never receive Nothing.
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Typed as Object and converted with CBool, so a Boolean, a number or "True" all work. A
        ''' value that CBool cannot convert throws InvalidCastException.
        ''' </summary>
        Public Property Enabled As Object
            Get
                Return mvarEnabled
            End Get
            Set(value As Object)
                mvarEnabled = CBool(value)
            End Set
        End Property

        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Run Commands from a Received Email"
            End Get
        End Property

        Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' The AND result is converted to Boolean, so any shared bit gives True. For example, a
            ' mask of 5 checked against 4 gives 4, which is True.
            If (mvar_aMisc And CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' OR sets the given bits and leaves every other bit as it was.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' AND NOT clears only the given bits. For example, 7 with 2 cleared gives 5.
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(value As UInteger)
                mvar_aMisc = value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(value As Integer)
                mvarevref = value
            End Set
        End Property

        ''' <summary>
        ''' With IgnoreAndPopulate, an order of 0 is left out of the JSON, and a missing value is
        ''' filled with 0 when the JSON is read.
        ''' </summary>
        <DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(value As Integer)
                mvaraction_order = value
            End Set
        End Property

        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_EMAIL_COMMAND
            End Get
        End Property

        ''' <summary>
        ''' Besides returning the result, this getter keeps the ACTION_CONFIGURED bit in step with
        ''' it. An evRef of 0 or less, a failed lookup, or an event with no POP mail trigger all
        ''' give False.
        ''' </summary>
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim bIssue As Boolean = False
                Dim hs_event As EventClass
                Dim tList As List(Of EvTrig_BASE)

                If mvarevref > 0 Then
                    hs_event = Nothing
                    Try
                        ' An exception during lookup is treated the same as an event that was not
                        ' found.
                        hs_event = EventManager.GetEvent(mvarevref)
                    Catch ex As Exception
                        hs_event = Nothing
                    End Try

                    If hs_event IsNot Nothing Then
                        tList = hs_event.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_POP_MAIL)
                        If tList IsNot Nothing AndAlso tList.Count > 0 Then
                            bIssue = True
                        End If
                    End If
                End If

                If bIssue = True Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If

                Return bIssue
            End Get
        End Property

        ''' <summary>
        ''' Always reports advanced mode, and the setter discards whatever is assigned.
        ''' </summary>
        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New System.Text.StringBuilder

            Try

                ' The control id combines "eMailProcess" with sUnique. ProcessPostUI decodes this
                ' key and matches the name "eMailProcess", so the two spellings must stay
                ' identical.
                Dim CheckBox As New clsJQuery.jqCheckBox("eMailProcess" & sUnique, "", "Events", True, True)
                CheckBox.checked = mvarEnabled
                stb.Append(CheckBox.Build() & " Process eMails that trigger this event for embedded commands.")

            Catch ex As Exception
                ' Errors are logged and also placed in the returned markup, so the page shows them
                ' instead of the checkbox.
                WriteMon("Error", "Exception in eMail Command/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in eMail Command/Build UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Process postback data for the event UI.
        ''' </summary>
        Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

            ' An empty postback returns an empty string and leaves the enabled flag unchanged.
            If StringIsNullOrEmpty(Data) Then
                Return ""
            End If

            Dim stb As New System.Text.StringBuilder
            Dim parts As Collections.Specialized.NameValueCollection

            Try
                ' The postback arrives as a URL query string of control keys and values, for
                ' example "id=...&<control key>=checked".
                parts = HttpUtility.ParseQueryString(Data)

                If parts Is Nothing Then
                    Return ""
                ElseIf parts.Count < 1 Then
                    Return ""
                End If

                Dim sKey As String
                Dim sValue As String
                Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo

                For c As Integer = 0 To parts.Count - 1
                    sKey = parts.GetKey(c)
                    sValue = parts(sKey).Trim

                    'there are values that we don't tag to an action id. ignore these.
                    If StringIsNullOrEmpty(sKey) Then Continue For
                    ' The "id" entry belongs to the page, not to a control, so it is skipped.
                    If sKey.Trim = "id" Then Continue For

                    'What control and action?
                    ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                    'wrong action id, continue
                    If ctrlInfo.Decoded = False Then Continue For
                    ' A postback can carry fields for other triggers and actions. Only keys that
                    ' decode to this ActionID are applied.
                    If ctrlInfo.TriggerORActionID <> ActionID Then Continue For


                    Select Case ctrlInfo.Name_or_ID
                        Case "eMailProcess"
                            ' The comparison ignores case. Any value other than checked or
                            ' unchecked leaves mvarEnabled as it was.
                            If sValue.Trim.ToLower = "checked" Then
                                mvarEnabled = True
                            ElseIf sValue.Trim.ToLower = "unchecked" Then
                                mvarEnabled = False
                            End If

                        Case Else

                    End Select
                Next

            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in eMail Command/Process Post UI: " & ex.Message)
            End Try

            ' Returns an empty string on success, or the error text if parsing failed.
            Return stb.ToString

        End Function

        ''' <summary>
        ''' Returns the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New System.Text.StringBuilder
            Try
                If mvarEnabled = True Then
                    stb.Append("eMails that trigger this event will be checked for embedded commands.")
                Else
                    stb.Append("eMails that trigger this event will NOT be processed for embedded commands.")
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in eMail Command/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Holds a command name, up to two location parts and a value. PutInCMD fills the name and
        ''' locations.
        ''' </summary>
        Private Structure Email_Command
            Public Location1 As String
            Public Location2 As String

            Public Name As String
            Public Value As String
        End Structure

        ''' <summary>
        ''' Returns True when the action is disabled or the email has no body. Returns False when
        ''' the event, its POP mail triggers or a fired email trigger cannot be found. Otherwise it
        ''' returns False only if processing any line threw an exception.
        ''' </summary>
        Friend Function Handle() As Boolean
            If mvarEnabled = False Then Return True

            Dim hsevent As EventClass = Nothing
            Dim tList As List(Of EvTrig_BASE)
            Dim TriggerEMAIL As EvTrig_EMAIL = Nothing


            Try
                hsevent = EventManager.GetEvent(mvarevref)
            Catch ex As Exception
                hsevent = Nothing
            End Try
            If hsevent Is Nothing Then Return False


            tList = hsevent.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_POP_MAIL)
            If tList Is Nothing Then Return False
            If tList.Count < 1 Then Return False

            For Each T As EvTrig_BASE In tList
                If T IsNot Nothing Then
                    Dim T_EMAIL As EvTrig_EMAIL

                    Try
                        ' CType throws if an entry is not an EvTrig_EMAIL. That entry is then
                        ' skipped instead of ending the loop.
                        T_EMAIL = CType(T, EvTrig_EMAIL)
                    Catch ex As Exception
                        T_EMAIL = Nothing
                    End Try

                    If T_EMAIL IsNot Nothing Then
                        ' A trigger whose time is still the default Date value has never fired, so
                        ' it is ignored.
                        If T_EMAIL.TriggerTrue_Time <> Nothing Then
                            If TriggerEMAIL Is Nothing Then TriggerEMAIL = T_EMAIL
                            ' A smaller elapsed time means a later firing, so the most recently
                            ' fired trigger wins. For example, if A fired 30 seconds ago and B
                            ' fired 5 seconds ago, 30 > 5, so B is chosen.
                            If Now.Subtract(TriggerEMAIL.TriggerTrue_Time).TotalSeconds > Now.Subtract(T_EMAIL.TriggerTrue_Time).TotalSeconds Then
                                TriggerEMAIL = T_EMAIL
                            End If

                        End If
                    End If

                End If
            Next

            If TriggerEMAIL Is Nothing Then Return False


            'clean up the incoming email for commands
            If TriggerEMAIL.TriggerTrue_Body Is Nothing Then TriggerEMAIL.TriggerTrue_Body = ""
            If TriggerEMAIL.TriggerTrue_BodyHTML Is Nothing Then TriggerEMAIL.TriggerTrue_BodyHTML = ""

            ' With neither a plain-text nor an HTML body there is nothing to parse, which counts
            ' as success.
            If String.IsNullOrEmpty(TriggerEMAIL.TriggerTrue_Body.Trim) AndAlso String.IsNullOrEmpty(TriggerEMAIL.TriggerTrue_BodyHTML.Trim) Then Return True

            Dim sBody As String
            Dim bOK As Boolean = True

            sBody = ""

            If String.IsNullOrEmpty(TriggerEMAIL.TriggerTrue_BodyHTML.Trim) = False Then
                'we have HTML body
                sBody = StripHTML(TriggerEMAIL.TriggerTrue_BodyHTML, True)
            End If

            ' When both bodies have text, the longer one is used, and a tie goes to the plain
            ' text. For example, 120 characters of plain text beat 90 characters of stripped HTML.
            If String.IsNullOrEmpty(TriggerEMAIL.TriggerTrue_Body.Trim) = False AndAlso String.IsNullOrEmpty(sBody.Trim) = False Then

                'what's bigger?
                If TriggerEMAIL.TriggerTrue_Body.Length >= sBody.Length Then
                    'the text version is bigger.
                    sBody = TriggerEMAIL.TriggerTrue_Body
                End If

            End If
            If sBody = "" Then sBody = TriggerEMAIL.TriggerTrue_Body ' no HTML body: the plain text

            sBody = sBody.Trim


            Try

                Dim sPart() As String
                Dim s As String
                Dim sCommandName As String
                Dim tDev As DeviceClass
                Dim hscapi As HomeSeerAPI.CAPI.CAPIControl

                ' Splits on carriage returns only. With CRLF endings, the leftover line feed is
                ' removed by Trim. A body that uses bare line feeds stays as one line.
                sPart = sBody.Split(CChar(vbCr))
                s = ""

                For Each s In sPart
                  Try
                    s = s.Trim
                    If s = "" Then Continue For
                    Dim sp() As String
                    ' A line has the form name:arg1:arg2. For example,
                    ' "controldevicebyref:123:100" splits into {"controldevicebyref", "123",
                    ' "100"}. Any extra colon creates extra parts, so an argument cannot contain a
                    ' colon.
                    sp = s.Split(CChar(":"))

                    ' This tests the number of characters, not the number of parts. So "a:b"
                    ' passes, and for a known command the sp(2) access throws, which the per-line
                    ' handler catches.
                    If s.Length >= 3 Then
                        'we have a minimum line with a command name and value
                        sCommandName = sp(0).ToLower
                        Select Case sCommandName
                            Case "triggerevent"

                                Dim hevent As EventClass = Nothing

                                Try
                                    ' The event is looked up from the second and third parts of
                                    ' the line.
                                    hevent = EventManager.GetEvent(sp(1), sp(2))
                                Catch ex As Exception
                                    hevent = Nothing
                                End Try
                                ' An unknown event skips the line without logging and without
                                ' affecting the result.
                                If hevent Is Nothing Then Continue For

                                WriteMon("eMail Action", "A received eMail is triggering event: " & EventName(hevent) & " from event " & EventName(hsevent), "", 0, "HomeSeer", 0, True)


                                ' The queued run is described with the email's sender and subject,
                                ' and is stamped with the time the trigger fired.
                                EventEnqueue(hevent, "eMail Action from " & TriggerEMAIL.TriggerTrue_From & " Subject:" & TriggerEMAIL.TriggerTrue_Subject, TriggerEMAIL.TriggerTrue_Time, "", 0, "", False)

                            Case "controldevicebyname"
                                tDev = GetDeviceRefUsingName(sp(1))

                                If tDev IsNot Nothing Then
                                    Dim Value As Double

                                    Value = Convert.ToDouble(sp(2))

                                    ' Finds the device control whose value matches. If none
                                    ' matches, the line is skipped silently and the device is not
                                    ' touched.
                                    hscapi = GetDeviceCAPIControlMatch(tDev, Value)
                                    If hscapi Is Nothing Then Continue For
                                    hscapi.ControlValue = Value

                                    If CAPIControlHandler(hscapi) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        WriteMon("Warning", "In email command, could not control device: " & sp(1), "", 0, "HomeSeer", 0, True)
                                    End If
                                Else
                                    WriteMon("Warning", "In email command, could not find a device named: " & sp(1), "", 0, "HomeSeer", 0, True)
                                End If

                            Case "controldevicebyref"
                                ' Convert.ToInt32 throws on a reference that is not an integer,
                                ' and the per-line handler catches it.
                                tDev = GetDeviceByRef(Convert.ToInt32(sp(1)))

                                If tDev IsNot Nothing Then
                                    Dim Value As Double

                                    Value = Convert.ToDouble(sp(2))

                                    hscapi = GetDeviceCAPIControlMatch(tDev, Value)
                                    If hscapi Is Nothing Then Continue For
                                    hscapi.ControlValue = Value

                                    If CAPIControlHandler(hscapi) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        WriteMon("Warning", "In email command, could not control device: " & sp(1), "", 0, "HomeSeer", 0, True)
                                    End If
                                Else
                                    WriteMon("Warning", "In email command, could not find a device named: " & sp(1), "", 0, "HomeSeer", 0, True)
                                End If
                            Case "controldevicebynamewithcommand"
                                tDev = GetDeviceRefUsingName(sp(1))

                                If tDev IsNot Nothing Then

                                    ' The control is matched by the label text in the third part
                                    ' instead of by a value, so ControlValue is left as the match
                                    ' supplies it.
                                    hscapi = GetDeviceCAPIControlMatch(tDev, sp(2), "", "", "")
                                    If hscapi Is Nothing Then Continue For

                                    If CAPIControlHandler(hscapi) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        WriteMon("Warning", "In email command, could not control device: " & sp(1), "", 0, "HomeSeer", 0, True)
                                    End If
                                Else
                                    WriteMon("Warning", "In email command, could not find a device named: " & sp(1), "", 0, "HomeSeer", 0, True)
                                End If
                            Case "controldevicebyrefwithcommand"
                                tDev = GetDeviceByRef(Convert.ToInt32(sp(1)))

                                If tDev IsNot Nothing Then

                                    hscapi = GetDeviceCAPIControlMatch(tDev, sp(2), "", "", "")
                                    If hscapi Is Nothing Then Continue For

                                    If CAPIControlHandler(hscapi) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                        WriteMon("Warning", "In email command, could not control device: " & sp(1), "", 0, "HomeSeer", 0, True)
                                    End If
                                Else
                                    WriteMon("Warning", "In email command, could not find a device named: " & sp(1), "", 0, "HomeSeer", 0, True)
                                End If
                        End Select

                    End If
                  Catch exLine As Exception
                    ' A failing line is logged and marks the overall result False, but the
                    ' remaining lines are still processed.
                    bOK = False
                    WriteMon("eMail Command Error", exLine.Message, "", 0, "HomeSeer", 0, True)
                  End Try
                Next

            Catch ex As Exception
                ' Catches anything thrown outside the per-line handler, such as during the split,
                ' and marks the result False.
                bOK = False
                WriteMon("eMail Command Error", ex.Message, "", 0, "HomeSeer", 0, True)
            End Try



            Return bOK
        End Function

        ''' <summary>
        ''' Fills CMD from the end of the list, so the last item is always the Name. For example,
        ''' {"Kitchen", "Lights", "Switch"} gives Name=Switch, Location1=Lights and
        ''' Location2=Kitchen. A list of four or more items sets nothing and still returns True. CMD
        ''' is passed ByRef, so the caller's structure is the one updated.
        ''' </summary>
        Private Function PutInCMD(ByRef M As List(Of String), ByRef CMD As Email_Command) As Boolean
            ' A Nothing or empty list returns False and leaves CMD unchanged.
            If M Is Nothing Then Return False
            If M.Count < 1 Then Return False

            Try

                Select Case M.Count
                    Case 1
                        CMD.Name = M(0)
                    Case 2
                        CMD.Name = M(1)
                        CMD.Location1 = M(0)
                    Case 3
                        CMD.Name = M(2)
                        CMD.Location1 = M(1)
                        CMD.Location2 = M(0)
                End Select

            Catch ex As Exception
                WriteMon("Error", "Exception in eMail Command Handler/PutInCmd: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try

            Return True
        End Function
    End Class

End Namespace
