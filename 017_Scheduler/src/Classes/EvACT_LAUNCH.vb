' Defines an event action that starts an external program or file, with optional command
' parameters. ProcessPostUI stores the path posted from the events page, always with a leading
' "/". BuildUI shows that path next to a file picker and a parameter box, and FormatUI summarises
' it as HTML. ActionConfigured and FormatUI test the trimmed stored path with File.Exists, and
' ActionConfigured also copies its result into the ACTION_CONFIGURED bit of the Misc flags. Handle
' turns the stored path into a file path, falling back to the drive root of gExePath, and launches
' it at below-normal priority.
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Runtime.Serialization
Namespace Classes
<Serializable()>
Public Class EvACT_LAUNCH
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' These fields were added in serialization version 2. When older data is deserialized, their
    ''' initializers do not run and they can be Nothing, so every method that reads them first
    ''' resets them to "".
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public launch_application As String = ""
    <OptionalField(VersionAdded:=2)>
    Public launch_application_params As String = ""

    ''' <summary>
    ''' Holds evActMISC bit flags, set and tested bitwise by MiscCheck, Misc_Set and Misc_Clear.
    ''' ActionConfigured keeps the ACTION_CONFIGURED bit in step with the path check.
    ''' </summary>
    Private mvar_aMisc As UInteger
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Replaces Nothing with "" in the field itself, so callers never receive Nothing.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
                Exit Property
            End If
            mvarMessage = value
        End Set
    End Property

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Run Another Program or Process"
        End Get
    End Property
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' This is True when any bit of CheckMisc is set, not only when all of them are, so a
        ' combined mask passes if just one of its flags is present.
        If (mvar_aMisc And CheckMisc) <> 0 Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Clears only the bits given. Clearing 4 from a value of 5 leaves 1.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    Public Property Misc() As UInteger Implements EvAct_BASE.Misc
        Get
            Misc = mvar_aMisc
        End Get
        Set(ByVal Value As UInteger)
            mvar_aMisc = Value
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

    '(used by JSON)
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_LAUNCH_APP
        End Get
    End Property

    ''' <summary>
    ''' The getter always returns True, so the assignment in BuildUI changes nothing and BuildUI
    ''' always renders the parameter text box.
    ''' </summary>
    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always set to be advanced mode
            Return True
        End Get
        Set(value As Boolean)
            ' To prevent any future programming cocksups from turning off Advanced Mode...
            ' Nothing needs to happen here in any event
        End Set
    End Property

    ''' <summary>
    ''' Reading this property has side effects: it replaces null fields with "" and sets or clears
    ''' the ACTION_CONFIGURED Misc bit.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ActionConfigured = False
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            If String.IsNullOrEmpty(launch_application.Trim) Then
                ActionConfigured = False
            ElseIf System.IO.File.Exists(launch_application.Trim) Then
                ActionConfigured = True
            Else
                ActionConfigured = False
            End If
            If ActionConfigured Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
        End Get
    End Property

    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder

        Try
            If launch_application Is Nothing Then launch_application = "" ' 2.0.123.140 timing issue catch for inter-version in-memory compatibility
            If launch_application_params Is Nothing Then launch_application_params = ""  ' 2.0.123.140 timing issue catch for inter-version in-memory compatibility
            If Not String.IsNullOrEmpty(launch_application_params.Trim) Then
                ActionAdvancedMode = True
            End If
            ' The control IDs are the base names "LaunchProg" and "LaunchProgParms" plus sUnique.
            ' ProcessPostUI matches the decoded base names against these same strings, so a rename
            ' must be made on both sides.
            Dim FilePicker As clsJQuery.jqLocalFileSelector = New clsJQuery.jqLocalFileSelector("LaunchProg" & sUnique, "Events", True)
            FilePicker.path = "\"
            FilePicker.dialogCaption = "Browse"
            sb.Append(FilePicker.Build)
            ' The current path is HTML-encoded before it is put into the page.
            If Not String.IsNullOrEmpty(launch_application.Trim) Then sb.Append(Web_UI_Util.AddNBSP(4) & "Currently: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Web.HttpUtility.HtmlEncode(launch_application) & "</font>")
            If ActionAdvancedMode Then
                sb.Append("<br>" & vbCrLf)
                Dim tb As clsJQuery.jqTextBox = New clsJQuery.jqTextBox("LaunchProgParms" & sUnique, "text", launch_application_params, "Events", 60, True)
                sb.Append("Enter any command parameters to be appended to the program or file being launched:<br>" & vbCrLf)
                sb.Append(tb.Build)
            Else
                sb.Append("<br>" & vbCrLf)
                sb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Launch Action/Build UI: " & ex.Message)
        End Try
        Return sb.ToString

    End Function

    ''' <summary>
    ''' Reads the posted form data as a query string and applies only those controls that decode to
    ''' this ActionID. It returns "" on success or when there is no data, and returns the exception
    ''' text if processing fails.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Dim ctrl As eventsPageBuilder.EventWebControlInfo
        Dim OrigVal As String
        Dim parts As Specialized.NameValueCollection
        Dim ctrlName As String
        Dim sb As New System.Text.StringBuilder
        If StringIsNullOrEmpty(Data) Then
            Return ""
        End If
        Try
            parts = Web.HttpUtility.ParseQueryString(Data)
            If parts Is Nothing OrElse parts.Count <= 0 Then
                Return ""
            End If
            Dim i As Integer
            For i = 0 To parts.Count - 1
                ctrlName = parts.GetKey(i)
                ' The value is trimmed before the key checks, so the parameters are stored trimmed
                ' as well.
                OrigVal = parts(ctrlName).Trim
                If StringIsNullOrEmpty(ctrlName) Then Continue For
                ' The "id" entry is not a control and is skipped.
                If ctrlName.Trim = "id" Then Continue For
                ctrl = eventsPageBuilder.Util_Get_Control_Info(ctrlName.Trim)
                If Not ctrl.Decoded OrElse ctrl.TriggerORActionID <> ActionID Then Continue For
                Select Case ctrl.Name_or_ID
                    Case "LaunchProg"
                        ' Stored paths always begin with "/". For example, "Tools\run.exe" becomes
                        ' "/Tools\run.exe", while "/Tools/run.exe" is kept as posted.
                        If OrigVal.Trim.StartsWith("/") Then
                            launch_application = OrigVal.Trim
                        Else
                            launch_application = "/" & OrigVal.Trim
                        End If
                    Case "LaunchProgParms"
                        If OrigVal Is Nothing Then OrigVal = ""
                        launch_application_params = OrigVal
                End Select

            Next i
        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Launch Action/Process Post UI: " & ex.Message)
        End Try

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns exactly the same HTML as FormatUI.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sb As New System.Text.StringBuilder
        Try
            If launch_application Is Nothing Then launch_application = ""
            If launch_application_params Is Nothing Then launch_application_params = ""
            sb.Append("Launch ")
            ' There are three outcomes: no path, an existing file (shown with any parameters), or
            ' a path that is not on disk, which is shown as an error.
            If String.IsNullOrEmpty(launch_application.Trim) Then
                sb.Append(HTML_Font("", "", "event_Txt_Error") & "(No File Selection for Launch has been made.)</font>")
            ElseIf System.IO.File.Exists(launch_application.Trim) Then
                sb.Append(HTML_Font("", "", "event_Txt_Selection") & Web.HttpUtility.HtmlEncode(launch_application.Trim) & "</font>")
                If Not String.IsNullOrEmpty(launch_application_params) Then
                    sb.Append(" With Parameters: " & HTML_Font("", "", "event_Txt_Selection"))
                    sb.Append(Web.HttpUtility.HtmlEncode(launch_application_params) & "</font>")
                End If
            Else
                ' file does not exist so this isn't configured. 
                sb.Append(HTML_Font("", "", "event_Txt_Error") & "(File Does Not Exist: " & Web.HttpUtility.HtmlEncode(launch_application.Trim) & ")</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Launch Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Launch Action/Format UI: " & ex.Message)
        End Try

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns True only when the resolved file exists and LaunchApp does not throw. In every other
    ''' case it logs the problem and returns False.
    ''' </summary>
    Friend Function Handle() As Boolean
        Dim launchPath As String = launch_application
        If launch_application.Trim.StartsWith("/") Then
            ' Every "/" becomes "\". For example, "/Tools/run.exe" becomes "\Tools\run.exe".
            launchPath = launch_application.Replace("/", "\")
        End If
        If launchPath.Trim.StartsWith("\") AndAlso Not System.IO.File.Exists(launchPath) Then
            ' This is a rooted path with no drive that is not found as given. GetPathRoot of
            ' gExePath gives a value such as "C:\"; TrimEnd removes the trailing backslash so that
            ' "C:" + "\Tools\run.exe" gives "C:\Tools\run.exe" without a doubled separator.
            launchPath = System.IO.Path.GetPathRoot(gExePath).TrimEnd("\"c) & launchPath
        End If
        launchPath = FixPath(launchPath)
        ' Existence is checked again after FixPath, so a missing file is logged with the final
        ' path rather than passed to LaunchApp.
        If Not System.IO.File.Exists(launchPath) Then
            WriteMon("Error", "Event " & EventName(evRef) & " failed to launch " & launchPath & " as the file could not be found.", "", 0, "HomeSeer", 0, True)
            Return False
        End If
        Try ' This is not a wasted Try statement--LaunchApp will throw an exception on error.
            ' The parameters are passed exactly as stored, and the empty third argument is passed
            ' as it stands.
            LaunchApp(launchPath, launch_application_params, "", ProcessPriorityClass.BelowNormal)
        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(evRef) & " failed to launch " & launch_application & ", see the log for more information.", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
        Return True
    End Function

End Class
End Namespace
