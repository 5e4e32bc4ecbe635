' Builds the trigger-choice lists for the event editor page, alongside the enums and structures
' the page uses. Util_TriggerNameUIStart produces the top-level entries for a trigger type: one
' per plug-in trigger for TYPE_PLUGIN, otherwise the type's own name. Util_SubTriggerNames
' produces the sub-trigger entries for an existing trigger, always headed by a "(Choose Another)"
' sentinel. Util_SubTNUI_To_DropList turns such an array into a jQuery drop list and picks the
' selected row. Plug-in data is read from Global_Vars2.gHSPI.IOobjs, and exceptions from plug-in
' calls are caught so that a failing plug-in or index only loses its own entries.
Option Explicit On
Option Strict On

Imports Scheduler.Classes
Imports System.Web
Imports HomeSeerAPI

Partial Friend Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Enums"
    Private Enum enumAndOr
        _Undefined
        _If
        _And
        _Or
    End Enum

    ''' <summary>
    ''' An arbitrary assignment of Trigger, Action, or Group tag for iterating over objects
    ''' </summary>
    Friend Enum enumTAG
        Unknown
        Trigger
        Action
        Group
    End Enum

    Friend Enum enumEditButtonMode
        Edit
        NoEdit
        NoButton
        EditTop_Expand
        EditTop_Collapse
        EditTab_Expand
    End Enum

    ''' <summary>
    ''' Represents which "+New xxxx" button (trigger, action, etc.) on a VIEWGROUP page needs a submit button installed.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enumAddButtonsType
        Trigger
        Action
        Events
        GlobalActions
        GlobalConditions
    End Enum
#End Region

#Region "Structures"
    Public Structure EventWebControlInfo
        Public Additional As String
        Public Decoded As Boolean
        Public EventTriggerGroupID As Integer
        Public EvRef As Integer
        Public GroupID As Integer
        Public Name_or_ID As String
        Public TrigActGroup As enumTAG
        Public TriggerORActionID As Integer
    End Structure

    Private Structure strGRef
        Public Ref As Integer
        Public sGroup As String
        Public sGroupID As String
    End Structure

    ''' <summary>
    ''' A row with Trigger, Plug_Trigger and SubTrigger all set to -1 is the "(Choose Another)"
    ''' sentinel from Util_SubTriggerNames, which Util_SubTNUI_To_DropList recognises by Trigger =
    ''' -1.
    ''' </summary>
    Friend Structure structTNUI
        ''' <summary>
        ''' The name listed on the triggers, when used on an event.
        ''' </summary>
        ''' <remarks></remarks>
        Public Text As String

        ''' <summary>
        ''' The public name of the plug-in for a trigger.  May be used as the display text, or hidden in the html output
        ''' </summary>
        ''' <remarks></remarks>
        Public PlugIn As String

        ''' <summary>
        ''' The InstanceName of the plug-in or device hosting the UI
        ''' </summary>
        Public PlugInInst As String

        ''' <summary>
        ''' The Enumerated trigger constant (in the Classes.EvTrig_BASE file)
        ''' </summary>
        ''' <remarks></remarks>
        Public Trigger As TRIGGER_TYPE

        ''' <summary>
        ''' For a plugin, this is the index into the IPlugInAPI.Trigger enumerations.  This is the plug-in's (1 based) index for that trigger type.
        ''' </summary>
        ''' <remarks></remarks>
        Public Plug_Trigger As Integer

        ''' <summary>
        ''' If there is more than 1 Trigger setup for a trigger constant, Then SubTrigger indicates the SELECTED trigger's 1 based index.
        ''' </summary>
        ''' <remarks></remarks>
        Public SubTrigger As Integer

    End Structure

    ''' <summary>
    ''' This structure holds the ACTION name UI to be used on the screen
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure structANUI
        ''' <summary>
        ''' What is the name of the Trigger display screen
        ''' </summary>
        ''' <remarks></remarks>
        Public Text As String
        ''' <summary>
        ''' The Enumerated ACTION constant.
        ''' </summary>
        ''' <remarks></remarks>
        Public Action As ACTION_TYPE
        ''' <summary>
        ''' If there is more than 1 ACTION setup for a trigger constant, Then Action_Sub indicates which ACTION is to be run.
        ''' </summary>
        ''' <remarks></remarks>
        Public Action_Sub As Integer
        ''' <summary>
        ''' The public name of the plug-in for the action
        ''' </summary>
        Public PlugIn As String
        ''' <summary>
        ''' The Instance Name of the plug-in
        ''' </summary>
        Public PlugInInst As String
    End Structure
#End Region

    ''' <summary>
    ''' Returns an array whose first element is always the sentinel row, so callers never get an
    ''' empty result. Sub-trigger rows follow. For plug-in triggers they come from every plug-in
    ''' holder whose name matches the trigger's pi_Name. For built-in triggers they come from the
    ''' trigger's own SubTriggerCount and SubTriggerName. SubTrigger holds the 1-based index the
    ''' name was fetched with.
    ''' </summary>
    Friend Shared Function Util_SubTriggerNames(ByRef Trig As EvTrig_BASE, ByVal ConditionsOnly As Boolean, ByVal AllowGlobalCond As Boolean) As structTNUI()
        Dim colTNUI As New List(Of structTNUI)
        Dim TNUI As structTNUI
        TNUI = New structTNUI
        TNUI.Text = "(Choose Another)"
        TNUI.Trigger = CType(-1, TRIGGER_TYPE)
        TNUI.Plug_Trigger = -1
        TNUI.SubTrigger = -1
        colTNUI.Add(TNUI)
        ' A missing trigger yields just the sentinel.
        If Trig Is Nothing Then Return colTNUI.ToArray

        Dim PTrig As EvTrig_PLUGIN = Nothing
        ' CType throws if the object is not an EvTrig_PLUGIN; the catch turns that into a
        ' sentinel-only result rather than an exception.
        If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            Try
                PTrig = CType(Trig, EvTrig_PLUGIN)
            Catch ex As Exception
                PTrig = Nothing
            End Try
            If PTrig Is Nothing Then Return colTNUI.ToArray
        End If

        ' Date/day and moon-phase triggers only offer sub-triggers when used as conditions or when
        ' global conditions are allowed. Global-condition triggers need AllowGlobalCond. All other
        ' types pass through.
        Select Case Trig.TriggerType
            Case TRIGGER_TYPE.TYPE_DATE_DAY
                If Not (ConditionsOnly Or AllowGlobalCond) Then Return colTNUI.ToArray
            Case TRIGGER_TYPE.TYPE_MOON_PHASE
                If Not (ConditionsOnly Or AllowGlobalCond) Then Return colTNUI.ToArray
            Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
                If Not AllowGlobalCond Then Return colTNUI.ToArray
        End Select

        If Trig Is Nothing Then Return colTNUI.ToArray

        If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            If Global_Vars2.gHSPI Is Nothing Then Return colTNUI.ToArray
            If Global_Vars2.gHSPI.IOobjs Is Nothing Then Return colTNUI.ToArray
            If Global_Vars2.gHSPI.IOobjs.Count < 1 Then Return colTNUI.ToArray
            Dim PH As AbstractPluginHolder = Nothing
            Dim SubCount As Integer
            For idx As Integer = 0 To Global_Vars2.gHSPI.IOobjs.Count - 1
                PH = Global_Vars2.gHSPI.IOobjs.Values(idx)
                If PH IsNot Nothing AndAlso Not PH.HasNoInterface Then
                    Try
                        ' Matching is by trimmed, case-insensitive plug-in name only, not
                        ' instance. Two instances of one plug-in therefore both add rows, and the
                        ' drop-list builder later keeps only the instance that matches.
                        If PH.PluginName.Trim.ToLower <> PTrig.pi_Name.Trim.ToLower Then Continue For
                        If Not PH.HasTriggers Then Continue For
                        ' In conditions mode, a plug-in that reports no conditions for this
                        ' trigger type contributes nothing.
                        If ConditionsOnly And Not PH.HasConditions(PTrig.PlugTriggerType) Then Continue For
                        Try
                            Try
                                ' An exception from SubTriggerCount is treated as zero
                                ' sub-triggers, so that plug-in is skipped.
                                SubCount = PH.SubTriggerCount(PTrig.PlugTriggerType)
                            Catch ex As Exception
                                SubCount = 0
                            End Try
                            If SubCount < 1 Then Continue For
                            For SubIdx As Integer = 1 To SubCount
                                TNUI = New structTNUI
                                Try
                                    TNUI.Text = PH.SubTriggerName(PTrig.PlugTriggerType, SubIdx)
                                    If TNUI.Text Is Nothing Then TNUI.Text = ""
                                    Dim sText As String = TNUI.Text.Trim
                                    ' This Continue For skips only the current sub-index, so later
                                    ' rows keep their real index. For example, if names 1 to 3 are
                                    ' "A", blank, "C", the rows carry SubTrigger 1 and 3.
                                    If Global_Utils.StringIsNullOrEmpty(sText) Then Continue For
                                    TNUI.PlugIn = PH.PluginName
                                    If TNUI.PlugIn Is Nothing Then TNUI.PlugIn = ""
                                    TNUI.PlugInInst = PH.InstanceName
                                    If TNUI.PlugInInst Is Nothing Then TNUI.PlugInInst = ""
                                    TNUI.Trigger = Trig.TriggerType
                                    TNUI.Plug_Trigger = PTrig.PlugTriggerType
                                    TNUI.SubTrigger = SubIdx
                                    ' PlugIn, PlugInInst and Plug_Trigger are stored so the
                                    ' drop-list builder can match rows back to the exact plug-in
                                    ' instance and trigger type.
                                    colTNUI.Add(TNUI)
                                Catch ex As Exception
                                End Try
                            Next
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                End If
            Next
            Return colTNUI.ToArray
        ElseIf Trig.SubTriggerCount > 0 Then
            ' Built-in sub-triggers leave PlugIn and PlugInInst as Nothing. Blank names are
            ' skipped without renumbering, as in the plug-in path.
            For SubIdx As Integer = 1 To Trig.SubTriggerCount
                TNUI = New structTNUI
                TNUI.Text = Trig.SubTriggerName(SubIdx)
                If Not Global_Utils.StringIsNullOrEmpty(TNUI.Text) Then
                    TNUI.Trigger = Trig.TriggerType
                    TNUI.SubTrigger = SubIdx
                    colTNUI.Add(TNUI)
                End If
            Next
            Return colTNUI.ToArray
        Else
            ' A trigger with no sub-triggers returns the sentinel alone.
            Return colTNUI.ToArray
        End If
    End Function

    ''' <summary>
    ''' Builds a drop list named DLName with id "ID_" plus the name, from rows like those of
    ''' Util_SubTriggerNames. The first sentinel row is always kept. For a plug-in trigger, only
    ''' rows matching its plug-in name, instance (both trimmed, case-insensitive) and
    ''' PlugTriggerType are added. For other trigger types, every non-blank row is added. Each
    ''' item's value is the row's SubTrigger as text.
    ''' </summary>
    Private Shared Function Util_SubTNUI_To_DropList(ByRef TNUI() As structTNUI, ByVal DLName As String, ByRef Trig As EvTrig_BASE, ByVal SubTrigSelected As Integer, ByVal DivUpdateOnChange As String) As clsJQuery.jqDropList
        Dim DL As New clsJQuery.jqDropList(DLName, "Events", True)
        DL.id = "ID_" & DL.name
        Dim bSel As Boolean
        Dim bUseSelected As Boolean
        Dim bFound As Boolean
        Dim sPlugName As String
        Dim sPlugInst As String
        Dim PlugTrigType As Integer
        Dim colPairs As List(Of Pair)
        Dim P As Pair
        Dim bChooseAdded As Boolean
        Dim iCount As Integer

        ' Any missing input returns the list with no items.
        If Global_Utils.StringIsNullOrEmpty(DLName) Then Return DL
        If TNUI Is Nothing Then Return DL
        If TNUI.Count < 1 Then Return DL
        If Trig Is Nothing Then Return DL

        bSel = False
        bUseSelected = False
        ' A negative SubTrigSelected means "no preference", in which case the first item is
        ' selected.
        If SubTrigSelected >= 0 Then bUseSelected = True
        bFound = False
        sPlugName = ""
        sPlugInst = ""
        PlugTrigType = -1
        ' If the cast fails, sPlugName stays empty, and the check below then admits no plug-in
        ' rows, leaving only the sentinel.
        If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            Dim PTrig As EvTrig_PLUGIN = Nothing
            Try
                PTrig = CType(Trig, EvTrig_PLUGIN)
            Catch ex As Exception
                PTrig = Nothing
            End Try
            If PTrig IsNot Nothing Then
                sPlugName = PTrig.pi_Name
                If sPlugName Is Nothing Then sPlugName = ""
                sPlugInst = PTrig.pi_Instance
                If sPlugInst Is Nothing Then sPlugInst = ""
                PlugTrigType = PTrig.PlugTriggerType
            End If
        End If

        colPairs = New List(Of Pair)
        bChooseAdded = False
        For Each tn As structTNUI In TNUI
            If Not Global_Utils.StringIsNullOrEmpty(tn.Text) Then
                P = New Pair
                ' Only the first sentinel-type row becomes the choose item; bChooseAdded stops a
                ' second one from taking this branch.
                If tn.Trigger = CType(-1, TRIGGER_TYPE) AndAlso Not bChooseAdded Then
                    P.Name = tn.Text.Trim
                    P.Value = tn.SubTrigger.ToString
                    colPairs.Add(P)
                    bChooseAdded = True
                ElseIf Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                    ' Rows without a plug-in name, such as built-in rows, are never added for a
                    ' plug-in trigger.
                    If Not String.IsNullOrEmpty(sPlugName.Trim) AndAlso tn.PlugIn IsNot Nothing AndAlso Not String.IsNullOrEmpty(tn.PlugIn.Trim) Then
                        If tn.PlugInInst Is Nothing Then tn.PlugInInst = ""
                        ' A missing instance on the row was set to "" above. It therefore matches
                        ' a trigger whose pi_Instance is empty or Nothing.
                        If tn.PlugIn.Trim.ToLower = sPlugName.Trim.ToLower AndAlso tn.PlugInInst.Trim.ToLower = sPlugInst.Trim.ToLower AndAlso PlugTrigType = tn.Plug_Trigger Then
                            bFound = True
                            P.Name = tn.Text.Trim
                            P.Value = tn.SubTrigger.ToString
                            colPairs.Add(P)
                        End If
                    End If
                Else
                    bFound = True
                    P.Name = tn.Text.Trim
                    P.Value = tn.SubTrigger.ToString
                    colPairs.Add(P)
                End If
            End If
        Next

        ' When no real row was added, selection by value is dropped, so the sentinel, as first
        ' item, is selected.
        If Not bFound Then bUseSelected = False
        iCount = 0
        ' For example, rows "(Choose Another)"=-1, "A"=1, "B"=2 with SubTrigSelected 2 mark only
        ' "B". With SubTrigSelected -1 only the first row is marked. With a value matching no row,
        ' no item is flagged.
        For Each P In colPairs
            bSel = False
            If bUseSelected Then
                If Convert.ToInt32(P.Value) = SubTrigSelected Then bSel = True
            ElseIf iCount = 0 Then
                bSel = True
            End If
            DL.AddItem(P.Name, P.Value, bSel)
            iCount += 1
        Next
        Return DL
    End Function

    ''' <summary>
    ''' Lists the top-level choices for trigger type TT. Unlike Util_SubTriggerNames, there is no
    ''' sentinel row. An undefined TT, global conditions without GlobalCond, or a failed
    ''' CreateTrigger all give an empty array.
    ''' </summary>
    Public Shared Function Util_TriggerNameUIStart(ByVal TT As TRIGGER_TYPE, ByVal ConditionsOnly As Boolean, ByVal GlobalCond As Boolean) As structTNUI()
        Dim Trig As EvTrig_BASE = Nothing
        Dim colTNUI As New List(Of structTNUI)
        If Not [Enum].IsDefined(GetType(TRIGGER_TYPE), TT) Then Return colTNUI.ToArray
        If TT = TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS And Not GlobalCond Then Return colTNUI.ToArray

        Dim TNUI As structTNUI
        Try
            Trig = Global_Vars2.EventManager.CreateTrigger(TT)
        Catch ex As Exception
            Trig = Nothing
        End Try
        If Trig Is Nothing Then Return colTNUI.ToArray

        ' Plug-in path: one row per trigger index 1..TriggerCount of every plug-in holder that has
        ' an interface. Plug_Trigger holds that 1-based index and SubTrigger is 0.
        If TT = TRIGGER_TYPE.TYPE_PLUGIN Then
            If Global_Vars2.gHSPI Is Nothing Then Return colTNUI.ToArray
            Dim iCount As Integer = 0
            If Global_Vars2.gHSPI.IOobjs Is Nothing Then Return colTNUI.ToArray
            If Global_Vars2.gHSPI.IOobjs.Count < 1 Then Return colTNUI.ToArray
            Dim PH As AbstractPluginHolder = Nothing
            For idx As Integer = 0 To Global_Vars2.gHSPI.IOobjs.Count - 1
                PH = Global_Vars2.gHSPI.IOobjs.Values(idx)
                If PH IsNot Nothing AndAlso Not PH.HasNoInterface Then
                    iCount += 1
                    Try
                        ' In conditions mode HasTriggers is not checked, so a holder is still
                        ' scanned for triggers that report conditions.
                        If Not ConditionsOnly AndAlso Not PH.HasTriggers Then Continue For
                        Try
                            For TrigIdx As Integer = 1 To PH.TriggerCount
                                If Not ConditionsOnly OrElse PH.HasConditions(TrigIdx) Then
                                    TNUI = New structTNUI
                                    Try
                                        TNUI.Text = PH.TriggerName(TrigIdx)
                                        TNUI.PlugIn = PH.PluginName
                                        ' A Nothing InstanceName is written back to the holder
                                        ' itself as "", not only to the row.
                                        If PH.InstanceName Is Nothing Then PH.InstanceName = ""
                                        TNUI.PlugInInst = PH.InstanceName
                                        TNUI.Trigger = CType(Convert.ToInt32(TT), TRIGGER_TYPE)
                                        TNUI.Plug_Trigger = TrigIdx
                                        TNUI.SubTrigger = 0
                                    Catch ex As Exception
                                        ' Clearing Text after an exception makes the check below
                                        ' drop this row instead of adding a partly filled one.
                                        TNUI.Text = Nothing
                                    End Try
                                    If TNUI.Text IsNot Nothing AndAlso Not String.IsNullOrEmpty(TNUI.Text.Trim) Then
                                        colTNUI.Add(TNUI)
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                End If
            Next
            Return colTNUI.ToArray
        Else
            ' Built-in path: the single row uses the created trigger's name. In conditions mode it
            ' requires HasConditions(0); otherwise it requires HasTriggers.
            If ConditionsOnly Then
                If Not Trig.HasConditions(0) Then Return colTNUI.ToArray
            ElseIf Not Trig.HasTriggers Then
                Return colTNUI.ToArray
            End If
            TNUI = New structTNUI
            TNUI.Text = Trig.TriggerName
            TNUI.Trigger = CType(Convert.ToInt32(TT), TRIGGER_TYPE)
            TNUI.SubTrigger = 0
            colTNUI.Add(TNUI)
            Return colTNUI.ToArray
        End If
    End Function
End Class
