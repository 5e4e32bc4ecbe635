' Defines a scheduler action that records video from one camera for a set number of seconds. The
' camera is identified by CameraMac. Its display name and the list of recordable cameras are both
' looked up through the FoscamAccess object of Global_Vars2.HST_Server, and both yield Nothing
' when that server is absent. FormatUIBS produces the one-line description, while BuildUI and
' FormatUI return empty strings. Handle looks up the owning event by evRef and asks FoscamAccess
' to start a capture labelled with the event's name.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes
<Serializable()>
Public Class EvACT_RECORD_VIDEO
    Implements EvAct_BASE

    ' Private Variables
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Int16 'Identifies the TriggerGroup associated with the trigger
    Private mvarMessage As String = "" '// Will be set by DLL
    ''' <summary>
    ''' Capture length in seconds, passed unchanged to StartVideoCapture; new actions default to 10.
    ''' </summary>
    Public Property RecordDurationSeconds As Int32 = 10
    ''' <summary>
    ''' Key used both for the camera name lookup and for starting the capture.
    ''' </summary>
    Public Property CameraMac As String

    Public ReadOnly Property CameraName As String
        Get
            ' The ?. operator returns Nothing when HST_Server is Nothing instead of throwing.
            Return Global_Vars2.HST_Server?.FoscamAccess.CameraName(CameraMac)
        End Get
    End Property

    Public ReadOnly Property CameraList As List(Of HSPI_HSTOUCH.FoscamFinder.camlistitem)
        Get
            Return Global_Vars2.HST_Server?.FoscamAccess.CamLisForRecording()
        End Get
    End Property


    <JsonIgnore>
    Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            ' Normalises Nothing so callers always receive a string.
            If (mvarMessage Is Nothing) Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    Private mvar_aMisc As UInt32 'mvar_tMisc is defined in the trigger specific implementation of the IPlugInAPI_trg class.
    Private mvarActionAdvanced As Boolean '// Set by DLL, retrieved by CopyTo function

    ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName

        Get
            Return "Record From a Camera"
        End Get
    End Property

    Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The nonzero result of And becomes True only when the requested bit is set in the stored
        ' flags.
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or CLng(Misc)
    End Sub

    Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not CLng(Misc)
    End Sub

    Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            ' Assigning to the property name sets the getter's return value.
            evRef = mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' T199-3 Display the action status for confguration
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            ' With DefaultValue 0 and IgnoreAndPopulate, Json.NET omits an order of 0 when writing
            ' and restores 0 when it is missing on read.
            Return mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property

    ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type 'Must not be changed
        Get
            Return ACTION_TYPE.ACTION_RECORD_VIDEO
        End Get
    End Property

    Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports True, and assignments are discarded.
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' No settings are checked, so reading this always sets the ACTION_CONFIGURED bit and
            ' returns True.
            Dim ok As Boolean = True

            If (ok = True) Then
                Me.Misc_Set(Classes.evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(Classes.evActMISC.ACTION_CONFIGURED)
            End If

            Return ok
        End Get
    End Property

    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New Text.StringBuilder

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Check web data for parameters
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Empty data returns an empty string without parsing.
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim parts As System.Collections.Specialized.NameValueCollection
        Dim stb As New Text.StringBuilder
        Dim sName As String
        Dim sValue As String
        Dim EventInfo As eventsPageBuilder.EventWebControlInfo
        Try
            parts = System.Web.HttpUtility.ParseQueryString(Data)
            If (parts IsNot Nothing AndAlso parts.Count > 0) Then
                For ii As Integer = 0 To parts.Count - 1
                    '//get the name of the control assigned to the array
                    sName = parts.GetKey(ii)
                    sValue = parts(sName).Trim

                    If (StringIsNullOrEmpty(sName) = False) Then
                        If (sName.Trim <> "id") Then  '//We don't care about the event id variable, because we have the information
                            EventInfo = eventsPageBuilder.Util_Get_Control_Info(sName.Trim)
                            ' Only keys that decode to a control of this same action reach the
                            ' Select Case.
                            If (EventInfo.Decoded = True AndAlso EventInfo.TriggerORActionID = ActionID) Then
                                Select Case EventInfo.Name_or_ID
                                    Case "TBD"
                                End Select
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try

        ' Returns an empty string unless an exception occurred, in which case the error text is
        ' returned.
        Return stb.ToString
    End Function

    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Try
            Dim CamName As String = Me.CameraName
            ' In VB a Nothing string compares equal to "", so an unresolved name and an absent
            ' server both show as "#####". Example: an unknown camera with the default duration
            ' gives " Record from camera ##### for 10 seconds".
            If CamName = "" Then CamName = "#####"
            Return " Record from camera " & CamName & " for " & RecordDurationSeconds.ToString & " seconds"
        Catch
        End Try
        ' Any exception while building the text yields an empty description.
        Return ""
    End Function

    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim html As New Text.StringBuilder
        Return html.ToString
    End Function

    Function Handle() As Boolean
        Dim ev As EventClass = Nothing
        Try
            ' A failed lookup is swallowed and leaves ev as Nothing.
            ev = Global_Vars2.EventManager.GetEvent(evRef)
        Catch
            ev = Nothing
        End Try
        Try
            ' The event name labels the capture. Any exception here, including one raised while
            ' reading ev, is logged and makes the action return False.
            Global_Vars2.HST_Server.FoscamAccess.StartVideoCapture(CameraMac, RecordDurationSeconds, ev.Name)
        Catch ex As Exception
            fDEBUG_EVENTS("Error with the WAIT action on event " & Global_Utils.EventName(evRef) & ": " & ex.Message)
            Return False
        End Try

        Return True
    End Function

End Class

End Namespace
