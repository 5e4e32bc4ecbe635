' Defines an event action that hands its naming, configuration check, editor HTML, form handling,
' display text and execution to an external plug-in. The persisted state is the plug-in name, the
' instance and the trigger/action info structure mvarAI. Plug() looks up the live plug-in holder
' from these on every call, so each member copes with a missing plug-in by returning a message, a
' generic text or False. In the editor, BuildUI offers a plug-in picker until a name is stored.
' ProcessPostUI then stores the chosen name or passes the posted fields to the plug-in, and
' replaces mvarAI with what it returns. Handle runs the action when the event fires.
Imports System.Runtime.Serialization
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.eventsPageBuilder
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Vars
Imports Scheduler.Global_Vars2
Imports Scheduler.Web_UI_Util
Imports System.ComponentModel
Imports System.Text

Namespace Classes
<Serializable()>
Public Class EvACT_PLUGIN : Implements EvAct_BASE

#Region "Event Fields"
    Dim mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' OptionalField lets a serialized stream that lacks these fields still deserialize. The
    ''' initializers do not run in that case, so the fields can be Nothing, which is why pi_Name and
    ''' pi_Instance turn Nothing into "".
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public mvarAI As IPlugInAPI.strTrigActInfo
    <OptionalField(VersionAdded:=2)>
    Public mvarPlugName As String = ""
    <OptionalField(VersionAdded:=2)>
    Public mvarInstanceReal As String = ""
    Private mvarMessage As String = "" ''not required in serialization
    Private mvarActionAdvanced As Boolean
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Keeps the stored instance and the copy inside mvarAI the same, so the plug-in sees the
    ''' instance that Plug() uses for lookup. Nothing is stored as "".
    ''' </summary>
    Friend WriteOnly Property mvarInstance() As String
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            mvarInstanceReal = value
            mvarAI.Instance = value
        End Set
    End Property

    ''' <summary>
    ''' JsonIgnore keeps the transient UI message out of JSON. The getter also repairs a Nothing
    ''' left by deserialization.
    ''' </summary>
    <JsonIgnore>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = Value
            End If
        End Set
    End Property

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' The literal "HSTouch Server" maps to its dedicated global holder. A blank name or a missing
    ''' registry gives Nothing. Otherwise an existing holder is looked up by name, and only if none
    ''' is found is one requested by name and instance. Nothing is cached, so callers must check for
    ''' Nothing each time.
    ''' </summary>
    Private Function Plug() As AbstractPluginHolder
        If pi_Name.Trim = "HSTouch Server" Then
            Return gHSTouchPlug
        ElseIf String.IsNullOrEmpty(pi_Name.Trim) Then
            Return Nothing
        ElseIf gHSPI Is Nothing Then
            Return Nothing
        Else
            Dim out As AbstractPluginHolder = Nothing
            out = gHSPI.GetPluginHolderByID(Me.pi_Name) 'if we cannot get a new plug, this only resports existing instantiated plugs
            If out Is Nothing Then out = gHSPI.GetPlugin(pi_Name, pi_Instance) 'not an exisitng plug
            Return out
        End If
    End Function

    ''' <summary>
    ''' A missing holder throws inside the Try and gives False. A PluginId of Nothing or "" also
    ''' gives False, because VB compares Nothing equal to "".
    ''' </summary>
    Function IsJUIPlugin() As Boolean
        Try
            Dim PID As String = Plug.PluginId
            If PID <> "" Then Return True 'if a plug has NO PID, then it does NOT support JUI
        Catch ex As Exception
        End Try
        Return False 'default action (if it has no interface or PID)
    End Function

    ''' <summary>
    ''' Turns Nothing into "" so Plug() can call Trim without its own null check.
    ''' </summary>
    ReadOnly Property pi_Name() As String
        Get
            If mvarPlugName Is Nothing Then mvarPlugName = ""
            Return mvarPlugName
        End Get
    End Property


    Friend ReadOnly Property pi_Instance() As String
        Get
            If mvarInstanceReal Is Nothing Then mvarInstanceReal = ""
            Return mvarInstanceReal
        End Get
    End Property

#End Region

#Region "Action Properties"

    ''' <summary>
    ''' Returns the plug-in's own name for this action's TANumber. It falls back to the generic
    ''' label when the stored name is blank, the plug-in cannot be found, or the plug-in throws or
    ''' returns blank text.
    ''' </summary>
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            If mvarPlugName Is Nothing Then Return "Carry out a Plug-In's Action"
            If String.IsNullOrEmpty(mvarPlugName.Trim) Then Return "Carry out a Plug-In's Action"
            Try
                If Me.Plug Is Nothing Then Return "Carry out a Plug-In's Action"
            Catch ex As Exception

            End Try
            Dim Buf As String = ""
            Try
                Buf = Me.Plug.ActionName(mvarAI.TANumber)
            Catch ex As Exception
                Buf = ""
            End Try
            If Buf Is Nothing Then Return "Carry out a Plug-In's Action"
            If String.IsNullOrEmpty(Buf.Trim) Then Return "Carry out a Plug-In's Action"
            Return Buf
        End Get
    End Property

    ''' <summary>
    ''' This is a bitwise test that is true when any bit of CheckMisc is set. For example, with
    ''' flags 5 and CheckMisc 4, the And gives 4, which is nonzero, so the result is True.
    ''' Misc_Clear uses And Not, so clearing 2 from 7 leaves 5.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) Then Return True
        Return False
    End Function

    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not (Misc)
    End Sub

    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property

    ''' <summary>
    ''' ActionConfigured keeps the ACTION_CONFIGURED bit of this word in step with the plug-in's
    ''' answer.
    ''' </summary>
    Dim mvar_aMisc As UInt32

    ''' <summary>
    ''' Stored inside mvarAI rather than in its own field, so the plug-in receives the owning
    ''' event's reference with every call.
    ''' </summary>
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarAI.evRef
        End Get
        Set(ByVal Value As Integer)
            mvarAI.evRef = Value
        End Set
    End Property


    ''' <summary>
    ''' IgnoreAndPopulate leaves a zero order out of the JSON. When the property is absent on read,
    ''' it fills in 0.
    ''' </summary>
    <DefaultValue(0),
     JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property



    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_PLUGIN
        End Get
    End Property

    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try

                Plug.GetInterface.ActionAdvancedMode = True
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Asks the plug-in whether mvarAI is fully set up. A missing plug-in or an exception counts as
    ''' not configured. Reading this property also sets or clears the ACTION_CONFIGURED bit in Misc.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get

            Dim Buf As Boolean = False
            Try
                Dim ph As AbstractPluginHolder = Plug()
                If ph IsNot Nothing Then Buf = ph.ActionConfigured(Me.mvarAI)
            Catch ex As Exception
                Buf = False
            End Try
            If Buf Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            Return Buf
        End Get
    End Property

    ''' <summary>
    ''' If the plug-in cannot be found, the call throws and the result is False.
    ''' </summary>
    Function ActionReferencesDevice(ByVal dvRef As Integer) As Boolean
        Dim Buf As Boolean = False
        Try
            Buf = CBool(Me.Plug.ActionReferencesDevice(Me.mvarAI, dvRef))
        Catch ex As Exception
            Buf = False
        End Try
        Return Buf
    End Function

