Option Strict On
Option Explicit On
Imports System.Text
Imports HomeSeerAPI

Namespace Classes
''' <summary>
''' Scheduler EVENT Action template class.  Implements EvAct_BASE.
''' </summary>
''' <remarks>Ok, this file contains a meta class :-) to copy, rename, then modify it
''' to ultimately do something USEFULL in your plugin!</remarks>
<Serializable> Public Class EvACT_zzzz_Template
  Implements EvAct_BASE

  Private mvarevref As Integer
  Private mvaraction_order As Integer
  Private mvarTriggerGroupID As Short
  Private mvar_aMisc As UInteger
  Private mvarActionAdvanced As Boolean
  Private mvarMessage As String = ""

  ''' <summary>
  ''' This property is NOT SERIALIZED because it is decorated with the <c>JsonIgnoreAttribute()</c>.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnoreAttribute>
  Public Property UIMessage As String Implements EvAct_BASE.UIMessage
    Get
      ' The getter and the setter both turn Nothing into "", so UIMessage never returns Nothing.
      ' This property is left out of JSON, so it always starts from the field value.
      If Me.mvarMessage Is Nothing Then Me.mvarMessage = ""
      Return mvarMessage
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then
        Me.mvarMessage = ""
      Else
        Me.mvarMessage = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Name of the action.
  ''' </summary>
  ''' <remarks>Show this.. but don't allow people to set it.</remarks>
  ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
    Get
      ' This name is fixed and has no setter, so it cannot be changed through the interface.
      Return "Goona Geeben Gobbin Gloten"
    End Get
  End Property

#Region "Trigger Base Items"

  Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
    ' True when any bit of CheckMisc is set, not only when all of them are. With mvar_aMisc = 5
    ' and CheckMisc = 4, the result is True.
    If CBool(Me.mvar_aMisc And CheckMisc) Then
      MiscCheck = True
    Else
      MiscCheck = False
    End If
  End Function

  Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
    ' The OR sets only the given bits and leaves every other flag as it was.
    mvar_aMisc = CUInt(mvar_aMisc Or Misc)
  End Sub

  Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
    ' The And Not clears only the given bits. For example, 7 And Not 2 gives 5.
    mvar_aMisc = CUInt(mvar_aMisc And (Not Misc))
  End Sub

  ''' <summary>
  ''' The setter replaces the whole flag word, including ACTION_CONFIGURED.
  ''' </summary>
  Public Property Misc As UInteger Implements EvAct_BASE.Misc
    Get
      Misc = mvar_aMisc
    End Get
    Set(ByVal value As UInteger)
      mvar_aMisc = value
    End Set
  End Property


#End Region

#Region "Trigger Configuration"

  'The following items should not change in your trigger.

  Property evRef() As Integer Implements EvAct_BASE.evRef
    Get
      evRef = mvarevref
    End Get
    Set(ByVal Value As Integer)
      mvarevref = Value ' here we assume that the evRef is unique to this revision
      ' if you are going to support alternate or successive versions, then you should
      ' change the home location on the trigger tree.
    End Set
  End Property

  ''' <summary>
  ''' User configurable action order.
  ''' </summary>
  <System.ComponentModel.DefaultValue(0)> <Newtonsoft.Json.JsonPropertyAttribute(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
  Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
    Get
      Action_Order = mvaraction_order
    End Get
    Set(ByVal Value As Integer)
      mvaraction_order = Value
    End Set
  End Property

  ''' <summary>
  ''' Action type is important
  ''' </summary>
  ''' <returns>A default return.</returns>
  ''' <remarks><para>This is needed so that Scheduler may properly display your plug-in within the HomeSeer ecosystem.</para></remarks>
  ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
    Get
      ' This fixed type decides how the action is classed and displayed.
      Return ACTION_TYPE.ACTION_CANCEL_EVENT
    End Get
  End Property

  Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
    Get
      ' you will need to set the action configured flag when the condition is fully configured (all user options
      ' are set to appropriate values great or small. 
      Dim bAnswer As Boolean = False
      ' Each read also writes the ACTION_CONFIGURED flag to match the result. Reading this
      ' property is not side-effect free.
      If bAnswer Then
        Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
        Return bAnswer
      End If
      Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
      Return bAnswer
    End Get
  End Property
  ''' <summary>
  ''' Action Advanced user interface on or off.
  ''' </summary>
  ''' <remarks>Probably won't need to set Advanced gui... but you might.</remarks>
  Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
    Get
      Return mvarActionAdvanced
    End Get
    Set(value As Boolean)
      mvarActionAdvanced = value
    End Set
  End Property
#End Region

#Region "Trigger User Interface Functions"
  ''' <summary>
  ''' Build (draw) the non-stacked configuration UI in the middle frame of the event configuration page.
  ''' </summary>
  ''' <param name="sUnique">Unique string to append to object name in order to make the object name completely unique
  ''' within the web page.  You may append with more info here, but make sure the result ends with your Action's unique 
  ''' value so that the name will always be unique relative to the other parts of the web page.</param>
  ''' <returns>command string</returns>
  Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
    Dim stb As New StringBuilder

    Return stb.ToString
  End Function
  ''' <summary>
  ''' Process user input made to web page ui that was built with BuildUI()
  ''' </summary>
  ''' <returns>Empty string if no problems, otherwise a message to display to the user.</returns>
  Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
    ' An empty post means no input, and the empty return means no problems.
    If Global_Utils.StringIsNullOrEmpty(Data) Then Return String.Empty
    Dim parts As Collections.Specialized.NameValueCollection
    Dim stb As New StringBuilder
    Dim sKey As String = ""
    Dim sValue As String = ""
    Dim objinfo As eventsPageBuilder.EventWebControlInfo

    Try
      ' ParseQueryString URL-decodes keys and values. If a key repeats, Item returns its values
      ' joined with commas. Pairs without a name get a Nothing key, which is skipped below.
      parts = System.Web.HttpUtility.ParseQueryString(Data) 'splits "key=value&..." into a NameValueCollection 
      If Not parts Is Nothing Then
        If parts.Count > 0 Then
          For i = 0 To parts.Count - 1
            sKey = parts.GetKey(i)
            sValue = parts.Item(sKey).Trim
            If Not Global_Utils.StringIsNullOrEmpty(sKey) Then
              ' The "id" field belongs to the page, not to any single action.
              If sKey.Trim <> "id" Then
                objinfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                If objinfo.Decoded Then
                  ' Only fields encoded for this action's ID are handled. Fields for other actions
                  ' in the same post are ignored.
                  If objinfo.TriggerORActionID = ActionID Then
                    Select Case objinfo.Name_or_ID

                      Case ""

                    End Select
                  End If
                End If
              End If
            End If
          Next
        End If
      End If

    Catch ex As Exception
      ' The exception is not rethrown. The message is logged and returned, and a non-empty return
      ' tells the caller to show it to the user.
      Global_Utils.WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
      stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
    End Try
    Return stb.ToString
  End Function

  Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
    Return Me.FormatUI
  End Function
  ''' <summary>
  ''' Format the UI for display as part of the viewing the action in a list.
  ''' </summary>
  Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
    'This is what is shown on the event list in the UI
    Dim stb As New StringBuilder

    Return stb.ToString
  End Function
#End Region
End Class
End Namespace
