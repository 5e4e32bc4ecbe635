' Exposes the HSTouch server to the HomeSeer host as both a plug-in and a remote-control endpoint.
' Remote calls, broadcasts and client commands go straight to HST_Server, and named calls are
' dispatched by reflection onto this class's public members. The single event action is handled in
' stages that share one key scheme: ActionBuildUI renders the form from stored data,
' ActionProcessPostUI turns the posted fields into a Util.action serialized into DataOut,
' ActionConfigured and ActionFormatUI read that data back to validate and summarise it, and
' HandleAction deserializes it again and sends the matching command. Stored keys are a field
' prefix joined to the action's UID (or an underscore and the event reference), and fields are
' found by substring match. Most other interface members, including the media-player and trigger
' members, return empty or default values.
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.clsJQuery.jqTextBoxBootstrap

Namespace HSPI_HSTOUCH

    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class HSTouchHSPI
        Implements IAllRemoteAPI

        Public OurInstanceFriendlyName As String
        Public Shared bShutDown As Boolean
        Private AlreadyDisplayedError As Boolean 'used in prevention of multiple errors for same problem

        Private lPairs As Integer = 0 'number of configuration settings pairs in the settings file
        Private tPair() As Pair       'temporary array of settings pairs loaded from settings file


        ''' <summary>
        ''' The numeric values double as the option values of the type drop list in ActionBuildUI
        ''' and as the stored "HSType" value, so renumbering a member changes how already saved
        ''' actions are read back.
        ''' </summary>
        Private Enum ActionSubType As Integer
            not_set = 0
            message = 1
            screen = 2
            screen_top = 3
            set_url = 4
            sim_press = 5
            sim_release = 6
            close_screen = 7
        End Enum

        ''' <summary>
        ''' Scratch collection shared by the action methods; each of them replaces it with a fresh
        ''' instance and refills it from ActInfo.DataIn before reading it, so nothing from an
        ''' earlier call is used.
        ''' </summary>
        Dim action As New Util.action
        Dim actions As New Util.hsCollection
        ''' <summary>
        ''' Page name given to every jQuery control built for the action form.
        ''' </summary>
        Const Pagename As String = "Events"
        ''' <summary>
        ''' Looks up a public method of this class whose name equals proc and invokes it with parms
        ''' as its arguments; an unknown name is logged and yields Nothing, and any exception from
        ''' the lookup or the invoked method is logged with its stack trace and also yields Nothing.
        ''' </summary>
        Public Function PluginFunction(proc As String, parms() As Object) As Object Implements IAllRemoteAPI.PluginFunction
            'execute the routine in this class with the name proc
            Try

                Dim MI As System.Reflection.MethodInfo = Me.GetType.GetMethod(proc)
                If (MI Is Nothing) Then
                    WriteMon("HSTouch Server", "Method " & proc & " does not exist in this plugin.", "", 0, "HomeSeer", 0, True)
                    Return Nothing
                Else
                    ' The invoked method's return value is handed back unchanged; a Sub returns
                    ' Nothing here.
                    Return MI.Invoke(Me, parms)
                End If
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error in PluginProc: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True)
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Reads a public property of this class by name; parms is not used, so only parameterless
        ''' properties can be read this way, and an unknown name or any exception gives Nothing.
        ''' </summary>
        Public Function PluginPropertyGet(proc As String, parms() As Object) As Object Implements IAllRemoteAPI.PluginPropertyGet
            'get a property
            Try

                Dim pinfo As System.Reflection.PropertyInfo = Me.GetType.GetProperty(proc)
                If pinfo Is Nothing Then Return Nothing
                Return pinfo.GetValue(Me, Nothing)
            Catch ex As Exception

            End Try
            Return Nothing

        End Function

        Public Sub PluginPropertySet(proc As String, value As Object) Implements IAllRemoteAPI.PluginPropertySet

            Try
                ' An unknown property name makes GetProperty return Nothing, and the resulting
                ' exception is swallowed by the empty Catch, so the call then does nothing.
                Me.GetType.GetProperty(proc).SetValue(Me, value, Nothing)
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Passes the message, duration text and client target straight to HST_Server without
        ''' checking them.
        ''' </summary>
        Public Sub BroadcastMessage(msg As String, duration As String, client As String) Implements IAllRemoteAPI.BroadcastMessage

            HST_Server.Broadcast(msg, duration, client)

        End Sub

        Public Sub ClientAction(action_type As Integer, destination As String, parm1 As String, parm2 As String) Implements IAllRemoteAPI.ClientAction

            HST_Server.ClientAction(action_type, destination, parm1, parm2)

        End Sub

        Public Sub RestartClient(destination As String) Implements IAllRemoteAPI.RestartClient

            HST_Server.RestartClientFromAPI(destination)

        End Sub

        ''' <summary>
        ''' The True argument is the same one ActionBuildUI passes when it lists the clients for the
        ''' checkboxes.
        ''' </summary>
        Public Function ClientList() As SortedList Implements IAllRemoteAPI.ClientList

            Return HST_Server.ClientList(True)

        End Function

        Public Sub Speak(txt As String, destination As String) Implements IAllRemoteAPI.Speak

            HST_Server.Speak(txt, destination)

        End Sub

        ''' <summary>
        ''' Returns a fixed string; assignments are ignored, so the value never changes at run time.
        ''' </summary>
        Public Property HSOwned As String Implements IPlugInAPI.HSOwned
            Get
                Return "HSENC2xp79vS13GreByWgMMXB6Lg=="
            End Get
            Set(ByVal value As String)
                'Ignore
            End Set
        End Property

        Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
            Return 1
        End Function

        Public Property ActionAdvancedMode As Boolean Implements IPlugInAPI.ActionAdvancedMode
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Builds the HTML for the action editor. Saved data is deserialized into the shared action
        ''' collection, field values are picked out by key, and then the type drop list, the client
        ''' checkboxes and the text boxes for the chosen type are emitted. Every control name ends
        ''' in UID &amp; sUnique, and ActionProcessPostUI relies on exactly these names when it
        ''' parses the post.
        ''' </summary>
        Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
            Dim UID As String = ActInfo.UID

            action = New Util.action
            Dim tmp As New Object

            ' A failed deserialization is logged and leaves an empty action, so the form opens
            ' with nothing filled in instead of failing.
            If ActInfo.DataIn IsNot Nothing Then
                Try
                    Util.DeSerializeObjectHST(ActInfo.DataIn, tmp, "")
                    If tmp IsNot Nothing Then
                        For Each key As String In tmp.Keys
                            action.Add(tmp(key), key)
                        Next
                    End If
                Catch ex As Exception
                    WriteDebug("Error in ActionBuildUI: " & ex.Message)
                    action = New Util.action
                End Try
            Else
                action = New Util.action
            End If

            Dim stb As New System.Text.StringBuilder
            Dim client_selected As String = ""
            Dim screen_selected As String = ""
            Dim message_txt As String = ""
            Dim element_txt As String = ""
            Dim url_txt As String = ""
            Dim duration_txt As String = ""
            Dim type As ActionSubType = ActionSubType.not_set
            For Each key As String In action.Keys
                ' Select Case True runs the first Case whose test is true; InStr > 0 means the key
                ' merely contains "prefix-UID", so keys that also carry the sUnique suffix still
                ' match.
                Select Case True
                    Case InStr(key, "HSType-" & UID) > 0
                        ' The stored value is converted to the enum; a value with no matching
                        ' member still leaves type above zero, so the client list is shown but no
                        ' field box.
                        type = action(key)
                    Case InStr(key, "client-" & UID) > 0
                        client_selected = action(key)
                    Case InStr(key, "screen-" & UID) > 0
                        screen_selected = action(key)
                    Case InStr(key, "message-" & UID) > 0
                        message_txt = action(key)
                    Case InStr(key, "element-" & UID) > 0
                        element_txt = action(key)
                    Case InStr(key, "url-" & UID) > 0
                        url_txt = action(key)
                    Case InStr(key, "duration-" & UID) > 0
                        duration_txt = action(key)
                    Case InStr(key, "camera-" & UID) > 0
                End Select
            Next
            ' The drop list posts back under "HSType-" & UID & sUnique, the key form that
            ' ActionProcessPostUI recognises.
            Dim dl As New clsJQuery.jqDropList("HSType-" & UID & sUnique, Pagename, True)
            dl.className = "mdb-select md-form"

            ' Exactly one item is marked selected, the one whose value equals the stored type;
            ' with no saved data that is the "(Choose ...)" item with value 0.
            dl.AddItem("(Choose an HSTouch Action)", 0, IIf(type = ActionSubType.not_set, True, False))
            dl.AddItem("Send Message to Client(s)", 1, IIf(type = ActionSubType.message, True, False))
            dl.AddItem("Display a Screen by itself", 2, IIf(type = ActionSubType.screen, True, False))
            dl.AddItem("Display a Screen on Top of Another Screen", 3, IIf(type = ActionSubType.screen_top, True, False))
            dl.AddItem("Close a Screen", 7, IIf(type = ActionSubType.close_screen, True, False))
            dl.AddItem("Set URL property of an Element", 4, IIf(type = ActionSubType.set_url, True, False))
            dl.AddItem("Simulate a Press of an Element", 5, IIf(type = ActionSubType.sim_press, True, False))
            dl.AddItem("Simulate a Release of an Element", 6, IIf(type = ActionSubType.sim_release, True, False))
            stb.Append(dl.Build)
            stb.Append("<br>")

            ' Client and field controls appear only once a type other than not_set has been
            ' chosen, so a new action first shows only the drop list.
            If type > 0 Then
                stb.Append("Client(s):")
                Dim allClients As String = ""
                ' "All Clients" is the value ActionProcessPostUI stores when the All box was
                ' ticked, so the box is pre-checked only for that exact value.
                If client_selected = "All Clients" Then allClients = "checked"
                stb.Append("<div class='list-group' id='clientselector" & UID & "'>")
                stb.Append("<div class='row'>")
                stb.Append("<div class='col'>")
                stb.Append("<div class='hs-toggle'>")
                stb.Append("<span class='hs-toggle-control'>")
                stb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                ' Ticking All unchecks every ticked box inside this client selector and then
                ' re-ticks the All box through its checkall class. The name "client_all-" & UID &
                ' sUnique makes ActionProcessPostUI read the client name as "all".
                stb.Append("<input type='checkbox' onclick='if (this.checked){ $(""#clientselector" & UID & """).find(""input[type=checkbox]:checked"").prop(""checked"",false); " & "$(""" & ".checkall" & UID & """).prop(""checked"", true);}' class='form-check-input checkall" & UID & "' id='all" & UID & "' name='client_all-" & UID & sUnique & "' " & allClients & ">")
                stb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='all" & UID & "'></label>")
                stb.Append("</input>")
                stb.Append("</span>")
                stb.Append("</span>")
                stb.Append("<label class='hs-toggle-text' for='all'>All</label>")
                stb.Append("</div>")
                stb.Append("</div>")
                stb.Append("</div>")
                ' Each entry's Value is used both as the displayed name and inside the checkbox id
                ' and name, so the posted key carries the client name.
                Dim clients As SortedList = HST_Server.ClientList(True)

                If clients.Count > 0 Then
                    Dim tmpcheckboxclass As String = ""
                    Dim val As DictionaryEntry
                    For Each val In CType(clients, IEnumerable)
                        tmpcheckboxclass = ""
                        allClients = ""
                        Dim client_Text As String = val.Value
                        If Not client_selected = "" Then
                            ' Selected clients are stored as one pipe-joined string; for example
                            ' "Kitchen|Den" splits to two names, and the boxes for exactly those
                            ' two clients are checked.
                            Dim clients_selected() As String = client_selected.Split("|"c)
                            If clients_selected.Contains(client_Text) Then
                                tmpcheckboxclass = "checkitem"
                                allClients = "checked"
                            End If
                        End If


                        stb.Append("<div class='row'>")
                        stb.Append("<div class='col'>")
                        stb.Append("<div class='hs-toggle'>")
                        stb.Append("<span class='hs-toggle-control'>")
                        stb.Append("<span class='form-check form-check-inline hs-toggle-checkbox'>")
                        ' Ticking any single client unchecks the All box. The name "client_" &
                        ' name & "-" & UID & sUnique is what ActionProcessPostUI splits back apart
                        ' at the last dash.
                        stb.Append("<input type='checkbox' onclick='if (this.checked) $(""." & "checkall" & UID & """).prop(""checked"", false);'" & " class='form-check-input " & tmpcheckboxclass & "' id='" & client_Text & UID & "' name='" & "client_" & client_Text & "-" & UID & sUnique & "' " & allClients & ">")
                        stb.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & client_Text & UID & "'></label>")
                        stb.Append("</input>")
                        stb.Append("</span>")
                        stb.Append("</span>")
                        stb.Append("<label class='hs-toggle-text' for='" & client_Text & UID & "'>" & client_Text & "</label>")
                        stb.Append("</div>")
                        stb.Append("</div>")
                        stb.Append("</div>")
                    Next
                End If
                stb.Append("</div>")
                stb.Append("<br>")

                ' One set of text boxes per kind of action; the three screen kinds share a screen
                ' box, and press and release share an element box.
                Select Case type

                    Case ActionSubType.message
                        Dim tb As New clsJQuery.jqTextBoxBootstrap("message-" & UID & sUnique, "text", message_txt, Pagename, 40, True)
                        tb.label = "Message"
                        stb.Append(tb.Build)
                        stb.Append("<br>")
                        ' The duration text is later checked with TimeSpan.TryParse in
                        ' ActionProcessPostUI and converted for the broadcast in HandleAction.
                        stb.Append("Duration in the format 0:0:00 (hours:minutes:seconds) (0 to display until it is cleared by the user)")
                        Dim tb2 As New clsJQuery.jqTextBoxBootstrap("duration-" & UID & sUnique, "text", duration_txt, Pagename, 10, True)
                        stb.Append(tb2.Build)
                    Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                        Dim tb As New clsJQuery.jqTextBoxBootstrap("screen-" & UID & sUnique, "text", screen_selected, Pagename, 40, True)
                        tb.label = "Screen Name"
                        stb.Append(tb.Build)
                    Case ActionSubType.set_url

                        Dim tb As New clsJQuery.jqTextBoxBootstrap("element-" & UID & sUnique, "text", element_txt, Pagename, 40, True)
                        tb.label = "Element Name (Screen:Name)"
                        stb.Append(tb.Build)
                        stb.Append("<br>")

                        Dim tb2 As New clsJQuery.jqTextBoxBootstrap("url-" & UID & sUnique, "text", url_txt, Pagename, 40, True)
                        tb2.label = "URL"
                        stb.Append(tb2.Build)
                    Case ActionSubType.sim_press, ActionSubType.sim_release
                        Dim tb As New clsJQuery.jqTextBoxBootstrap("element-" & UID & sUnique, "text", element_txt, Pagename, 40, True)
                        tb.label = "Element Name (Screen:Name)"
                        stb.Append(tb.Build)
                End Select
            End If


            Return stb.ToString

        End Function

        ''' <summary>
        ''' Reports whether the saved data describes a usable action. False is returned when there
        ''' is no data, deserialization throws, or the collection is empty; otherwise every field is
        ''' read, and the check for the stored type decides.
        ''' </summary>
        Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured

            Dim UID As String = ActInfo.UID

            action = New Util.action
            Dim tmp As New Object

            If (ActInfo.DataIn IsNot Nothing) Then
                Try
                    Dim eventname As String = ""
                    Try
                        ' The event name only labels the deserialization call, so failing to look
                        ' it up is ignored and an empty name is used.
                        If (ActInfo.evRef <> 0) Then
                            eventname = EventManager.GetEvent(ActInfo.evRef).Name
                        End If
                    Catch e As Exception

                    End Try
                    Util.DeSerializeObjectHST(ActInfo.DataIn, tmp, "Event: " & eventname)
                    If (tmp IsNot Nothing) Then

                        For Each key As String In tmp.Keys
                            action.Add(tmp(key), key)
                        Next

                    End If
                Catch ex As Exception
                    Return False
                End Try
            Else
                Return False
            End If

            ' These three checks catch a deserializer that sets no entries, so an action that was
            ' never saved reports as not configured.
            If action Is Nothing Then Return False
            If action.Keys Is Nothing Then Return False
            If action.Keys.Count = 0 Then Return False

            Dim client_selected As String = ""
            Dim screen_selected As String = ""
            Dim message_txt As String = ""
            Dim element_txt As String = ""
            Dim url_txt As String = ""
            Dim duration_txt As String = ""
            Dim type As ActionSubType
            Dim configured As Boolean = True

            For Each key As String In action.Keys
                Select Case True
                    Case InStr(key, "client-" & UID) > 0
                        client_selected = action(key)
                        ' An empty client or screen value counts as not configured whatever the
                        ' type, because these checks run while the keys are scanned.
                        If client_selected = "" Then
                            configured = False
                        End If
                    Case InStr(key, "screen-" & UID) > 0
                        screen_selected = action(key)
                        If screen_selected = "" Then
                            configured = False
                        End If
                    Case InStr(key, "message-" & UID) > 0
                        message_txt = action(key)

                    Case InStr(key, "element-" & UID) > 0
                        element_txt = action(key)

                    Case InStr(key, "url-" & UID) > 0
                        url_txt = action(key)
                    Case InStr(key, "duration-" & UID) > 0
                        duration_txt = action(key)
                    Case InStr(key, "HSType-" & UID) > 0
                        type = action(key)
                End Select
            Next

            ' A type with no Case here, such as not_set, keeps configured as the key loop left it.
            Select Case type
                Case ActionSubType.message
                    ' A message needs text, a client and a duration; the duration's format is not
                    ' checked here, only that it is not empty.
                    If message_txt = "" Or client_selected = "" Or duration_txt = "" Then configured = False
                Case ActionSubType.screen, ActionSubType.screen_top, ActionSubType.close_screen
                    If client_selected = "" Or screen_selected = "" Then configured = False
                Case ActionSubType.set_url
                    If client_selected = "" Or url_txt = "" Then configured = False
                Case ActionSubType.sim_press, ActionSubType.sim_release
                    If client_selected = "" Or element_txt = "" Then configured = False
            End Select


            Return configured

        End Function

        Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
            Return 1
        End Function

        ''' <summary>
        ''' Produces the one-line summary shown in the event list. Unlike ActionBuildUI it also
        ''' accepts keys of the form "prefix_" &amp; evRef, so data stored under either key style is
        ''' summarised.
        ''' </summary>
        Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI

            Dim stb As New StringBuilder
            Dim key As String
            Dim client_selected As String = ""
            Dim screen_selected As String = ""
            Dim message_txt As String = ""
            Dim element_txt As String = ""
            Dim url_txt As String = ""
            Dim type As ActionSubType
            Dim duration_txt As String = ""
            Dim UID As String = ActInfo.UID
            action = New Util.action
            Dim tmp As New Object
            If ActInfo.DataIn IsNot Nothing Then
                Try
                    Util.DeSerializeObjectHST(ActInfo.DataIn, tmp, "")
                    If tmp IsNot Nothing Then
                        For Each key In tmp.Keys
                            action.Add(tmp(key), key)
                        Next
                    End If
                Catch ex As Exception
                    action = New Util.action
                    WriteDebug("Error in ActionFormatUI:" & ex.Message)
                End Try
            End If
            Try

                For Each key In action.Keys
                    Select Case True
                        ' With evRef 12, for example, both "HSType-" & UID and "HSType_12" select
                        ' the type; key.Contains has the same substring meaning as the InStr test
                        ' used in ActionBuildUI.
                        Case key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString)
                            type = action(key)

                        Case key.Contains("client-" & UID) Or key.Contains("client_" & ActInfo.evRef.ToString)
                            client_selected = action(key)

                        Case key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString)
                            screen_selected = action(key)

                        Case key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString)
                            message_txt = action(key)

                        Case key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString)
                            element_txt = action(key)

                        Case key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString)
                            url_txt = action(key)

                        Case key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString)
                            duration_txt = action(key)
                    End Select
                Next

                ' A type with no Case here, including not_set, leaves the summary empty.
                Select Case type

                    Case ActionSubType.screen
                        stb.Append("Switch to Screen " & screen_selected & " on client(s) " & client_selected)
                    Case ActionSubType.close_screen
                        stb.Append("Close Screen " & screen_selected & " on client(s) " & client_selected)
                    Case ActionSubType.screen_top
                        stb.Append("Switch to Screen " & screen_selected & " on top on client(s) " & client_selected)
                    Case ActionSubType.message
                        ' client_selected is shown as stored, so several clients appear
                        ' pipe-joined and the all-clients choice reads "All Clients".
                        stb.Append("Send Message  on client(s) " & client_selected & " for " & duration_txt & ". Message:" & message_txt)
                    Case ActionSubType.set_url
                        stb.Append("Set Element " & element_txt & " to url " & url_txt & " on client(s) " & client_selected)
                    Case ActionSubType.sim_press
                        stb.Append("Simulate press on Element " & element_txt & " on client(s) " & client_selected)
                    Case ActionSubType.sim_release
                        stb.Append("Simulate release on Element " & element_txt & " on client(s) " & client_selected)

                End Select
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error in HSTouch ActionFormatUI:" & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            Return stb.ToString

        End Function

        Public ReadOnly Property ActionName(ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
            Get
                Return "HSTouch Actions"
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the action from the posted form and serializes it into DataOut. A non-empty
        ''' sResult is returned as the error text, and DataOut starts as the incoming data so that
        ''' an empty post leaves the action unchanged.
        ''' </summary>
        Public Function ActionProcessPostUI(PostData As Collections.Specialized.NameValueCollection, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI

            Dim UID As String = ActInfo.UID
            Dim key As String = ""

            Dim type As ActionSubType
            Dim screen_selected As String = ""
            Dim duration_text As String = ""
            Dim ster As New IPlugInAPI.strMultiReturn

            ster.sResult = ""
            ster.DataOut = ActInfo.DataIn ' return whatever was passed in, since we are not changing anything
            ster.TrigActInfo = ActInfo
            ' An empty post returns at once, before the shared action collection is touched.
            If PostData Is Nothing Then Return ster
            If PostData.Count < 1 Then Return ster

            action = New Util.action

            ' parse from data in collection


            Dim tmp As New Object

            ' Existing saved values are loaded first, so any field not present in this post keeps
            ' its earlier value.
            If ActInfo.DataIn IsNot Nothing Then
                Try
                    Util.DeSerializeObjectHST(ActInfo.DataIn, tmp, "")
                    If tmp IsNot Nothing Then
                        For Each key In tmp.Keys
                            action.Add(tmp(key), key)
                        Next
                    End If
                Catch ex As Exception
                    action = New Util.action
                End Try
            End If


            Dim clients_selected As String = ""
            Dim client_id As String = ""
            ' Collects the ticked client checkboxes. For "client_Kitchen-ABC", dashPos is the
            ' index of the last dash, client_id becomes "ABC" (the UID & sUnique suffix) and the
            ' name becomes "Kitchen", because the seven characters of "client_" are skipped.
            For Each key In PostData.Keys
                If key.StartsWith("client_") Then
                    Dim dashPos As Integer = key.LastIndexOf("-"c)
                    client_id = key.Substring(dashPos + 1)
                    Dim client_name As String = key.Substring(7, dashPos - 7)
                    ' Ticking All wins over any single clients: "All Clients" is stored at once
                    ' and the loop stops, and clients_selected stays empty, so the block below
                    ' writes nothing more.
                    If client_name = "all" Then
                        action.Add("All Clients", "client-" & client_id)
                        Exit For
                    End If
                    If clients_selected = "" Then
                        clients_selected = client_name
                    Else
                        clients_selected = clients_selected & "|" & client_name
                    End If
                End If
            Next
            ' All single ticks are stored as one pipe-joined value under "client-" & the suffix of
            ' the last client key seen, for example "Kitchen|Den".
            If clients_selected <> "" Then
                action.Add(clients_selected, "client-" & client_id)
            End If

            Try

                ' result is True, so "Select Case result" compares each Case's Boolean with True
                ' and takes the first key test that matches, as Select Case True does in the other
                ' methods.
                Dim result As Boolean = 1

                For Each key In PostData.Keys
                    If key Is Nothing Then Continue For
                    If String.IsNullOrEmpty(key.Trim) Then Continue For

                    result = 1
                    Select Case result
                        ' The posted value is stored under the posted key itself, and the type is
                        ' read back so the duration check below knows whether this is a message
                        ' action.
                        Case key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString)
                            action.Add(PostData.Item(key), key)
                            type = action(key)
                        Case key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString)
                            action.Add(PostData.Item(key), key)
                            duration_text = action(key)
                        ' Screen, message, element and URL values are stored as posted; they are
                        ' validated only by ActionConfigured.
                        Case key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString) Or
                             key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString) Or
                             key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString) Or
                             key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString)
                            action.Add(PostData.Item(key), key)
                    End Select
                Next
                ' Serialization writes straight into DataOut; if it fails the error text is
                ' returned together with whatever DataOut then holds.
                If Not Global_Utils.SerializeObject(action, ster.DataOut) Then
                    ster.sResult = "HSTouch Server Error, Serialization failed. Signal Action not added."
                    Return ster
                End If

                If type = ActionSubType.message Then
                    Dim t As New TimeSpan
                    ' TimeSpan.TryParse accepts forms such as "0:5:00" for five minutes. DataOut
                    ' already holds the new data when this check runs, so a bad duration returns
                    ' that data along with the error text.
                    If TimeSpan.TryParse(duration_text, t) = False Then
                        ster.sResult = "Duration is not in the correct format, format is 0:0."
                        Return ster
                    End If
                End If
            Catch ex As Exception
                ster.sResult = "ERROR, Exception in Action UI of HSTouch Server: " & ex.Message
                Return ster
            End Try

            ' nothing else to do
            ster.sResult = ""
            Return ster


        End Function


        Public Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
            Return Enums.eCapabilities.CA_IO
        End Function

        Public Property Condition(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

        Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
            Return ""
        End Function

        Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
            Return Enums.ConfigDevicePostReturn.CallbackOnce
        End Function

        Public Function GenPage(ByVal link As String) As String Implements IPlugInAPI.GenPage
            Return ""
        End Function

        Public Function GetPagePlugin(ByVal page As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
            Return ""
        End Function

        ''' <summary>
        ''' Runs the saved action when the event fires: the data is deserialized, fields are read
        ''' with the same dual key forms as ActionFormatUI, and one call is made to HST_Server. True
        ''' is returned whenever data was present, even when a step inside threw and was logged.
        ''' </summary>
        Public Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction

            Dim UID As String = ActInfo.UID
            Dim type As ActionSubType
            Dim client_selected As String = ""
            Dim screen_selected As String = ""
            Dim message_txt As String = ""
            Dim element_txt As String = ""
            Dim url_txt As String = ""
            Dim duration_txt As String = ""
            Dim key As String
            action = New Util.action

            Dim tmp As New Object
            Try
                ' Without saved data there is nothing to run, so False is returned and no server
                ' call is made.
                If Not ActInfo.DataIn Is Nothing Then
                    Util.DeSerializeObjectHST(ActInfo.DataIn, tmp, "")
                    If tmp IsNot Nothing Then
                        For Each key In tmp.Keys
                            action.Add(tmp(key), key)
                        Next
                    End If

                Else
                    Return False
                End If
                For Each key In action.Keys
                    Select Case True
                        Case key.Contains("HSType-" & UID) Or key.Contains("HSType_" & ActInfo.evRef.ToString)
                            type = action(key)
                        Case key.Contains("client-" & UID) Or key.Contains("client_" & ActInfo.evRef.ToString)
                            client_selected = action(key)
                        Case key.Contains("screen-" & UID) Or key.Contains("screen_" & ActInfo.evRef.ToString)
                            screen_selected = action(key)
                        Case key.Contains("message-" & UID) Or key.Contains("message_" & ActInfo.evRef.ToString)
                            message_txt = action(key)
                        Case key.Contains("element-" & UID) Or key.Contains("element_" & ActInfo.evRef.ToString)
                            element_txt = action(key)
                        Case key.Contains("url-" & UID) Or key.Contains("url_" & ActInfo.evRef.ToString)
                            url_txt = action(key)
                        Case key.Contains("duration-" & UID) Or key.Contains("duration_" & ActInfo.evRef.ToString)
                            duration_txt = action(key)
                    End Select
                Next
                ' The all-clients choice is sent to the server as an empty client string.
                If client_selected = "All Clients" Then
                    client_selected = ""
                End If

                ' Each screen and element kind maps to a fixed action code for
                ' HST_Server.ClientAction; a type with no Case, such as not_set, sends nothing.
                Select Case type

                    Case ActionSubType.close_screen
                        HST_Server.ClientAction(80, client_selected, screen_selected, "")
                    Case ActionSubType.screen
                        HST_Server.ClientAction(60, client_selected, screen_selected, "")
                    Case ActionSubType.screen_top
                        HST_Server.ClientAction(70, client_selected, screen_selected, "")
                    Case ActionSubType.message
                        Dim t As New TimeSpan
                        TimeSpan.TryParse(duration_txt, t)
                        ' The duration is rewritten as days.hours:minutes:seconds; for example
                        ' "1:30:15" becomes "0.1:30:15". Text that fails to parse leaves t at
                        ' zero, so "0.0:0:0" is sent.
                        HST_Server.Broadcast(message_txt, t.Days.ToString & "." & t.Hours.ToString & ":" & t.Minutes.ToString & ":" & t.Seconds.ToString, client_selected)
                    Case ActionSubType.set_url
                        HST_Server.ClientAction(43, client_selected, element_txt, url_txt)
                    Case ActionSubType.sim_press
                        HST_Server.ClientAction(30, client_selected, element_txt, "")
                    Case ActionSubType.sim_release
                        HST_Server.ClientAction(35, client_selected, element_txt, "")
                End Select
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error executing HSTouch action: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            Return True

        End Function

        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers As Boolean Implements IPlugInAPI.HasTriggers
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HSCOMPort As Boolean Implements IPlugInAPI.HSCOMPort
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Every host event's parameters are queued on HST_Server whatever EventType is, and errors
        ''' while queuing are swallowed.
        ''' </summary>
        Public Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object) Implements IPlugInAPI.HSEvent
            Try

                HST_Server.EventQueueAddEvent(parms)

            Catch ex As Exception

            End Try

        End Sub

        Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO

        End Function

        Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
            Return ""
        End Function

        ''' <summary>
        ''' Always reports OK; no real status is checked.
        ''' </summary>
        Public Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements IPlugInAPI.InterfaceStatus
            Dim es As New IPlugInAPI.strInterfaceStatus
            es.intStatus = IPlugInAPI.enumInterfaceStatus.OK
            Return es
        End Function

        Public ReadOnly Property Name As String Implements IPlugInAPI.Name
            Get
                Return "HSTouch Server"
            End Get
        End Property

        Public Function PagePut(ByVal data As String) As String Implements IPlugInAPI.PagePut
            Return ""
        End Function

        Public Function PollDevice(dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice

        End Function

        Public Function PostBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
            Return ""
        End Function

        Public Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
            Return False
        End Function

        Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of HomeSeerAPI.CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti

        End Sub

        Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO

        End Sub

        Public ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        Public Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice
            Return False
        End Function

        Public Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
            Return False
        End Function

        Public Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
            Return False
        End Function

        Public Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
            Return False
        End Function

        Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
            Return ""
        End Function

        Public ReadOnly Property TriggerConfigured(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property TriggerCount As Integer Implements IPlugInAPI.TriggerCount
            Get
                Return 0
            End Get
        End Property

        Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
            Return ""
        End Function

        Public ReadOnly Property TriggerName(TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a property of an enum or value type gives that type's default
        ''' value, here and in the media-player members below.
        ''' </summary>
        Public ReadOnly Property State As HomeSeerAPI.player_state_values Implements IAllRemoteAPI.State
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Shuffled As shuffle_modes Implements IAllRemoteAPI.Shuffled
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Repeating As repeat_modes Implements IAllRemoteAPI.Repeating
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Muted As mute_modes Implements IAllRemoteAPI.Muted
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Volume As Integer Implements IAllRemoteAPI.Volume
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property PlayerPosition As Integer Implements IAllRemoteAPI.PlayerPosition
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property LibLoading As Boolean Implements IAllRemoteAPI.LibLoading
            Get
                Return Nothing
            End Get
        End Property

        Public Function TriggerProcessPostUI(PostData As Collections.Specialized.NameValueCollection, TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
            Return Nothing
        End Function

        Public Function TriggerTrue(TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
            Return True
        End Function

        Public Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
            Return False
        End Function

        Public Function Search(SearchString As String, RegEx As Boolean) As SearchReturn() Implements IPlugInAPI.Search
            Return Nothing
        End Function

        Public Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
            Return False
        End Function

        Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
            Return False
        End Function

        Public Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IAllRemoteAPI.SpeakIn
            ' Not implemented
        End Sub

        Public Sub SetPlugin(plugin_name As String, plugin_instance As String) Implements IAllRemoteAPI.SetPlugin

        End Sub

        Public Sub Pause() Implements IAllRemoteAPI.Pause

        End Sub

        Public Sub Halt() Implements IAllRemoteAPI.Halt

        End Sub

        Public Sub SkipTracks(SkipValue As Integer) Implements IAllRemoteAPI.SkipTracks

        End Sub

        Public Sub SkipToTrack(TrackName As String) Implements IAllRemoteAPI.SkipToTrack

        End Sub

        Public Sub SelectTrack(TrackKey As Integer, Optional PlaylistKey As Integer = -1) Implements IAllRemoteAPI.SelectTrack

        End Sub

        Public Sub AdjustVolume(Amount As Integer, Optional Direction As eVolumeDirection = eVolumeDirection.Exact) Implements IAllRemoteAPI.AdjustVolume

        End Sub

        Public Sub Mute(Mode As mute_modes) Implements IAllRemoteAPI.Mute

        End Sub

        Public Sub Shuffle(Mode As shuffle_modes) Implements IAllRemoteAPI.Shuffle

        End Sub

        Public Sub Repeat(Mode As repeat_modes) Implements IAllRemoteAPI.Repeat

        End Sub

        ''' <summary>
        ''' The media and library members below satisfy IAllRemoteAPI only; they return Nothing or
        ''' do nothing.
        ''' </summary>
        Public Function GetMatch(QData As Query_Object) As Response_Object Implements IAllRemoteAPI.GetMatch
            Return Nothing
        End Function

        Public Function Playlist_Add_Matched_Tracks(Playlist As Playlist_Entry, MatchInfo As Play_Match_Info) As Boolean Implements IAllRemoteAPI.Playlist_Add_Matched_Tracks
            Return Nothing
        End Function

        Public Sub PlayMatch(MatchInfo As Play_Match_Info) Implements IAllRemoteAPI.PlayMatch

        End Sub

        Public Sub Play(Key As Lib_Entry_Key) Implements IAllRemoteAPI.Play

        End Sub

        Public Sub PlayPlaylist(Playlist As Playlist_Entry) Implements IAllRemoteAPI.PlayPlaylist

        End Sub

        Public Sub PlayPlaylistAt(Playlist As Playlist_Entry, Start_Key As Lib_Entry_Key) Implements IAllRemoteAPI.PlayPlaylistAt

        End Sub

        Public Sub PlayGenre(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type) Implements IAllRemoteAPI.PlayGenre

        End Sub

        Public Sub PlayGenreAt(GenreName As String, Lib_Type As UShort, EntryType As eLib_Media_Type, Start_Track As Lib_Entry_Key) Implements IAllRemoteAPI.PlayGenreAt

        End Sub

        Public Function LibGetPlaylists(Optional Lib_Type As UShort = 0) As Playlist_Entry() Implements IAllRemoteAPI.LibGetPlaylists
            Return Nothing
        End Function

        Public Function LibGetPlaylistTracks(Playlist As Playlist_Entry) As Lib_Entry() Implements IAllRemoteAPI.LibGetPlaylistTracks
            Return Nothing
        End Function

        Public Function LibGetTracks(artist As String, album As String, genre As String, Lib_Type As UShort) As Lib_Entry_Key() Implements IAllRemoteAPI.LibGetTracks
            Return Nothing
        End Function

        Public Function LibGetAlbums(artist As String, genre As String, Lib_Type As UShort) As String() Implements IAllRemoteAPI.LibGetAlbums
            Return Nothing
        End Function

        Public Function LibGetArtists(album As String, genre As String, Lib_Type As UShort) As String() Implements IAllRemoteAPI.LibGetArtists
            Return Nothing
        End Function

        Public Function LibGetGenres(Lib_Type As UShort) As String() Implements IAllRemoteAPI.LibGetGenres
            Return Nothing
        End Function

        ''' <summary>
        ''' Nothing returned as an Integer is 0, so every library and playlist count reports zero.
        ''' </summary>
        Public Function LibGetLibraryCount() As Integer Implements IAllRemoteAPI.LibGetLibraryCount
            Return Nothing
        End Function

        Public Function LibGetLibraryCountbyEntryType(EntryType As eLib_Media_Type) As Integer Implements IAllRemoteAPI.LibGetLibraryCountbyEntryType
            Return Nothing
        End Function

        Public Function LibGetLibraryCountbyLibType(Lib_Type As UShort) As Integer Implements IAllRemoteAPI.LibGetLibraryCountbyLibType
            Return Nothing
        End Function

        Public Function LibGetLibraryCountbyType(Lib_Type As UShort, EntryType As eLib_Media_Type) As Integer Implements IAllRemoteAPI.LibGetLibraryCountbyType
            Return Nothing
        End Function

        Public Function LibGetEntry(Key As Lib_Entry_Key) As Lib_Entry Implements IAllRemoteAPI.LibGetEntry
            Return Nothing
        End Function

        Public Function LibGetLibrary() As Lib_Entry() Implements IAllRemoteAPI.LibGetLibrary
            Return Nothing
        End Function

        Public Function LibGetLibrarybyLibType(Lib_Type As UShort) As Lib_Entry() Implements IAllRemoteAPI.LibGetLibrarybyLibType
            Return Nothing
        End Function

        Public Function LibGetLibraryRange(Start As Integer, Count As Integer) As Lib_Entry() Implements IAllRemoteAPI.LibGetLibraryRange
            Return Nothing
        End Function

        Public Function LibGetLibraryRangebyEntryType(Start As Integer, Count As Integer, EntryType As eLib_Media_Type) As Lib_Entry() Implements IAllRemoteAPI.LibGetLibraryRangebyEntryType
            Return Nothing
        End Function

        Public Function LibGetLibraryRangebyLibType(Start As Integer, Count As Integer, LibType As UShort) As Lib_Entry() Implements IAllRemoteAPI.LibGetLibraryRangebyLibType
            Return Nothing
        End Function

        Public Function LibGetLibraryRangebyType(Start As Integer, Count As Integer, LibType As UShort, EntryType As eLib_Media_Type) As Lib_Entry() Implements IAllRemoteAPI.LibGetLibraryRangebyType
            Return Nothing
        End Function

        Public Function LibGetLibraryTypes() As Lib_Type() Implements IAllRemoteAPI.LibGetLibraryTypes
            Return Nothing
        End Function

        Public Function CurrentPlayListCount() As Integer Implements IAllRemoteAPI.CurrentPlayListCount
            Return Nothing
        End Function

        Public Function CurrentPlayList() As Lib_Entry_Key() Implements IAllRemoteAPI.CurrentPlayList
            Return Nothing
        End Function

        Public Function CurrentPlayListRange(Start As Integer, Count As Integer) As Lib_Entry_Key() Implements IAllRemoteAPI.CurrentPlayListRange
            Return Nothing
        End Function

        ''' <summary>
        ''' Nothing returned as a Boolean is False, so every playlist-changing call reports failure.
        ''' </summary>
        Public Function CurrentPlayListSet(TrackKeys() As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.CurrentPlayListSet
            Return Nothing
        End Function

        Public Function CurrentPlayListAdd(TrackKeys() As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.CurrentPlayListAdd
            Return Nothing
        End Function

        Public Sub CurrentPlayListClear() Implements IAllRemoteAPI.CurrentPlayListClear

        End Sub

        Public Function CurrentlyPlaying() As Lib_Entry_Key Implements IAllRemoteAPI.CurrentlyPlaying
            Return Nothing
        End Function

        Public Function Playlist_Add(Playlist As Playlist_Entry) As Boolean Implements IAllRemoteAPI.Playlist_Add
            Return Nothing
        End Function

        Public Function Playlist_Delete(Playlist As Playlist_Entry) As Boolean Implements IAllRemoteAPI.Playlist_Delete
            Return Nothing
        End Function

        Public Function Playlist_Delete_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.Playlist_Delete_Track
            Return Nothing
        End Function

        Public Function Playlist_Add_Track(Playlist As Playlist_Entry, TrackKey As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.Playlist_Add_Track
            Return Nothing
        End Function

        Public Function Playlist_Delete_Tracks(Playlist As Playlist_Entry, TrackKeys() As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.Playlist_Delete_Tracks
            Return Nothing
        End Function

        Public Function Playlist_Add_Tracks(Playlist As Playlist_Entry, TrackKeys() As Lib_Entry_Key) As Boolean Implements IAllRemoteAPI.Playlist_Add_Tracks
            Return Nothing
        End Function
    End Class

End Namespace
