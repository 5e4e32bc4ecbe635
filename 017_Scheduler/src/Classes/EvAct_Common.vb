Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes

    ''' <summary>
    ''' The part that the action classes written after the others share, in the form
    ''' EvACT_zzzz_Template keeps it: the owning event, the order, the misc bits, the advanced mode
    ''' and the UI message. Each action class adds its kind, its name, its data, its settings page and
    ''' its Handle.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class EvAct_Common
        Implements EvAct_BASE

        Private mvarevref As Integer
        Private mvaraction_order As Integer
        Private mvar_aMisc As UInteger
        Private mvarActionAdvanced As Boolean
        Private mvarMessage As String = ""

        Public MustOverride ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Public MustOverride ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        ''' <summary>
        ''' True when the settings are complete. Read through ActionConfigured, which keeps the
        ''' ACTION_CONFIGURED bit in step with it.
        ''' </summary>
        Protected MustOverride Function IsConfigured() As Boolean
        Friend MustOverride Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Friend MustOverride Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Friend MustOverride Function FormatUI() As String Implements EvAct_BASE.FormatUI

        <JsonIgnore>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarMessage = Value
            End Set
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            Return (mvar_aMisc And CheckMisc) <> 0
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInteger)
                mvar_aMisc = Value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)
                mvaraction_order = Value
            End Set
        End Property

        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return mvarActionAdvanced
            End Get
            Set(ByVal Value As Boolean)
                mvarActionAdvanced = Value
            End Set
        End Property

        ''' <summary>
        ''' Reading this also sets or clears the ACTION_CONFIGURED bit, as in the other action
        ''' classes.
        ''' </summary>
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ok As Boolean = False
                Try
                    ok = IsConfigured()
                Catch ex As Exception
                    ok = False
                End Try
                If ok Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return ok
            End Get
        End Property

        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return FormatUI()
        End Function

        ''' <summary>
        ''' The fields of a settings post that belong to this action (control name without its _A
        ''' part, to value); the "id" field and the fields of other actions are left out.
        ''' </summary>
        Protected Shared Function PostFields(ByVal Data As String, ByVal ActionID As Integer) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If StringIsNullOrEmpty(Data) Then Return d
            Dim nv As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            If nv Is Nothing Then Return d
            For i As Integer = 0 To nv.Count - 1
                Dim key As String = nv.GetKey(i)
                If StringIsNullOrEmpty(key) OrElse key.Trim = "id" Then Continue For
                Dim value As String = nv.Item(key)
                If value Is Nothing Then value = ""
                Dim info As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not info.Decoded OrElse info.TriggerORActionID <> ActionID Then Continue For
                d(info.Name_or_ID) = value.Trim
            Next
            Return d
        End Function

        Protected Shared Function IsChecked(ByVal s As String) As Boolean
            If s Is Nothing Then Return False
            Select Case s.Trim.ToLower
                Case "checked", "true", "on", "1", "yes" : Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' A drop list of every event (group and name) for choosing one; ExtraText/ExtraValue add a
        ''' first entry such as "any event".
        ''' </summary>
        Protected Shared Function EventDropList(ByVal Name As String, ByVal SelectedRef As Integer, ByVal ExtraText As String, ByVal ExtraValue As Integer) As String
            Dim dl As New clsJQuery.jqDropList(Name, "Events", True)
            Dim found As Boolean = (ExtraText <> "" AndAlso SelectedRef = ExtraValue)
            Dim l As New SortedList(StringComparer.OrdinalIgnoreCase)
            For Each ev As EventClass In EventManager.GetEvents("All Groups", "All Types")
                If ev Is Nothing Then Continue For
                Dim n As String = If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group & ": ") & ev.Name & " [" & ev.evRef.ToString & "]"
                If Not l.ContainsKey(n) Then l.Add(n, ev.evRef)
                If ev.evRef = SelectedRef Then found = True
            Next
            If Not found Then dl.AddItem("(Select An Event)", "", True)
            If ExtraText <> "" Then dl.AddItem(ExtraText, ExtraValue.ToString, SelectedRef = ExtraValue)
            For i As Integer = 0 To l.Count - 1
                Dim r As Integer = CInt(l.GetByIndex(i))
                dl.AddItem(CStr(l.GetKey(i)), r.ToString, r = SelectedRef)
            Next
            Return dl.Build
        End Function

    End Class

End Namespace