#End Region

#Region "Web UI - For Events"

    ''' <summary>
    ''' If the "Testing" control for sUnique decodes, its event reference is copied into mvarAI
    ''' first. Without a registry, the preset "no plug-ins" message is returned. With no plug-in
    ''' found and no name stored, it builds a dropdown of plug-ins that offer actions. Otherwise the
    ''' plug-in's ActionBuildUI supplies the markup. Any exception throws away partial output and
    ''' shows one red error line instead.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI

        'this is the event/action page Web UI that built this plyagin action.
        Dim stb As New StringBuilder, PlugBuf As String = ""
        PlugBuf &= "<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>"
        PlugBuf &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
        PlugBuf &= "</b></font><br>" & vbCrLf
        Dim Ctrl As EventWebControlInfo
        Try
            Ctrl = Util_Get_Control_Info("Testing" & sUnique)
        Catch ex As Exception
            Ctrl.Decoded = False
        End Try
        If Ctrl.Decoded Then mvarAI.evRef = Ctrl.EvRef
        '
        Try
            If gHSPI Is Nothing Then 'something is wrong
                Return PlugBuf
            Else

                ' The picker appears only when no plug-in is found and no name is stored. If a
                ' name is stored but its plug-in is not running, control goes to the Else branch,
                ' which returns the "not running" message.
                If Plug() Is Nothing AndAlso (mvarPlugName Is Nothing Or String.IsNullOrEmpty(mvarPlugName)) Then 'tell the user to pick a plug-in instance
                    '' we need the available plug-ins here and a dropdown select. 
                    Dim ddPlug As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)

                    'we need all the plugs now
                    Dim pcount As Int32 = 0
                    ddPlug.toolTip = "Use this list of plug-ins which offer actions to choose the plug-in action that you want to use."
                    ' The blank first item is preselected, so items.Count = 1 below means no
                    ' plug-in offered any actions.
                    ddPlug.AddItem(" ", " ", True)

                    If gHSPI.IOobjs Is Nothing Then Return PlugBuf
                    If gHSPI.IOobjs.Count < 1 Then Return PlugBuf

                    Dim thisPlug As AbstractPluginHolder = Nothing
                    ' Every holder with an interface increments pcount, even one with no actions.
                    ' That lets the message tell "no plug-ins" (pcount 0) apart from "none with
                    ' actions". If ActionCount throws, that plug-in is left out of the list.
                    For i As Integer = 0 To gHSPI.IOobjs.Count - 1
                        thisPlug = gHSPI.IOobjs.Values(i)
                        If thisPlug IsNot Nothing AndAlso Not thisPlug.HasNoInterface Then
                            pcount += 1 'check to make sure that the plug-in running has an interface, otherwise it is HTML access only and cannot be an action
                            Try
                                If thisPlug.ActionCount > 0 Then
                                    ddPlug.AddItem(thisPlug.PluginName, thisPlug.PluginName, False)
                                End If
                            Catch
                            End Try
                        End If
                    Next i
                    If ddPlug.items.Count = 1 Then
                        'nope
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        If pcount < 1 Then
                            stb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
                        Else
                            stb.Append("No plug-ins that support actions were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
                        End If
                        stb.Append("</b></font><br>" & vbCrLf)
                    Else
                        ''okay, give them the list.
                        stb.Append(ddPlug.Build() & "<br>" & vbCrLf)
                    End If
                Else 'we have the instance or ID
                    'get the html access page name from the instance
                    Try
                        If Plug() Is Nothing Then
                            If mvarPlugName IsNot Nothing AndAlso Not String.IsNullOrEmpty(mvarPlugName) Then
                                Return "The plug-in " & mvarPlugName & " is not running or is not connected to HomeSeer."
                            Else
                                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
                            End If
                        End If
                        stb.Append(Plug.ActionBuildUI(sUnique, mvarAI))
                    Catch ex As Exception
                        '' we have to do something here or the user has an empty cell and cannot proceed because they don't know what to do
                        stb.Length = 0
                        stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
                        stb.Append("Error calling the plug-in to get the Action UI: " & ex.Message)
                        stb.Append("</b></font><br>" & vbCrLf)
                    End Try
                End If
            End If
        Catch ex As Exception
            '' we have to do something here or the user has an empty cell and cannot proceed because they don't know what to do
            stb.Length = 0
            stb.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000") & "<b>")
            stb.Append("Error generating Action UI for Plug-In Action: " & ex.Message)
            stb.Append("</b></font><br>" & vbCrLf)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' A JUI view-change post becomes a single id/value pair. For any other post, each key is
    ''' decoded as a control name and kept only if it matches this ActionID and either this event or
    ''' mvarAI.UID. PlugSelect sets the plug-in name, the scheduler's own buttons are dropped, and
    ''' the remaining fields go to the plug-in. The result is "" on success or error text.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

        If StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Collections.Specialized.NameValueCollection
        Dim WC As New Collections.Specialized.NameValueCollection
        Dim stb As New Text.StringBuilder
        Try

            parts = HttpUtility.ParseQueryString(Data)

            If parts IsNot Nothing AndAlso parts.Count > 0 Then
                'catches the JUI view change
                If parts("action") = "update_jui_act" Then
                    Dim sViewChange As String = parts("viewchange")
                    If sViewChange IsNot Nothing Then
                        ' The payload is Base64 of UTF-16 text (Encoding.Unicode), which then goes
                        ' to the JSON parser.
                        Dim viewBytes() As Byte = Convert.FromBase64String(sViewChange)
                        Dim juiVC As Web_UI_BootstrapDefault.JuiViewChange = JsonConvert.DeserializeObject(Encoding.Unicode.GetString(viewBytes), GetType(Web_UI_BootstrapDefault.JuiViewChange))
                        WC.Add(juiVC.Id, CStr(juiVC.Value))
                    End If
                Else
                    Dim sKey As String
                    Dim sValue As String
                    ' need to parse each input line and check if we care about it and if we do, then save it in WC
                    For i As Integer = 0 To parts.Count - 1
                        sKey = parts.GetKey(i)
                        sValue = parts(sKey).Trim
                        If StringIsNullOrEmpty(sKey) Then Continue For
                        If sKey.Trim = "id" Then Continue For
                        Dim objInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                        If Not objInfo.Decoded Then Continue For
                        If objInfo.TriggerORActionID <> ActionID Then Continue For
                        If objInfo.EvRef <> evRef AndAlso objInfo.EvRef <> Me.mvarAI.UID Then Continue For
                        Select Case objInfo.Name_or_ID
                            Case "PlugSelect"
                                mvarPlugName = sValue.Trim
                            ' An empty Case, so these scheduler-owned controls never reach the
                            ' plug-in.
                            Case "DivEvActDrag", "ActTHENNEVER", "EditAct", "SaveAct", "Act", "DeleteAct", "AddAction", "AdvancedMode", "AddGlobalAction", "DeleteGlobalAct", "DivGActDrag", "GlobalActTHENNEVER", "EditGlobalAct", "SaveGlobalAct", "GlobalAct"
                            Case Else
                                WC.Add(sKey, sValue)
                        End Select
                    Next i
                End If
            End If

            'now, if we have a plug-in, let's send this to it.
            If mvarPlugName IsNot Nothing AndAlso Not String.IsNullOrEmpty(mvarPlugName.Trim) Then
                ' A post that carries only PlugSelect just records the name and returns "".
                If WC IsNot Nothing AndAlso WC.Count > 0 Then 'we have data
                    ' give it to the plug-in to sort out
                    Try

                        Dim rv As IPlugInAPI.strMultiReturn = Me.Plug.ActionProcessPostUI(WC, mvarAI)
                        ' The plug-in's returned TrigActInfo replaces mvarAI completely, so
                        ' whatever the plug-in changed is what gets saved.
                        mvarAI = rv.TrigActInfo 'update 
                        mvarAI.DataIn = rv.DataOut 'to keep this untouched. not needed, but best nto to change things
                        ' A non-blank sResult becomes the return value and is shown as an error.
                        If rv.sResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(rv.sResult.Trim) Then 'this is an error message
                            stb.Length = 0
                            stb.Append(rv.sResult)
                        End If
                    Catch ex As Exception
                        stb.Length = 0
                        stb.Append("Error, Exception calling Action Post UI in plug-in: " & mvarPlugName & ": " & ex.Message)
                    End Try
                End If
            End If
        Catch ex As Exception
            stb.Length = 0
            stb.Append("Error, Exception in Plug-In Action Post UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

#End Region

#Region "Format UI for Display"

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Uses the plug-in's ActionFormatUI text, or an explanation when the plug-in or its name is
    ''' missing. Exceptions are logged and also shown inline.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim s As New StringBuilder
        Try
            If Plug() Is Nothing Then
                If Not mvarPlugName Is Nothing AndAlso Not String.IsNullOrEmpty(mvarPlugName) Then
                    s.Append("The action for " & mvarPlugName & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
                Else
                    s.Append("The action for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this action.")
                End If
            Else
                Dim sDisplayString As String = ""
                sDisplayString = Plug.ActionFormatUI(mvarAI)
                If Not sDisplayString Is Nothing AndAlso Not String.IsNullOrEmpty(sDisplayString) Then s.Append(sDisplayString)
            End If
        Catch ex As Exception
            If Not mvarPlugName Is Nothing AndAlso Not String.IsNullOrEmpty(mvarPlugName) Then
                WriteMon("Error", "Exception in Plug-In(" & mvarPlugName & ")/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s.Append("Exception in Plug-In(" & mvarPlugName & ")/Format UI: " & ex.Message)
            Else
                WriteMon("Error", "Exception in Plug-In/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                s.Append("Exception in Plug-In/Format UI: " & ex.Message)
            End If
        End Try
        Return s.ToString
    End Function

#End Region

#Region "Run Time"

    ''' <summary>
    ''' Passes mvarAI to the plug-in's HandleAction and returns its result. An unresolved plug-in
    ''' returns False without logging. An exception is logged with the event name and also returns
    ''' False.
    ''' </summary>
    Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer) As Boolean
        'the plug-in has to handle the action, if it returns false, then the action failed in some way and we get true.
        Dim out As Boolean
        Try
            If Voice_Command Is Nothing Then Voice_Command = ""
            If Plug() Is Nothing Then Return False
            out = Plug.HandleAction(mvarAI)
        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(evRef) & " plugin action failed:" & ex.Message, "", 0, "HomeSeer", 0, True)
            out = False
        End Try
        Return out
    End Function

#End Region


End Class
End Namespace
