' Pauses a running event for a configured TimeSpan. WaitPeriod is the only setting. BuildUI shows
' it in a time-span picker, and ProcessPostUI parses the posted value back into it.
' ActionConfigured treats a positive period as configured, and the two format methods turn it into
' text. Handle then waits out the period on the calling thread while letting the application
' process pending events.
Imports System.ComponentModel
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler.eventsPageBuilder
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Vars
Imports Scheduler.Global_Vars2
Imports Scheduler.Web_UI_Util
Imports System.Text

Namespace Classes
<Serializable()>
Public Class EvACT_WAIT : Implements EvAct_BASE




#Region "Event Fields"
    ''' <summary>
    ''' Set through evRef. Handle uses it to name the event in debug output.
    ''' </summary>
    Private mvarevref As Integer
    Dim mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    Private mvarMessage As String = "" ''not required in serialization
#End Region

#Region "Event Options"
    ''' <summary>
    ''' The default TimeSpan.Zero counts as not configured. The editor picker hides the days field.
    ''' </summary>
    Public WaitPeriod As TimeSpan
#End Region

#Region "Public Properties"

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

#Region "Action Properties"

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName

        'used in the actions list to show what action is what
        Get
            Return "Wait"
        End Get
    End Property

    ''' <summary>
    ''' True when any bit of CheckMisc is set. For example, flags 6 checked against 2 give 2, so the
    ''' result is True.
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

    Dim mvar_aMisc As UInt32


    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' IgnoreAndPopulate leaves a zero order out of the JSON and fills in 0 when the property is
    ''' absent.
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
            Return ACTION_TYPE.ACTION_WAIT
        End Get
    End Property

    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            'nada
        End Set
    End Property
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' For example, 00:00:30 has TotalSeconds 30, so it sets the ACTION_CONFIGURED bit. A zero or
    ''' negative period clears it. Reading the property changes Misc.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim Buf As Boolean = False
            If WaitPeriod.TotalSeconds > 0 Then Buf = True
            If Buf Then Misc_Set(evActMISC.ACTION_CONFIGURED) Else Misc_Clear(evActMISC.ACTION_CONFIGURED)
            Return Buf
        End Get
    End Property

#End Region

#Region "Web UI - For Events"

    ''' <summary>
    ''' The picker is named "WaitAction" plus sUnique and starts at WaitPeriod. With submitForm set,
    ''' a change is posted back, and ProcessPostUI finds it by the WaitAction name.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI

        Dim stb As New StringBuilder
        Try

            Dim waitActTSP As New clsJQuery.jqTimeSpanPicker("WaitAction" & sUnique, "Wait:", "Events", False)
            waitActTSP.defaultTimeSpan = WaitPeriod
            waitActTSP.showDays = False
            waitActTSP.showSeconds = True
            waitActTSP.submitForm = True
            stb.Append("<br>" & vbCrLf & vbCrLf)
            stb.Append(waitActTSP.Build)

        Catch ex As Exception
            WriteMon("Error", "Exception in (WAIT)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (WAIT)/Build UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function

    ''' <summary>
    ''' Only controls for this ActionID named WaitAction are read; the event reference is not
    ''' checked. For example, "00:05:30" becomes 5 minutes 30 seconds. The result is "" or error
    ''' text.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

        If StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Try

            parts = HttpUtility.ParseQueryString(Data)

            If parts IsNot Nothing AndAlso parts.Count > 0 Then

                Dim sKey As String
                Dim sValue As String

                For i As Integer = 0 To parts.Count - 1
                    sKey = parts.GetKey(i)
                    sValue = parts(sKey).Trim
                    If StringIsNullOrEmpty(sKey) Then Continue For
                    If sKey.Trim = "id" Then Continue For

                    Dim objInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                    If Not objInfo.Decoded Then Continue For
                    If objInfo.TriggerORActionID <> ActionID Then Continue For
                    Select Case objInfo.Name_or_ID
                        Case "WaitAction"
                            Dim previousValue As TimeSpan = Me.WaitPeriod
                            Dim inputValue As String = sValue.Trim
                            ' TryParse writes its out argument even when it fails, so the saved
                            ' earlier value has to be put back.
                            If Not TimeSpan.TryParse(inputValue, WaitPeriod) Then
                                'do not allow input errors to overwrite the current values to prevent marked changes
                                WaitPeriod = previousValue
                            End If
                    End Select
                Next i
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

#End Region

#Region "Format UI for Display"

    ''' <summary>
    ''' Plain text for the Bootstrap list. Any exception gives "".
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Try
            Return " Wait " & FormatTimeSpan(WaitPeriod, True, True, True)
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The HTML form uses the selection and option font classes and adds 20 non-breaking spaces
    ''' after the text.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim s As New StringBuilder
        Try
            s.Append(HTML_Font("", "", "event_Txt_Selection") & "Wait </font>" & vbCrLf)
            s.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
            s.Append(FormatTimeSpan(WaitPeriod, True, True, True) & vbCrLf)
            s.Append("</font>" & AddNBSP(20) & vbCrLf)
        Catch ex As Exception
            WriteMon("Error", "Exception in (WAIT)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            s.Append("Exception in (WAIT)/Format UI: " & ex.Message)
        End Try
        Return s.ToString
    End Function

#End Region

#Region "Run Time"
    ''' <summary>
    ''' Blocks the calling thread until WaitPeriod has passed. Each pass sleeps 1 ms and calls
    ''' DoEvents, so pending work keeps running. A zero or negative period returns at once. An
    ''' exception goes to event debug output and returns False.
    ''' </summary>
    Public Function Handle() As Boolean
        'return false if the action failed!

        Try
            EventManager.GetEvent(evRef)
        Catch ex As Exception

        End Try
        'just sleep a bit for the wait time passed in (seconds)
        Try
            If WaitPeriod.TotalSeconds > 0.0 Then
                ' The end time is based on wall-clock Now, so changing the system clock during the
                ' wait makes it longer or shorter.
                Dim endtime As DateTime = Now.Add(WaitPeriod)
                Do
                    System.Threading.Thread.Sleep(1)

                    'Let the system do other commandes
                    Global_Utils.Application.DoEvents()
                Loop While Now < endtime
            End If
        Catch ex As Exception
            fDEBUG_EVENTS("Error with the WAIT action on event " & EventName(evRef) & ": " & ex.Message)
            Return False
        End Try
        Return True
    End Function
#End Region

End Class
End Namespace
