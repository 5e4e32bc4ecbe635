' Runs a user script file, optionally one function in it with a parameter string, or an immediate
' script command marked by a leading "&", through Trigger.TriggerRunScript. The Script property
' joins the stored pieces (mvarScript, mvarMethod, mvarParams) into the single text the runner
' takes. IsConfigured decides from mvarScript alone whether there is anything to run. The settings
' page lists the files found in the scripts folder under the program path and offers a separate
' command box; ProcessPostUI writes the posted choices back into the same fields.
Imports System.IO
Imports System.Text

Namespace Classes

    ''' <summary>
    ''' Runs a script from the scripts folder (a .vb, .cs, .js or .txt file, optionally a function
    ''' in it with a parameter) or, when the text starts with "&amp;", an immediate script command.
    ''' The file is kept by name only (the loader strips folders). Script is the text that
    ''' Trigger.TriggerRunScript takes: file("function","parameter") or the command.
    ''' </summary>
    <Serializable()>
    Public Class EvACT_SCRIPT
        Inherits EvAct_Common

        ''' <summary>
        ''' The script file name or the "&amp;" command.
        ''' </summary>
        Public mvarScript As String = ""
        Public mvarMethod As String = ""
        Public mvarParams As String = ""
        Public script_wait As Boolean
        Public script_single_instance As Boolean

        Public Overrides ReadOnly Property ActionName As String
            Get
                Return "Run a Script or Script Command"
            End Get
        End Property

        Public Overrides ReadOnly Property Action_Type As ACTION_TYPE
            Get
                Return ACTION_TYPE.ACTION_SCRIPT
            End Get
        End Property

        ''' <summary>
        ''' Sets the script from a path: only the file name is kept.
        ''' </summary>
        Public WriteOnly Property ScriptFileOnly As String
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                Value = Value.Trim
                ' Commands are kept whole even if they contain slashes, while a path such as
                ' C:\x\scripts\lights.vb is cut to lights.vb.
                If Not Value.StartsWith("&") AndAlso (Value.Contains("/") OrElse Value.Contains("\")) Then Value = Path.GetFileName(Value)
                mvarScript = Value
            End Set
        End Property

        Public Property ScriptMethod As String
            Get
                If mvarMethod Is Nothing Then mvarMethod = ""
                Return mvarMethod
            End Get
            Set(ByVal Value As String)
                ' Function names are trimmed, but parameters are kept exactly as entered, spaces
                ' included.
                mvarMethod = If(Value, "").Trim
            End Set
        End Property

        Public Property ScriptParms As String
            Get
                If mvarParams Is Nothing Then mvarParams = ""
                Return mvarParams
            End Get
            Set(ByVal Value As String)
                mvarParams = If(Value, "")
            End Set
        End Property

        ''' <summary>
        ''' The command or file("function","parameter") as TriggerRunScript reads it; just the file
        ''' when no function is given.
        ''' </summary>
        Public ReadOnly Property Script As String
            Get
                Dim s As String = If(mvarScript, "").Trim
                ' Empty text and commands are passed on unchanged; the function-call form is built
                ' only for files.
                If s = "" OrElse s.StartsWith("&") Then Return s
                If ScriptMethod = "" AndAlso ScriptParms = "" Then Return s
                ' For the file lights.vb with function Main and parameter on, this gives
                ' lights.vb("Main","on"); with only a parameter, the function part is empty:
                ' lights.vb("","on").
                Return s & "(""" & ScriptMethod & """,""" & ScriptParms & """)"
            End Get
        End Property

        Protected Overrides Function IsConfigured() As Boolean
            Dim s As String = If(mvarScript, "").Trim
            ' A lone "&" is a command marker with no command, and "-1" is also treated as nothing
            ' chosen.
            Return s <> "" AndAlso s <> "-1" AndAlso s <> "&"
        End Function

        ''' <summary>
        ''' Runs the script, waiting for it when script_wait is set; False when nothing is set or the
        ''' script engine fails to start it.
        ''' </summary>
        Public Function Handle(ByVal Voice_Command As String, ByVal Phone_Line As Integer, ByVal Host As String) As Boolean
            If Not IsConfigured() Then Return False
            Dim owner As EventClass = EventManager.GetEvent(evRef)
            Try
                ' The log line is written before the call, and only when the owner is missing or
                ' its logging is on.
                If owner Is Nothing OrElse EvLog(owner) Then WriteMon("Event", "Running script in background: " & Script)
                ' True follows as soon as this call returns without an exception; any exception it
                ' throws is logged and turned into False.
                Trigger.TriggerRunScript(Script, script_single_instance, Phone_Line, If(Host, ""), script_wait, "Event: " & If(owner Is Nothing, "", owner.Name), "", -1, "", Nothing, evRef)
                Return True
            Catch ex As Exception
                WriteMon("Error", "Running script " & Script & ": " & ex.Message)
                Return False
            End Try
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                Dim dl As New clsJQuery.jqDropList("ScriptFile" & sUnique, "Events", True)
                Dim cur As String = If(mvarScript, "").Trim
                ' Files are keyed by name without regard to case, so the list comes out sorted
                ' alphabetically and a name seen twice is listed once.
                Dim files As New SortedList(StringComparer.OrdinalIgnoreCase)
                Dim folder As String = FixPath(gExePath & "\scripts")
                If Directory.Exists(folder) Then
                    For Each f As String In Directory.GetFiles(folder)
                        Select Case Path.GetExtension(f).ToLower
                            Case ".vb", ".cs", ".js", ".txt", ".vben"
                                Dim n As String = Path.GetFileName(f)
                                If Not files.ContainsKey(n) Then files.Add(n, n)
                        End Select
                    Next
                End If
                ' The placeholder is added, and is the selected entry, when nothing is chosen,
                ' when a command is stored, or when the stored file is no longer in the folder.
                If cur = "" OrElse cur.StartsWith("&") OrElse Not files.ContainsKey(cur) Then dl.AddItem("(Select A Script)", "", True)
                For i As Integer = 0 To files.Count - 1
                    Dim n As String = CStr(files.GetByIndex(i))
                    dl.AddItem(n, n, String.Equals(n, cur, StringComparison.OrdinalIgnoreCase))
                Next
                sb.Append("Script: " & dl.Build)
                sb.Append(" Function: " & New clsJQuery.jqTextBox("ScriptMethod" & sUnique, "text", ScriptMethod, "Events", 12, True).Build)
                sb.Append(" Parameters: " & New clsJQuery.jqTextBox("ScriptParms" & sUnique, "text", ScriptParms, "Events", 20, True).Build)
                ' The command box shows the stored command without its leading "&", and it is
                ' empty when a file is stored.
                sb.Append("<br>Or a command: " & New clsJQuery.jqTextBox("ScriptCommand" & sUnique, "text", If(cur.StartsWith("&"), cur.Substring(1), ""), "Events", 40, True).Build)
                Dim cb As New clsJQuery.jqCheckBox("ScriptWait" & sUnique, "Wait for the script to finish", "Events", True, True)
                cb.checked = script_wait
                sb.Append("<br>" & cb.Build)
                cb = New clsJQuery.jqCheckBox("ScriptSingle" & sUnique, "Only one instance", "Events", True, True)
                cb.checked = script_single_instance
                sb.Append(" " & cb.Build)
            Catch ex As Exception
                sb.Append("Error building Script UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, ActionID)
                Dim s As String = Nothing
                ' The posted path goes through ScriptFileOnly, so only the file name is stored.
                If f.TryGetValue("ScriptFile", s) AndAlso s <> "" Then ScriptFileOnly = s
                ' The command is read after the file, so a non-empty command wins over a file
                ' chosen in the same post; the "&" is added when the user left it out, so a typed
                ' "say hi" is stored as "&say hi".
                If f.TryGetValue("ScriptCommand", s) AndAlso s <> "" Then
                    mvarScript = If(s.StartsWith("&"), s, "&" & s)
                    mvarMethod = ""
                    mvarParams = ""
                End If
                ' Method and parameters are read after the command step, so when their fields are
                ' posted they are stored again after having been cleared.
                If f.TryGetValue("ScriptMethod", s) Then ScriptMethod = s
                If f.TryGetValue("ScriptParms", s) Then ScriptParms = s
                If f.TryGetValue("ScriptWait", s) Then script_wait = IsChecked(s)
                If f.TryGetValue("ScriptSingle", s) Then script_single_instance = IsChecked(s)
            Catch ex As Exception
                Return "Error processing Script UI post: " & ex.Message
            End Try
            Return ""
        End Function

        Friend Overrides Function FormatUI() As String
            Dim s As String = If(mvarScript, "").Trim
            If s = "" Then Return "Run script (not yet set)"
            ' For commands only the command text is shown; for files the wait setting is added,
            ' but single-instance is never described.
            If s.StartsWith("&") Then Return "Run script command: " & s.Substring(1)
            Dim sb As New StringBuilder("Run script " & s)
            If ScriptMethod <> "" Then sb.Append(", function " & ScriptMethod)
            If ScriptParms <> "" Then sb.Append(", parameters: " & ScriptParms)
            If script_wait Then sb.Append(" and wait for it to finish")
            Return sb.ToString
        End Function

    End Class

End Namespace
