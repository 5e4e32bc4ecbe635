' Holds one plug-in trigger in memory and hands nearly every question about it to the plug-in
' holder found by the stored plug-in name and instance: whether it is configured, its web UI, its
' condition state and whether it fires. The shared state is the mvarTI structure, which carries
' the event reference, the trigger and sub-trigger numbers, the instance and the plug-in's own
' data, plus the mvarTrigMISC flag word. BuildUI either lists the plug-ins that offer triggers or
' asks the chosen plug-in for its form. ProcessPostUI records the chosen plug-in, forwards the
' posted values and stores the structure the plug-in returns, which FormatUI and TriggerTrue then
' pass back to it. The holder is looked up again on every call, and most failures come back as
' False, 0 or an empty string.
Imports System.ComponentModel
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
    ''' <summary>
    ''' Newtonsoft serializes the public fields mvarPlugName, mvarInstance and mvarTI, so renaming
    ''' them changes the stored format; UIMessage and iTrigMisc carry JsonIgnore and are not stored.
    ''' </summary>
    <Serializable>
    Friend Class EvTrig_PLUGIN
        Implements EvTrig_BASE

        'in-mem version of a plug-in trigger
        ' this in-mem trigger is not associated with a group

        ' note that the plug-in API has support for plug-ins to declare triggers; however, they are handled differently
        ' when they are loaded into the trigger collection, and when being used by the events object, these triggers
        ' actually appear like daily/repeating triggers, in that there is a group, just a single trigger in the group
        ' and multiple actions.

        'this class is used to define an event that must be triggered via API calls by a plug-in
        'the plug-in simply passes this class's structure back to us with the evRef set to be
        ' the trigger reference in the event, and is then available to be acted upon

        'in other words, a plug-in can use the TrigInfo structure that is passed in a callback to the Hasaction
        ' routine to trigger an event via the API, by calling the TriggerFire API call and passing that structure

        'all other triggers in this software do not use this class definitions
        ' instead, those others directly add their triggers to the collection in the EVENT object
        ' in other words, this class CreateTrigger is only used for plug-ins to get in-mem representation of their
        ' triggers.

        Private mvarTriggerGroupID As Short
        Private mvarLast_Trigger_Time As DateTime
        Private mvarlasttriggertimevalid As Boolean
        Private mvarRetrigger_Delay As Integer
        Private mvarTriggered As Boolean
        ''' <summary>
        ''' Bit flags of evTrigMISC values, tested by Misc and changed by Misc_Set and Misc_Clear;
        ''' reading TriggerConfigured keeps the TRIGGER_CONFIGURED bit in step with the plug-in's
        ''' answer.
        ''' </summary>
        Private mvarTrigMISC As UInt32
        ''' <summary>
        ''' Maps Nothing to an empty string so the many pi_Name.Trim() calls cannot fail on a null
        ''' name; ProcessPostUI sets it from the PlugSelect control.
        ''' </summary>
        Friend WriteOnly Property mvarPIName As String
            Set(value As String)
                If value Is Nothing Then value = ""
                mvarPlugName = value
            End Set
        End Property
        ''' <summary>
        ''' Writes the instance to both mvarInstance and mvarTI.Instance, so the holder lookup and
        ''' the structure passed to the plug-in use the same instance.
        ''' </summary>
        Friend WriteOnly Property mvarPIInstance As String
            Set(value As String)
                If value Is Nothing Then value = ""
                mvarInstance = value
                mvarTI.Instance = value
            End Set
        End Property

        Public mvarPlugName As String = ""
        Public mvarInstance As String = ""
        ''' <summary>
        ''' Passed to the plug-in on each trigger call; evRef, PlugTriggerType and TriggerSubType
        ''' read and write its members, and ProcessPostUI replaces the whole structure with what the
        ''' plug-in returns.
        ''' </summary>
        Public mvarTI As IPlugInAPI.strTrigActInfo = New IPlugInAPI.strTrigActInfo
        Private mvarMessage As String = ""

        ''' <summary>
        ''' Nothing is stored as an empty string in both directions, so callers always get a
        ''' non-null message.
        ''' </summary>
        <JsonIgnore()>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                    Return
                End If
                mvarMessage = value
            End Set
        End Property
        ''' <summary>
        ''' Returns Nothing when no plug-in name is set or the global gHSPI is absent; otherwise it
        ''' looks up the holder by ID using the name, then by name and instance. Nothing is cached,
        ''' so a plug-in that connects later is found on the next call.
        ''' </summary>
        Private Function Plug() As AbstractPluginHolder
            ' if the plug-in is not yet connected, we return NOTHING
            If String.IsNullOrEmpty(pi_Name.Trim()) Then Return Nothing
            If gHSPI Is Nothing Then Return Nothing

            Dim pio As AbstractPluginHolder = Nothing
            pio = gHSPI.GetPluginHolderByID(pi_Name)
            If pio Is Nothing Then
                'try getting it by name
                pio = gHSPI.GetPlugin(pi_Name, pi_Instance)
            End If
            Return pio
        End Function

        ''' <summary>
        ''' True only when a holder is found and its PluginId is not empty; any exception gives
        ''' False.
        ''' </summary>
        Public Function IsJUIPlugin() As Boolean
            Try
                Dim p As AbstractPluginHolder = Me.Plug()
                If p IsNot Nothing Then
                    If p.PluginId <> "" Then Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' When no holder is found, calling through Nothing throws inside the Try and the property
        ''' returns False.
        ''' </summary>
        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Try
                    Return Plug().HasConditions(TriggerNumber)
                Catch ex As Exception
                End Try
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Try
                    Dim p As AbstractPluginHolder = Plug()
                    If p Is Nothing Then Return False
                    Return p.HasTriggers()
                Catch ex As Exception
                End Try
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Uses the stored trigger number mvarTI.TANumber; with no holder, or on any exception, the
        ''' count is 0.
        ''' </summary>
        Private ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Try
                    If Plug() IsNot Nothing Then
                        Return Plug().SubTriggerCount(mvarTI.TANumber)
                    End If
                Catch ex As Exception
                End Try
                Return 0
            End Get
        End Property
        Public ReadOnly Property TriggerCount As Integer
            Get
                Try
                    Dim p As AbstractPluginHolder = Plug()
                    If p IsNot Nothing Then Return p.TriggerCount()
                Catch ex As Exception
                End Try
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' This parameterless form of the interface member always returns an empty string.
        ''' </summary>
        Private ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Uses the stored trigger number; the public overload below takes the trigger number from
        ''' the caller instead.
        ''' </summary>
        Private ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Try
                    Return Plug().SubTriggerName(mvarTI.TANumber, iSubTrig)
                Catch ex As Exception
                End Try
                Return ""
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(iTrigger As Integer, iSubTrig As Integer) As String
            Get
                Try
                    Return Plug().SubTriggerName(iTrigger, iSubTrig)
                Catch ex As Exception
                End Try
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Reading this also sets or clears the TRIGGER_CONFIGURED flag. When no holder is found,
        ''' the early Return skips that step and the flag keeps its previous value; when the plug-in
        ''' throws, the flag is cleared.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim hasit As Boolean = False
                Try
                    Dim p As AbstractPluginHolder = Plug()
                    If p Is Nothing Then Return False
                    hasit = p.TriggerConfigured(mvarTI)
                Catch ex As Exception
                    hasit = False
                End Try
                If hasit Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return hasit
            End Get
        End Property
        ''' <summary>
        ''' Passes the whole mvarTI to the plug-in; a missing holder or any exception gives False.
        ''' </summary>
        Public Function TriggerReferencesDevice(dvRef As Integer) As Boolean
            Dim b As Boolean = False
            Try
                b = Plug().TriggerReferencesDevice(mvarTI, dvRef)
            Catch ex As Exception
                b = False
            End Try
            Return b
        End Function

        ''' <summary>
        ''' With DefaultValue 0 and IgnoreAndPopulate, a group ID of 0 is left out of the JSON and
        ''' is filled back in as 0 when it is missing on load.
        ''' </summary>
        <DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        ''' <summary>
        ''' Kept inside mvarTI rather than in its own field, so every structure handed to the
        ''' plug-in names the event it belongs to.
        ''' </summary>
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarTI.evRef
            End Get
            Set(value As Integer)
                mvarTI.evRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_PLUGIN
            End Get
        End Property
        ''' <summary>
        ''' For example, a name of " Foo " gives "A Foo Event Occurs"; an empty name gives the
        ''' generic text.
        ''' </summary>
        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Try
                    If String.IsNullOrEmpty(pi_Name.Trim()) Then Return "A Plug-In Event Occurs"
                    Return "A " & pi_Name.Trim() & " Event Occurs"
                Catch ex As Exception
                End Try
                Return "A Plug-In Event Occurs"
            End Get
        End Property
        ''' <summary>
        ''' Asks the plug-in for the name of the given trigger number; with no holder it returns an
        ''' empty string.
        ''' </summary>
        Public ReadOnly Property PlugTriggerName(iTrig As Integer) As String
            Get
                Try
                    If Plug() IsNot Nothing Then
                        Return Plug().TriggerName(iTrig)
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                End Try
                Return ""
            End Get
        End Property
        ''' <summary>
        ''' Stored as mvarTI.TANumber, which SubTriggerCount and SubTriggerName also read.
        ''' </summary>
        Public Property PlugTriggerType As Integer
            Get
                Return mvarTI.TANumber
            End Get
            Set(value As Integer)
                mvarTI.TANumber = value
            End Set
        End Property
        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTI.SubTANumber
            End Get
            Set(value As Integer)
                Try
                    mvarTI.SubTANumber = value
                Catch ex As Exception
                End Try
            End Set
        End Property
        <JsonIgnore()>
        Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(Value As UInt32)
                mvarTrigMISC = Value
            End Set
        End Property
        ''' <summary>
        ''' The And result converts to True when it is nonzero; for example, flags 5 with check 4
        ''' gives 4, so True, while check 2 gives 0, so False.
        ''' </summary>
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (mvarTrigMISC And CheckMisc) Then Return True
            Return False
        End Function
        ''' <summary>
        ''' For example, flags 4 with Misc_Set of 1 becomes 5.
        ''' </summary>
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        ''' <summary>
        ''' And Not clears only the given bits; for example, flags 6 with Misc_Clear of 2 becomes 4.
        ''' </summary>
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        Friend Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim stb As New Text.StringBuilder

            ' Fallback text returned by the early exits below. Those exits return s, not the
            ' builder.
            Dim s As String = ""
            s &= "<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>"
            s &= "No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer."
            s &= "</b></font><br>" & vbNewLine
            Dim ctrlinfo As eventsPageBuilder.EventWebControlInfo
            Try
                ' Decodes a control ID made from "Testing" and sUnique; if decoding works, its
                ' event reference is copied into mvarTI, otherwise the stored evRef stays.
                ctrlinfo = eventsPageBuilder.Util_Get_Control_Info("Testing" & sUnique)
            Catch ex As Exception
                ctrlinfo.Decoded = False
            End Try
            If ctrlinfo.Decoded Then
                mvarTI.evRef = ctrlinfo.EvRef
            End If
            Try
                If gHSPI Is Nothing Then Return s
                ' The plug-in picker is built only when no holder resolves and no name is stored.
                ' A stored name whose plug-in is not connected goes to the else branch and gets a
                ' "not running" message.
                If Plug() Is Nothing AndAlso String.IsNullOrEmpty(pi_Name.Trim()) Then
                    'we need to add the top level controller to select the plug-in object that we will end up using for the trigger
                    Dim Ctrl As New clsJQuery.jqDropList("PlugSelect" & sUnique, "Events", True)
                    Dim piCount As Integer = 0
                    Ctrl.toolTip = "Use this list of plug-ins which offer Triggers to choose the plug-in trigger that you want to use."
                    ' The blank first item is pre-selected, so an item count of 1 later means that
                    ' no plug-in was added.
                    Ctrl.AddItem(" ", " ", True)

                    If gHSPI.IOobjs Is Nothing Then Return s
                    If gHSPI.IOobjs.Count < 1 Then Return s

                    Dim piobj As AbstractPluginHolder = Nothing
                    For i As Integer = 0 To gHSPI.IOobjs.Count - 1
                        piobj = gHSPI.IOobjs.Values(i)
                        If piobj IsNot Nothing Then
                            ' piCount counts every plug-in with an interface, whether or not it
                            ' offers triggers, so the two error messages below can be told apart.
                            If Not piobj.HasNoInterface() Then
                                piCount += 1
                                Try
                                    ' A plug-in that reports no triggers is still listed if any
                                    ' trigger number from 1 to its TriggerCount has conditions;
                                    ' Exit For stops after the first match, so it is listed once.
                                    If Not piobj.HasTriggers() Then
                                        'old style plug-in
                                        ' we only add it to the list if it has one or more trigger
                                        For ll As Integer = 1 To piobj.TriggerCount()
                                            If piobj.HasConditions(ll) Then
                                                Ctrl.AddItem(piobj.PluginName, piobj.PluginName, False)
                                                Exit For
                                            End If
                                        Next

                                    Else
                                        Ctrl.AddItem(piobj.PluginName, piobj.PluginName, False)
                                    End If
                                Catch ex As Exception
                                End Try

                            End If
                        End If
                    Next

                    If Ctrl.items.Count = 1 Then
                        ' only the empty item was added, so we report the error
                        stb.Append("<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        If piCount < 1 Then
                            stb.Append("No plug-ins were found.  If there are plug-ins in the system, please make sure they are running and connected to HomeSeer.")
                        Else
                            stb.Append("No plug-ins that support triggers were found.  If you believe this is in error, please make sure your plugins are running and connected to HomeSeer.")
                        End If
                        stb.Append("</b></font><br>" & vbNewLine)
                    Else
                        'we have at least the dummy and one plug-in to select
                        stb.Append(Ctrl.Build & "<br>" & vbNewLine)
                    End If

                Else
                    'this is configured for a specific plug-in, let's get the trigger specific info from the plug-in
                    Try
                        If Plug() Is Nothing Then
                            If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                                Return "The plug-in " & pi_Name & " is not running or is not connected to HomeSeer."
                            Else
                                Return "Error, could not get a reference to the plug-in. Plug-In name is empty."
                            End If
                        End If
                        ' The plug-in builds its own trigger form from sUnique and the current
                        ' mvarTI.
                        stb.Append(Plug().TriggerBuildUI(sUnique, mvarTI))
                    Catch ex As Exception
                        ' Clearing the builder drops any partial output, so only the error text is
                        ' returned.
                        stb.Length = 0
                        stb.Append("<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                        stb.Append("Error calling the plug-in to get the trigger UI: " & ex.Message)
                        stb.Append("</b></font><br>" & vbNewLine)
                    End Try
                End If
            Catch ex As Exception
                stb.Length = 0
                stb.Append("<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>")
                stb.Append("Error generating Trigger UI for Plug-In Trigger: " & ex.Message)
                stb.Append("</b></font><br>" & vbNewLine)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns an empty string when there is nothing to report; otherwise it returns the
        ''' plug-in's message or an error text.
        ''' </summary>
        Friend Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""

            Dim parts As Collections.Specialized.NameValueCollection
            Dim ParamsWeCareAbout As New Specialized.NameValueCollection
            Dim sResult As New Text.StringBuilder

            Try
                ' Decodes the URL-encoded form body into key and value pairs.
                parts = System.Web.HttpUtility.ParseQueryString(Data)
                If parts IsNot Nothing AndAlso parts.Count > 0 Then
                    Dim sKey As String
                    Dim sVal As String
                    Dim ctrlinfo As eventsPageBuilder.EventWebControlInfo

                    ' Here the viewchange value is Base64 of UTF-16 JSON describing one
                    ' JuiViewChange; only its Id and Value pair is forwarded, and no other posted
                    ' key is read.
                    If parts("action") = "update_jui_trig" Then
                        Dim data_value As String = parts("viewchange")
                        If Not IsNothing(data_value) Then
                            Dim valueAsByte() As Byte = System.Convert.FromBase64String(data_value)
                            Dim v_change As Web_UI_BootstrapDefault.JuiViewChange = CType(JsonConvert.DeserializeObject(Text.Encoding.Unicode.GetString(valueAsByte), GetType(Web_UI_BootstrapDefault.JuiViewChange)), Web_UI_BootstrapDefault.JuiViewChange)
                            ParamsWeCareAbout.Add(v_change.Id, CStr(v_change.Value))
                        End If
                    Else

                        ' Each key except "id" is decoded as an event page control, and it is used
                        ' only when its group ID and trigger ID match this trigger.
                        For i As Integer = 0 To parts.Count - 1
                            sKey = parts.GetKey(i)
                            sVal = parts.Item(sKey).Trim
                            If Not Global_Utils.StringIsNullOrEmpty(sKey) Then
                                If sKey.Trim <> "id" Then
                                    ctrlinfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                    If ctrlinfo.Decoded AndAlso (ctrlinfo.EventTriggerGroupID = TriggerGroupID And ctrlinfo.TriggerORActionID = TriggerID) Then
                                        Select Case ctrlinfo.Name_or_ID
                                            ' These are controls of the events page itself, not
                                            ' plug-in fields, so they are never sent to the
                                            ' plug-in.
                                            Case "Trigger_Select", "AddTrigger", "Delete", "DivTrigDrag", "TrigIFANDIFORIF", "EditTrig", "SaveTrig", "Trig", "SubTrig", "NewGlobalCondition", "DivGCondDrag", "GlobalCondEditAll", "AddGlobalCondition", "GlobalCondTrigIFANDIFORIF", "EditGlobalCond", "SaveGlobalCond", "GlobalCond", "SubGlobalCond", "DeleteGlobalCond"
                                                'ignore these
                                                Continue For
                                            ' Stores the chosen plug-in name; Continue keeps the
                                            ' selector itself from being forwarded.
                                            Case "PlugSelect"
                                                'plugin selected for this group
                                                mvarPIName = sVal.Trim()
                                                Continue For
                                            Case Else
                                        End Select
                                        'Other controls/params get passed for the specific plug-in
                                        ParamsWeCareAbout.Add(sKey, sVal)
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If
                ' Tested after the loop, so a plug-in chosen in this same post receives the
                ' remaining values right away.
                If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                    If ParamsWeCareAbout IsNot Nothing AndAlso ParamsWeCareAbout.Count > 0 Then

                        'call the routine to process the parameters
                        Try
                            Dim tact As IPlugInAPI.strTrigActInfo = Me.mvarTI
                            Dim result As IPlugInAPI.strMultiReturn
                            ' The plug-in returns a strMultiReturn; its TrigActInfo replaces the
                            ' stored structure, and its DataOut becomes DataIn so the plug-in's
                            ' saved data goes back to it on later calls.
                            result = Plug().TriggerProcessPostUI(ParamsWeCareAbout, mvarTI)
                            mvarTI = result.TrigActInfo
                            mvarTI.DataIn = result.DataOut
                            ' A blank or missing message from the plug-in leaves the result empty.
                            If Not (result.sResult Is Nothing) AndAlso
                        Not String.IsNullOrEmpty(result.sResult.Trim) Then
                                sResult.Length = 0
                                sResult.Append(result.sResult)
                            End If
                        Catch ex As Exception
                            sResult.Length = 0
                            sResult.Append("Error, Exception calling Trigger Post UI in plug-in: " & pi_Name & ": " & ex.Message)
                        End Try
                    End If

                End If
            Catch ex As Exception
                sResult.Length = 0
                sResult.Append("Error, Exception in Plug-In Trigger Post UI: " & ex.Message)

            End Try
            Return sResult.ToString
        End Function

        ''' <summary>
        ''' With no holder, it explains whether the plug-in is not connected or not yet chosen;
        ''' otherwise it returns the plug-in's text, or nothing if that text is empty.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim s As New Text.StringBuilder
            Dim sFmtUI As String
            Try
                If Plug() Is Nothing Then
                    'Can't display the UI, but can issue a name or generic message
                    If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                        s.Append("The trigger for " & pi_Name & " cannot be displayed as the plug-in is not running or is not connected to HomeSeer.")
                    Else
                        s.Append("The trigger for the plug-in cannot be displayed because the plug-in has not been chosen or set for use with this trigger.")
                    End If
                Else
                    sFmtUI = ""
                    sFmtUI = Plug().TriggerFormatUI(mvarTI)
                    If Not sFmtUI Is Nothing AndAlso Not String.IsNullOrEmpty(sFmtUI) Then
                        s.Append(sFmtUI)
                    End If
                End If
            Catch ex As Exception
                If Not String.IsNullOrEmpty(pi_Name.Trim()) Then
                    s.Append(" ERROR: The trigger for " & pi_Name.Trim() &
                     " cannot be displayed due to this exception: " & ex.Message)
                Else
                    s.Append(" ERROR: The trigger for a plug-in cannot be displayed due to this exception: " &
                     ex.Message)
                End If
            End Try
            Return s.ToString()
        End Function

        ''' <summary>
        ''' Works only when the holder is a PluginHolder: its interface is cast to IPlugInAPI and
        ''' read or written with mvarTI. Other holders read as False and ignore writes, and False is
        ''' left out of the JSON.
        ''' </summary>
        <DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Try
                    If TypeOf Plug() Is PluginHolder Then Return CType(Plug().GetInterface(), IPlugInAPI).Condition(mvarTI)
                Catch ex As Exception
                End Try
                Return False
            End Get
            Set(value As Boolean)
                Try
                    If TypeOf Plug() Is PluginHolder Then CType(Plug().GetInterface(), IPlugInAPI).Condition(mvarTI) = value
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Maps a stored Nothing to an empty string, so callers can Trim the result without a null
        ''' check.
        ''' </summary>
        Friend ReadOnly Property pi_Name As String
            Get
                If (mvarPlugName Is Nothing) Then mvarPlugName = ""
                Return mvarPlugName
            End Get
        End Property
        Friend ReadOnly Property pi_Instance As String
            Get
                If (mvarInstance Is Nothing) Then mvarInstance = ""
                Return mvarInstance
            End Get
        End Property

        ''' <summary>
        ''' Returns False when the event cannot be found, when the system is catching up and the
        ''' event lacks the INCLUDE_PF flag, when the plug-in is still pending creation or not
        ''' connected, or when the plug-in throws.
        ''' </summary>
        Public Function TriggerTrue(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
            'the event system will call this routine to determine if a trigger should be true
            ' these plug-in triggers have their internals saved in the PLUG-IN, so this
            ' routine asks the plug-in directly.

            'the plug-in calls the API appropriately with a structure that contains calling
            ' parameters that can be used to define which trigger is to fire
            Dim e As EventClass = Nothing
            Try
                e = EventManager.GetEvent(evRef)
            Catch ex As Exception
                e = Nothing
            End Try

            If e Is Nothing Then Return False
            ' While gCatchingUp is set, only events carrying INCLUDE_PF are passed on to the
            ' plug-in.
            If gCatchingUp AndAlso Not e.MiscCheck(evMISC.INCLUDE_PF) Then Return False

            Dim pio As AbstractPluginHolder = Plug()

            ' A holder still pending under this name and instance ends the check early, before the
            ' plug-in is called.
            If pio Is Nothing AndAlso gHSPI.IOobjsPendingGet(pi_Name, pi_Instance) IsNot Nothing Then
                'the plug-in is still being created; bail!
                Return False
            End If

            Try
                If pio Is Nothing Then Return False
                ' The structure sent by the plug-in is passed through as received, not the stored
                ' mvarTI.
                Return pio.TriggerTrue(TrigInfo, True)
            Catch ex As Exception
                ' The event name in the warning comes from TrigInfo.evRef, the reference the
                ' plug-in supplied.
                WriteMon("Warning", "Exception attempting to evaluate a plug-in trigger in event " & EventName(TrigInfo.evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' All state comes from the field initializers; the name, instance and mvarTI are filled in
        ''' afterwards.
        ''' </summary>
        Public Sub New()
        End Sub

    End Class
End Namespace
