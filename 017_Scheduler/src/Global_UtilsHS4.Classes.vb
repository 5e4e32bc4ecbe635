' Supplies data for the web setup and event pages. GetFullActionList builds the choices for an
' action dropdown by asking Util_ActionNameUIStart for each action type's entries, then marks the
' one matching the current action. The backup and restore members mostly pass through to
' BackupManager. The shared restore_date_selected value must be set before restore_files_for_date
' or cloud_restore_files_for_date read it. The remaining members return timezone, config, web
' hook, subscription and text-to-speech data, and the nested classes are plain holders that the
' pages fill and read.
Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports System.Web
Imports System.Text
Imports System.Linq
Imports System.IO
Imports HomeSeerAPI
Imports Microsoft.VisualBasic.CompilerServices
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Web

Partial Module Global_UtilsHS4

    ''' <summary>
    ''' Contains various utility function related classes and methods.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Returns one entry per usable action, in the order of the enum values. For a non-plugin
        ''' type the value is the integer of the type. For a plugin action the value is
        ''' "plugin:instance_sub". For example, PlugIn "Sample", an empty instance and Action_Sub 2
        ''' give "Sample:_2". Act picks the selected non-plugin type, and Action picks the selected
        ''' plugin entry.
        ''' </summary>
        Private Shared Function GetFullActionList(ByVal Act As Scheduler.Classes.ACTION_TYPE, ByRef Action As Scheduler.Classes.EvAct_BASE, ByVal IncludeGlobalAction As Boolean) As List(Of NameValue)
            Dim isSelected As Boolean = False
            Dim list As New List(Of NameValue)
            Dim item As NameValue
            Dim actions As structANUI()
            Dim actType As Scheduler.Classes.ACTION_TYPE
            Dim plugAction As Scheduler.Classes.EvACT_PLUGIN = Nothing
            ' Turns true when Act names a non-plugin type, or when a plugin entry matches Action.
            ' If it stays false, a "(Choose)" placeholder is appended.
            Dim found As Boolean = False

            For Each actType In [Enum].GetValues(GetType(Scheduler.Classes.ACTION_TYPE))
                If actType <> Scheduler.Classes.ACTION_TYPE.ACTION_PLUGIN Then
                    ' found is set even if this type later adds no entries, for example when
                    ' global actions are excluded or no entries come back. In that case no
                    ' placeholder is added and nothing is shown selected.
                    If actType = Act Then found = True
                    isSelected = False
                    If actType = Act Then isSelected = True
                    ' The global actions type is left out only when IncludeGlobalAction is false.
                    ' Every other non-plugin type is always queried.
                    If Not (actType = Scheduler.Classes.ACTION_TYPE.ACTION_GLOBAL_ACTIONS And Not IncludeGlobalAction) Then
                        actions = Util_ActionNameUIStart(actType)
                        If actions IsNot Nothing AndAlso actions.Count() >= 1 Then
                            For Each ui As structANUI In actions
                                ' Entries whose text is Nothing or only whitespace are dropped, so
                                ' a type whose name is blank never shows up.
                                If ui.Text IsNot Nothing AndAlso Not String.IsNullOrEmpty(ui.Text.Trim) Then
                                    item = New NameValue
                                    item.Name = ui.Text
                                    item.Value = CStr(Convert.ToInt32(ui.Action))
                                    item.Selected = isSelected
                                    list.Add(item)
                                End If
                            Next
                        End If
                    End If
                Else
                    ' For the plugin type, selection is decided per entry by comparing it with
                    ' Action, not by Act. Several plugin entries could each be marked if more than
                    ' one matches.
                    actions = Util_ActionNameUIStart(actType)
                    If actions IsNot Nothing AndAlso actions.Count() >= 1 Then
                        For Each ui As structANUI In actions
                            isSelected = False
                            If ui.Text IsNot Nothing AndAlso Not String.IsNullOrEmpty(ui.Text.Trim) Then
                                ' Null plugin and instance names are turned into empty strings so
                                ' the Trim and concatenation below cannot fail on Nothing.
                                If ui.PlugInInst Is Nothing Then ui.PlugInInst = ""
                                If ui.PlugIn Is Nothing Then ui.PlugIn = ""
                                ' Only an existing action of plugin type can select a plugin
                                ' entry. For any other Action, every plugin entry is unselected.
                                If Action IsNot Nothing AndAlso Action.Action_Type = Scheduler.Classes.ACTION_TYPE.ACTION_PLUGIN Then
                                    plugAction = Nothing
                                    Try
                                        ' If the cast fails, plugAction stays Nothing and the
                                        ' entry is simply not selected. The exception is not
                                        ' reported.
                                        plugAction = CType(Action, Scheduler.Classes.EvACT_PLUGIN)
                                    Catch ex As Exception
                                        plugAction = Nothing
                                    End Try
                                    If plugAction IsNot Nothing Then
                                        If ui.PlugInInst Is Nothing Then ui.PlugInInst = ""
                                        If ui.PlugIn Is Nothing Then ui.PlugIn = ""
                                        ' Plugin name and instance are compared trimmed and
                                        ' case-insensitively. The sub number must match exactly,
                                        ' so "Sample " with instance "A" matches "sample" with "a"
                                        ' only if TANumber equals Action_Sub.
                                        If plugAction.pi_Name.Trim.ToLower = ui.PlugIn.Trim.ToLower AndAlso plugAction.pi_Instance.Trim.ToLower = ui.PlugInInst.Trim.ToLower AndAlso plugAction.mvarAI.TANumber = ui.Action_Sub Then
                                            found = True
                                            isSelected = True
                                        End If
                                    End If
                                End If
                                item = New NameValue
                                item.Name = ui.Text
                                ' The plugin name here is the PluginId or PluginName chosen in
                                ' Util_ActionNameUIStart. Readers of this value must split on ':'
                                ' and the last '_' to get name, instance and sub number.
                                item.Value = ui.PlugIn.Trim & ":" & ui.PlugInInst.Trim & "_" & ui.Action_Sub.ToString
                                item.Selected = isSelected
                                list.Add(item)
                            End If
                        Next
                    End If
                End If
            Next

            ' The placeholder is appended last and is not selected, with value "-1".
            If Not found Then
                item = New NameValue
                item.Name = "(Choose)"
                item.Value = "-1"
                list.Add(item)
            End If
            Return list
        End Function

        ''' <summary>
        ''' Returns Nothing when there is no EventManager or when CreateAction gives Nothing. For
        ''' the plugin type it returns an empty array when plugin data is unavailable. Otherwise it
        ''' returns the entries that GetFullActionList turns into dropdown items.
        ''' </summary>
        Private Shared Function Util_ActionNameUIStart(ByVal action_type As Scheduler.Classes.ACTION_TYPE) As structANUI()
            Dim act As Scheduler.Classes.EvAct_BASE = Nothing
            If Global_Vars2.EventManager Is Nothing Then Return Nothing
            ' A throwaway action is created only to read its type and name. It is not kept.
            act = Global_Vars2.EventManager.CreateAction(action_type)
            If act Is Nothing Then Return Nothing

            Dim results As New List(Of structANUI)
            Dim ui As structANUI
            ' The branch is chosen from the created action's own type, not from the action_type
            ' argument.
            If act.Action_Type = Scheduler.Classes.ACTION_TYPE.ACTION_PLUGIN Then
                If Global_Vars2.gHSPI Is Nothing Then Return results.ToArray
                If Global_Vars2.gHSPI.IOobjs Is Nothing Then Return results.ToArray
                Dim holder As AbstractPluginHolder = Nothing
                For idx As Integer = 0 To Global_Vars2.gHSPI.IOobjs.Count - 1
                    holder = Global_Vars2.gHSPI.IOobjs.Values(idx)
                    ' Holders reporting no interface are skipped entirely.
                    If holder IsNot Nothing AndAlso Not holder.HasNoInterface() Then
                        Try
                            ' A holder with no actions is skipped. If ActionCount throws, the
                            ' outer Catch swallows it and the loop moves on to the next holder.
                            If holder.ActionCount() < 1 Then Continue For
                            Try
                                ' Action indexes run from 1 to ActionCount inclusive. The same
                                ' index is stored in Action_Sub and later matched against
                                ' TANumber.
                                For actionIdx As Integer = 1 To holder.ActionCount()
                                    ui = New structANUI
                                    Try
                                        ui.Text = holder.ActionName(actionIdx)
                                        ' PluginId is used when it is non-empty, otherwise
                                        ' PluginName. This is the string compared against pi_Name
                                        ' when the selection is decided.
                                        If holder.PluginId <> "" Then
                                            ui.PlugIn = holder.PluginId
                                        Else
                                            ui.PlugIn = holder.PluginName
                                        End If
                                        ui.PlugInInst = holder.InstanceName
                                        ui.Action = Scheduler.Classes.ACTION_TYPE.ACTION_PLUGIN
                                        ui.Action_Sub = actionIdx
                                    Catch ex As Exception
                                        ' If reading any field throws, the text is cleared so the
                                        ' check below drops the entry. Entries already added for
                                        ' this holder are kept.
                                        ui.Text = Nothing
                                    End Try
                                    If ui.Text IsNot Nothing AndAlso Not String.IsNullOrEmpty(ui.Text.Trim) Then
                                        results.Add(ui)
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                        End Try
                    End If
                Next

                ' A second source of plugin actions is appended after all holders. It uses a fixed
                ' plugin name and an empty instance, so its values look like "name:_n".
                If Global_Vars.gHSTouchPlug IsNot Nothing AndAlso Global_Vars.gHSTouchPlug.ActionCount() >= 1 Then
                    Try
                        For actionIdx As Integer = 1 To Global_Vars.gHSTouchPlug.ActionCount()
                            ui = New structANUI
                            Try
                                ui.Text = Global_Vars.gHSTouchPlug.ActionName(actionIdx)
                                ui.PlugIn = "HSTouch Server"
                                ui.PlugInInst = ""
                                ui.Action = Scheduler.Classes.ACTION_TYPE.ACTION_PLUGIN
                                ui.Action_Sub = actionIdx
                            Catch ex As Exception
                                ui.Text = Nothing
                            End Try
                            If ui.Text IsNot Nothing AndAlso Not String.IsNullOrEmpty(ui.Text.Trim) Then
                                results.Add(ui)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' A non-plugin type yields exactly one entry, with Action_Sub 0 and the text taken
                ' from the created action's ActionName.
                ui = New structANUI
                ui.Action = act.Action_Type
                ui.Action_Sub = 0
                ui.PlugIn = ""
                ui.Text = act.ActionName
                results.Add(ui)
            End If
            Return results.ToArray
        End Function

        Public Shared Function last_local_backup() As String
            Return BackupManager.last_local_backup()
        End Function

        ''' <summary>
        ''' The getter reads BackupManager each time. Assigning has no effect because the setter
        ''' discards the value, as it does for the next two properties.
        ''' </summary>
        Public Shared Property backup_status As String
            Get
                Return BackupManager.backup_status
            End Get
            Set(value As String)
            End Set
        End Property

        Public Shared Property backup_progress As Integer
            Get
                Return BackupManager.backup_progress
            End Get
            Set(value As Integer)
            End Set
        End Property

        Public Shared Property backup_is_running As Boolean
            Get
                Return BackupManager.backup_is_running
            End Get
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Unlike its neighbours this is an instance member, so it needs a functions instance. It
        ''' passes False to BackupFolder.
        ''' </summary>
        Public Function backup_folder() As String
            Return BackupManager.BackupFolder(False)
        End Function

        Public Shared Function auto_backup_time() As String
            Return BackupManager.auto_backup_time()
        End Function

        ''' <summary>
        ''' True when any bit of the mask is set in value. For example, bit 4 and value 6 give 6 And
        ''' 4 = 4, so True. Bit 3 and value 2 give 2, so also True. Bit 0 always gives False.
        ''' </summary>
        Public Shared Function bit_check(ByVal bit As Integer, ByVal value As Integer) As Boolean
            If (value And bit) <> 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function available_restore_dates() As String
            Return BackupManager.available_restore_dates()
        End Function

        Public Shared Function available_cloud_restore_dates() As String
            Return BackupManager.available_cloud_restore_dates()
        End Function

        ''' <summary>
        ''' Backed by a shared field, so one selection is seen by every caller until it is replaced.
        ''' The restore list functions parse it as a date.
        ''' </summary>
        Public Shared Property restore_date_selected As String
            Get
                Return _restore_date_selected
            End Get
            Set(value As String)
                _restore_date_selected = value
            End Set
        End Property

        ''' <summary>
        ''' If the selected text does not parse, selDate keeps DateTime.MinValue and is still passed
        ''' to GetRestoreList after the console message. An exception from GetRestoreList yields an
        ''' empty list instead.
        ''' </summary>
        Public Shared Function restore_files_for_date() As List(Of BackupManager.restore_item)
            Dim emptyList As New List(Of BackupManager.restore_item)
            Try
                Dim selDate As DateTime
                If Not DateTime.TryParse(restore_date_selected, selDate) Then
                    Console.WriteLine("Unable to parse date in cloud_restore_files_for_date, source: " & restore_date_selected)
                End If
                Return BackupManager.GetRestoreList(selDate)
            Catch ex As Exception
            End Try
            Return emptyList
        End Function

        Public Shared Function cloud_restore_files_for_date() As List(Of BackupManager.restore_item)
            Dim list As New List(Of BackupManager.restore_item)
            ' In Visual Basic a Nothing string equals "", so an unset selection also lists cloud
            ' items for the current time. This call sits outside the Try, so its exceptions reach
            ' the caller.
            If restore_date_selected = "" Then
                list = BackupManager.GetCloudRestoreList(DateTime.Now)
                Return list
            End If
            Try
                Dim selDate As DateTime
                ' On a failed parse, selDate stays DateTime.MinValue and is used anyway. An
                ' exception leaves the list empty.
                If Not DateTime.TryParse(restore_date_selected, selDate) Then
                    Console.WriteLine("Unable to parse date in cloud_restore_files_for_date, source: " & restore_date_selected)
                End If
                list = BackupManager.GetCloudRestoreList(selDate)
            Catch ex As Exception
            End Try
            Return list
        End Function

        ''' <summary>
        ''' Never returns Nothing. With no connection, or when no subscription comes back, it
        ''' returns a new empty SubscriptionInfo.
        ''' </summary>
        Public Shared Function myhs_subscription() As ConnectionInfo.SubscriptionInfo
            If Global_Vars2.myhs IsNot Nothing AndAlso Global_Vars2.myhs.MyHSConnection IsNot Nothing Then
                ' The stored answer is reused while last_request is under a minute old. For
                ' example, a request at 10:00:00 checked at 10:00:30 gives 10:01:00 > now. Both
                ' operands of And are always evaluated.
                If last_request.AddMinutes(1) > DateTime.Now And Global_Vars2.myhs.MyHSConnection.SubscriptionReturn IsNot Nothing Then
                    Return Global_Vars2.myhs.MyHSConnection.SubscriptionReturn
                End If
                ' Otherwise a fresh request is made and its stored result is read straight
                ' afterwards.
                Global_Vars2.myhs.MyHSConnection.SubscriptionRequest(True)
                If Global_Vars2.myhs.MyHSConnection.SubscriptionReturn IsNot Nothing Then
                    Return Global_Vars2.myhs.MyHSConnection.SubscriptionReturn
                End If
            End If
            Return New ConnectionInfo.SubscriptionInfo()
        End Function

        Public Shared Function current_timezone() As String
            Return Global_Vars.gLocationTimeZone
        End Function

        ''' <summary>
        ''' Always returns a new empty list.
        ''' </summary>
        Public Shared Function build_timezone_list() As List(Of dropPair)
            Return New List(Of dropPair)
        End Function

        Public Shared Function config_file_name() As String
            Return Global_Vars.gConfigFilename
        End Function

        ''' <summary>
        ''' The hooks are reloaded on every call before the shared list is returned, so callers see
        ''' the loaded state rather than earlier in-memory edits.
        ''' </summary>
        Public Shared Function web_hook_list() As List(Of Global_Vars.WebHook)
            Global_Vars.WebHooksLoad()
            Return Global_Vars.WebHookList
        End Function

        ''' <summary>
        ''' Lists the description of each installed voice through the SAPI SpVoice COM object. On an
        ''' error, a warning is written and the voices collected so far are returned, possibly none.
        ''' </summary>
        Public Shared Function tts_voice_list() As List(Of String)
            Dim voices As New List(Of String)
            Dim voice As SpeechLib.SpVoice
            Dim desc As String
            Try
                desc = ""
                voice = New SpeechLib.SpVoice
                For Each token As SpeechLib.ISpeechObjectToken In voice.GetVoices("", "")
                    desc = token.GetDescription(0)
                    voices.Add(desc)
                Next
            Catch ex As Exception
                Global_Utils.WriteMon("Warning", "Unable to obtain a list of text-to-speech voices for setup. " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            Return voices
        End Function


#Region "Classes"

        Public Class about_item
            Public name As String = ""
            Public value As String = ""
        End Class

        ''' <summary>
        ''' ChangeQueue is a concurrent queue, so integers can be enqueued and dequeued from
        ''' different threads without extra locking. Devices is Nothing until a caller assigns it.
        ''' </summary>
        Public Class SessionItem
            Public LastAccessed As DateTime = DateTime.MinValue
            Public Devices As List(Of device)
            Public Property bulk_edit_enabled As Boolean
            Public ChangeQueue As New Concurrent.ConcurrentQueue(Of Integer)
            Public TotalDevicesFeatures As Integer
        End Class

        ''' <summary>
        ''' Contains information about one search result.
        ''' </summary>
        Public Class search_result_item
            Public result_type As search_result_type
            Public result_sub_type As search_result_sub_type
            Public display_name As String = ""
            Public location As String = ""
            Public location2 As String = ""
            Public ref As Integer
            Public phrase As String = ""
            ''' <summary>
            ''' is_root together with root_ref lets a result point back to the top item it belongs
            ''' to.
            ''' </summary>
            Public is_root As Boolean
            Public root_ref As Integer
        End Class

        ''' <summary>
        ''' Contains a simple device structure.
        ''' </summary>
        Public Class device_item
            Public ref As Integer
            Public name As String = ""
            ''' <summary>
            ''' The children list starts empty, so the tree can be walked without null checks.
            ''' </summary>
            Public children As New List(Of device_item)
        End Class

        ''' <summary>
        ''' Contains the configuration for a user.
        ''' </summary>
        ''' <remarks>Filters are saved within the users configuration.</remarks>
        Public Class filterssave
            Public user As String = ""
            ''' <summary>
            ''' All selection lists start as empty lists, so a new instance never holds Nothing in
            ''' them.
            ''' </summary>
            Public selected_filter As List(Of String) = New List(Of String)
            Public selected_category As List(Of String) = New List(Of String)
            Public selected_location As List(Of String) = New List(Of String)
            Public selected_location2 As List(Of String) = New List(Of String)
            Public SortDevices As sort_mode
        End Class

        ''' <summary>
        ''' A simple device description class.
        ''' </summary>
        ''' <remarks>Used for device lists shown in the setup menu for specific plugin control.</remarks>
        Public Class devicedesc
            Public name As String = ""
            Public version As Double
            Public linked_device As Integer
            Public relationship As Enums.eRelationship
            Public ref As Integer
            Public location As String = ""
            Public location2 As String = ""
            Public has_controls As Boolean
            ''' <summary>
            ''' Features are nested descriptions of the same class, forming a parent and child tree.
            ''' </summary>
            Public features As New List(Of devicedesc)
            Public display_index As Integer
            Public vspairs As VSVGPairs.VSPair()
            Public vgpairs As VSVGPairs.VGPair()

            ''' <summary>
            ''' Computed from ref on every read through sort_vspairs, not from the vspairs field of
            ''' this instance.
            ''' </summary>
            Public ReadOnly Property vspairs_sorted As List(Of VSVGPairs.VSPair)
                Get
                    Return sort_vspairs(ref)
                End Get
            End Property

            Public ReadOnly Property vgpairs_sorted As List(Of clsSort)
                Get
                    ' Each read calls sort_vgpairs(ref) again and returns clsSort items instead of
                    ' raw pairs.
                    Return sort_vgpairs(ref)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Element type returned by sort_vgpairs. An item describes either a range (is_range with
        ''' range_start and range_end) or a single value, along with its graphic and label text.
        ''' </summary>
        Public Class clsSort
            Public index As Integer
            Public compare_value As Double
            Public sc As Devices.Controls.StatusControl
            Public vsp As VSVGPairs.VSPair
            Public sg As Devices.StatusGraphic
            Public vgp As VSVGPairs.VGPair
            Public is_range As Boolean
            Public range_start As Double
            Public range_end As Double
            Public value As Double
            Public graphic As String = ""
            Public label As String = ""
        End Class

#End Region

#Region "Private Classes"

        ' special comparer for sorting items in vgpairs
        Private Class NumericComparerLocal
            Implements IComparer(Of String)

            ''' <summary>
            ''' Numeric keys are compared as numbers, so "10" sorts after "9", unlike plain text. A
            ''' numeric key sorts before a non-numeric one, so "5" against "abc" returns -1.
            ''' </summary>
            Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
                ' NOTE: Since the keys may be strings or numbers we have to treat them as strings and hope for the best when comparing
                Dim rtn As Integer

                Dim sx As String = x
                Dim sy As String = y
                ' 2/27/2019 if there is an underscore in the value id them just extract for compare (not concerned with position at this point)
                If sx.Contains("_") Then sx = sx.Substring(0, sx.IndexOf("_"))
                If sy.Contains("_") Then sy = sy.Substring(0, sy.IndexOf("_"))

                ' After the underscore is stripped, "12_3" compares as 12. Keys that cannot be
                ' converted to Double sort after numeric keys and are ordered as text.
                Dim dx As Double
                Dim dy As Double
                Dim xNum As Boolean = TryToDouble(sx, dx)
                Dim yNum As Boolean = TryToDouble(sy, dy)
                If Not (xNum AndAlso yNum) Then
                    If xNum Then Return -1
                    If yNum Then Return 1
                    Return String.Compare(sx, sy, StringComparison.Ordinal)
                End If

                ' Exactly one case matches for ordinary numbers, and rtn then becomes -1, 0 or 1.
                Select Case True
                    Case dx < dy
                        rtn = -1
                    Case dx = dy
                        rtn = 0
                    Case dx > dy
                        rtn = 1
                End Select

                Return rtn
            End Function

            ''' <summary>
            ''' Uses Visual Basic conversion, which follows the current culture. On failure it
            ''' returns False, and d is not assigned by this function. For example, "3.5" gives True
            ''' in a culture that uses '.' as the decimal separator.
            ''' </summary>
            Private Shared Function TryToDouble(ByVal s As String, ByRef d As Double) As Boolean
                Try
                    d = CType(s, Double)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Function
        End Class

        Private Class col_item
            ''' <summary>
            ''' Starts as an empty StringBuilder, so HTML can be appended without creating one
            ''' first.
            ''' </summary>
            Public control_html As New System.Text.StringBuilder
            Public CC As CAPI.CAPIControl
        End Class

        Private Class plug_menu_info
            Public sPlug As String = ""
            Public sLink As String = ""
            Public sText As String = ""
            Public id As String = ""
        End Class

        ''' <summary>
        ''' Contains information for a menu link
        ''' </summary>
        Public Class menu_item

            Public link As String = ""
            Public text As String = ""

            ''' <summary>
            ''' The only constructor, so both the link and the text must be supplied when an item is
            ''' created.
            ''' </summary>
            Public Sub New(ByVal slink As String, ByVal stext As String)
                link = slink
                text = stext
            End Sub

        End Class

        ''' <summary>
        ''' Contains information for a menu link
        ''' </summary>
        Public Class plug_menu_sub_item

            Public link As String = ""
            Public text As String = ""

        End Class

        Public Class plug_menu_top_item
            Public sub_menu_text As String = ""
            ''' <summary>
            ''' Starts as an empty list, so sub items can be added straight away.
            ''' </summary>
            Public sub_menu_items As New List(Of plug_menu_sub_item)
            Public sub_menu_id As String = ""
        End Class

        ''' <summary>
        ''' Contains information about a UI tab.
        ''' </summary>
        Public Class tabitem
            ''' <summary>
            ''' Gets/sets the title of the tab.
            ''' </summary>
            Public name As String = ""


            ''' <summary>
            ''' Gets/sets the ID for the tab.
            ''' </summary>
            Public id As String = ""

            ''' <summary>
            ''' Gets/sets whether or not this is the current tab.
            ''' </summary>
            Public selected As String

            ''' <summary>
            ''' Returns true if this is a tab created by a plug-in.
            ''' </summary>
            Public is_plugin_tab As Boolean

            ''' <summary>
            ''' Returns true if this is a tab created by a CYNOREL Plugin
            ''' </summary>
            Public is_cynorel_plugin_tab As Boolean

            ''' <summary>
            ''' Contains the current HTML of this tab.
            ''' </summary>
            Public plugin_html As String = ""

        End Class

        ''' <summary>
        ''' Each pan direction has separate start and stop strings. supports_pantilt and the eight
        ''' pan fields are independent and are not checked against each other here.
        ''' </summary>
        Public Class cam
            Public ismanual As Boolean
            Public name As String = ""
            Public mac As String = ""
            Public user As String = ""
            Public pass As String = ""
            Public model As String = ""
            Public ip As String = ""
            Public supports_pantilt As Boolean
            Public camurl As String = ""
            Public stream As String = ""
            Public pan_right_start As String = ""
            Public pan_right_stop As String = ""
            Public pan_left_start As String = ""
            Public pan_left_stop As String = ""
            Public pan_up_start As String = ""
            Public pan_up_stop As String = ""
            Public pan_down_start As String = ""
            Public pan_down_stop As String = ""
            Public namehex As String = ""
            Public myhscam As Boolean
        End Class

        ''' <summary>
        ''' Holds the account flags and the permission flags side by side. Nothing in the class
        ''' keeps them consistent, such as isadmin against isguest.
        ''' </summary>
        Public Class clsuser
            ' These values come from HomeSeer.
            Public Property name As String
            Public Property pass As String
            Public Property isadmin As Boolean
            Public Property isguest As Boolean
            Public Property isnormal As Boolean
            Public Property use_local As Boolean

            ' These values have minor permissions.
            Public Property event_access As Boolean
            Public Property counters_access As Boolean
            Public Property log_access As Boolean
            Public Property camera_access As Boolean
            Public Property device_control As Boolean
            Public Property plugin_management As Boolean
            Public Property index As Integer
        End Class

        Public Class logcolor
            Public keyword As String
            Public color_hex As String
            Public style As String
            Public key As String
        End Class

        Public Class estats
            Public current() As String
            Public last_hour() As String
            Public today() As String
            Public this_month() As String
            Public today_projected() As String
            Public this_month_projected() As String
        End Class

        ''' <summary>
        ''' elapsed is kept as preformatted text, not as a duration.
        ''' </summary>
        Public Class timer_item
            Public timername As String
            Public id As String
            Public running As Boolean
            Public elapsed As String = ""
        End Class

        Public Class counter_item
            Public countername As String
            Public id As String
            Public value As Double
        End Class

        ''' <summary>
        ''' lstyle is read as a class name or as a colour depending on the two flags that follow it.
        ''' </summary>
        Public Class lentry
            Public ltime As String
            Public ltype As String
            Public lfrom As String
            Public ltext As String
            Public lstyle As String
            Public lstyle_is_class As Boolean
            Public lstyle_is_color As Boolean
        End Class

        Public Class cam_item
            Public id As String
            Public name As String
        End Class

        ''' <summary>
        ''' Contains information about a specific plugin
        ''' </summary>
        Partial Public Class plug_item
            ''' <summary>
            ''' Gets/sets the name of the plug-in.
            ''' </summary>
            ''' <value>Returns the name of the plug-in.</value>
            ''' <returns>The name of the plug-in.</returns>
            Public Property Name() As String = ""
            ''' <summary>
            ''' Gets/sets the installed version of the plug-in.
            ''' </summary>
            ''' <value>Sets the installed version of the plug-in.</value>
            ''' <returns>The installed version of the plug-in.</returns>
            ''' <remarks></remarks>
            Public Property Version() As String = ""
            ''' <summary>
            ''' Gets/sets the available version of the plug-in, if an update is available.
            ''' </summary>
            ''' <value>Sets the available version of the plug-in.</value>
            ''' <returns>The available version of the plug-in.</returns>
            ''' <remarks></remarks>
            Public Property VersionAvailable() As String = ""
            ''' <summary>
            ''' Set to true if an update is available for this plug-in.
            ''' </summary>
            ''' <value>Sets whether or not an update is available.</value>
            ''' <returns>True if an update is available, false otherwise.</returns>
            ''' <remarks></remarks>
            Public Property UpdateAvailable() As Boolean
            ''' <summary>
            ''' Set to true if the plug-in is handled by a remote instance of HomeSeer.
            ''' </summary>
            ''' <value>Sets whether or not the plug-in is loaded remotely.</value>
            ''' <returns>True if the plug-in is handled by a remote instance of HomeSeer.</returns>
            ''' <remarks></remarks>
            Public Property LoadedRemotely() As Boolean
            ''' <summary>
            ''' Set to true if the plug-in is loaded.
            ''' </summary>
            ''' <value>Sets whether or not the plug-in is loaded.</value>
            ''' <returns>True the plug-in is loaded.</returns>
            ''' <remarks></remarks>
            Public Property Loaded() As Boolean
            ''' <summary>
            ''' Set to true if the plug-in has a COM port.
            ''' </summary>
            ''' <value>Sets whether or not the plug-in has a COM port.</value>
            ''' <returns>True if this plugin has any ports</returns>
            ''' <remarks></remarks>
            Public Property HasCOMPort() As Boolean
            ''' <summary>
            ''' Plain auto-properties with no defaults, so the Booleans start False and hs3index
            ''' starts at 0.
            ''' </summary>
            Public Property Included As Boolean
            Public Property hs3index As Integer
            Public Property supports_multiple_instances As Boolean
            Public Property instance_single_exe As Boolean

        End Class


#End Region

    End Class

End Module
