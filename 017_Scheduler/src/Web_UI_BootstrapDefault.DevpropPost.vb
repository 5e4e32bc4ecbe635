' Handles posts from the device properties page: it parses the query string, takes the device from
' "ref" and the session from the "session" cookie, then dispatches on "action" to one branch of a
' single Select Case. Feature display ordering works on a per-session scratch list,
' DisplayPriorityTemp, which loading a tab or discarding rebuilds from DisplayPriority and which
' save_features_order writes back to the real devices. The value/status and graphic pair branches
' edit the device's pair collections, then call SaveDevice and SetConfigChangeEvent and queue a
' REFRESH. The pair edit branches keep shared edit_pair_ref, edit_vgpair_ref and edit_pair_index
' fields across two posts: the first post selects a pair and the second saves it. Results leave
' only through pageCommands, divToUpdate and RawData, and most branches swallow their own
' exceptions.
Imports System.Collections.Specialized
Imports System.IO

Imports HomeSeerAPI
Imports System.Web
Imports System.Text

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Devprop Post"

    ''' <summary>
    ''' Entry point for one device-properties post. The caller's state is needed for the session
    ''' cookie, the user name and template rendering. The raw querystring is parsed here and is also
    ''' passed unchanged to the tab templates in the devprop_tab_html branch.
    ''' </summary>
    Private Sub DevpropPost(ByRef state As StateObject, querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        Dim d As Integer
        Dim session As Integer
        ' ParseQueryString URL-decodes the keys and values. An indexer lookup for a key that is
        ' absent returns Nothing, which the later null and StringIsNullOrEmpty checks rely on.
        parts = HttpUtility.ParseQueryString(querystring)


        ' Set by the branches that alter the feature display list. When it is True,
        ' "&changed=true" is appended to the template parameters so the features tab can show that
        ' there are unsaved edits. The tab pre-check and plugin tab lookup also set it when
        ' "newdev" is present.
        Dim changed As Boolean = False
        ' d keeps its default of 0 when no ref is posted. Branches that look devices up by d then
        ' find no match and do nothing.
        If parts("ref") IsNot Nothing Then
            d = Convert.ToInt32(parts("ref"))
        End If

        ' When the cookie is missing or not numeric, session stays 0 and SessionsList(0) is used.
        ' Any failure there is caught by the branch's own Try.
        Try
            session = Convert.ToInt32(gWebServer.GetCookieByName(state, "session"))
        Catch ex As Exception
        End Try

        'Set pair expanded collapse status' for features order tab
        If parts("action") Is Nothing AndAlso parts("data-toggle") IsNot Nothing AndAlso parts("data-toggle") = "tab" AndAlso parts("id") IsNot Nothing Then
            ' Any tab click with no action first collapses the expanded pair row, so a tab switch
            ' never leaves a pair open from the previous tab.
            Global_UtilsHS4.functions.pair_expanded_ref = 0
            ' Stays empty unless a feature ref was posted. It is passed to device_tabs so the tab
            ' list can match the feature-specific view.
            Dim plugin_feature = ""
            If Not Global_Utils.StringIsNullOrEmpty(parts("newdev")) Then
                changed = True
            End If
            If Not Global_Utils.StringIsNullOrEmpty(parts("feature")) Then
                plugin_feature = parts("feature")
            End If
            ' Rewrites a plain tab click into a devprop_tab_html request, but only when the
            ' clicked id belongs to a plugin tab. Built-in tab clicks keep action Nothing and fall
            ' through the Select Case with no effect. For a plugin tab the id is copied into "tab"
            ' so the plugin branch below can find it.
            For Each tab As Global_UtilsHS4.functions.tabitem In Global_UtilsHS4.functions.device_tabs(parts("ref"), changed, plugin_feature)
                If tab.id = parts("id") AndAlso tab.is_plugin_tab Then
                    parts.Add("tab", parts("id"))
                    parts("action") = "devprop_tab_html"
                    Exit For
                End If
            Next
        End If


        ' Each Case reads only its own keys from parts. An action that matches no Case, or a
        ' missing action, leaves every output collection untouched.
        Select Case parts("action")
            Case "tab_changed"
                'reload page after saving device when arrieving from new device 
                Try
                    ' For example, refid=12 and tab=features give
                    ' "devices.html?ref=12&subpage=devprop&tab=features". The feature parameter is
                    ' added only when it is non-empty, so the reloaded page reopens the same
                    ' feature-specific view.
                    Dim new_page = "devices.html?ref=" & parts("refid") & "&subpage=devprop" & "&tab=" & parts("tab")
                    If Not Global_Utils.StringIsNullOrEmpty(parts("feature")) Then
                        new_page &= "&feature=" & parts("feature")
                    End If
                    pageCommands.Add("newpage", new_page)
                Catch
                End Try

            Case "discard_changes"
                Try
                    Dim dev_id = parts("refid")
                    ' Rebuilds the session's scratch list from the saved DisplayPriority. It
                    ' creates new cards rather than reusing the saved ones, so later edits to the
                    ' scratch cards cannot change the saved list. If DisplayPriority is Nothing,
                    ' the scratch list is left empty.
                    For Each device In Global_UtilsHS4.functions.SessionsList(session).Devices
                        If device.ref = dev_id Then
                            device.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                            Dim dpl = device.DisplayPriority
                            If dpl Is Nothing Then
                                Exit For
                            End If
                            For Each ft In dpl
                                Dim new_ft = New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard()
                                new_ft.Ref = ft.Ref
                                new_ft.DisplayType = ft.DisplayType
                                device.DisplayPriorityTemp.Add(new_ft)
                            Next

                            Exit For
                        End If
                    Next
                    ' Clearing the value/status edit selection ensures that a discard also leaves
                    ' no pair row in edit mode.
                    Global_UtilsHS4.functions.edit_pair_ref = 0
                    Dim tab_name = parts("tab")
                Catch
                End Try

            Case "save_display_options"
                Try
                    ' The value is converted implicitly from the posted string. A missing or
                    ' non-numeric value throws, and the empty Catch below turns that into no
                    ' change and no re-rendered tab.
                    Dim feature_ref As Integer = parts("featureref")
                    Dim new_state As String = parts("group1")
                    For Each dev In Global_UtilsHS4.functions.SessionsList(session).Devices
                        If dev.ref = d Then
                            ' This is the same list object as DisplayPriorityTemp, so the
                            ' assignment in the loop below changes the session scratch list
                            ' directly.
                            Dim edit_priorities = dev.DisplayPriorityTemp
                            Dim display_type As Integer
                            Select Case new_state
                                Case "option-normal"
                                    display_type = Classes.Model.Devices.PriorityDisplayType.DISPLAY_NORMAL
                                    changed = True
                                Case "option-important"
                                    display_type = Classes.Model.Devices.PriorityDisplayType.DISPLAY_IMPORTANT
                                    changed = True
                                Case "option-hidden"
                                    ' Counts the features already marked hidden in the scratch
                                    ' list. For example, with 4 features of which 3 are hidden,
                                    ' hidden_count is 3 = 4 - 1. The request to hide one more is
                                    ' then refused and the warning is shown.
                                    Dim hidden_count As Integer
                                    For Each fdp In dev.DisplayPriorityTemp
                                        If fdp.DisplayType = Classes.Model.Devices.PriorityDisplayType.DISPLAY_HIDDEN Then
                                            hidden_count += 1
                                        End If
                                    Next
                                    If hidden_count = dev.DisplayPriorityTemp.Count - 1 Then
                                        pageCommands.Add("popwarningmessage", "You are attempting to hide all features. You must leave at least one feature visible.")
                                        ' Leaves the device loop without changing any card.
                                        ' Execution then continues to the tab re-render below, so
                                        ' the user still gets fresh HTML with the warning.
                                        Exit For
                                    End If
                                    display_type = Classes.Model.Devices.PriorityDisplayType.DISPLAY_HIDDEN
                                    changed = True
                                Case Else
                                    ' An unrecognised group1 value gives -1. The check below exits
                                    ' before any card is touched, but the features tab is still
                                    ' re-rendered.
                                    display_type = -1
                            End Select
                            If display_type < 0 Then
                                Exit For
                            End If
                            'Save new display options to the list
                            For Each ft In edit_priorities
                                If ft.Ref = feature_ref Then
                                    ft.DisplayType = display_type
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                    Next
                    ' The features tab is re-rendered from its template for every device ref, even
                    ' when no device in the session matched. The result replaces the element keyed
                    ' "featurestabhtml".
                    Dim new_params As String = "ref=" & parts("ref") & "&tab=features"
                    If changed Then
                        new_params &= "&changed=true"
                    End If
                    Dim new_content = gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\devprop_tab_features.html")), new_params)
                    divToUpdate.Add("featurestabhtml", new_content)
                Catch

                End Try

            Case "move_up", "move_down"
                Try
                    d = Convert.ToInt32(parts("ref"))
                    ' This is a zero-based position in DisplayPriorityTemp, converted implicitly
                    ' from the posted string.
                    Dim index As Integer = parts("index")
                    For Each dev In Global_UtilsHS4.functions.SessionsList(session).Devices
                        If dev.ref = d Then
                            Dim features = dev.DisplayPriorityTemp
                            ' Copies the list first so the swap can read the original positions
                            ' from features while writing to the copy. For example, with [A,B,C]
                            ' and index 1, move_up gives [B,A,C] and move_down gives [A,C,B].
                            Dim newpriority_list As New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                            For i = 0 To features.Count - 1
                                newpriority_list.Add(features(i))
                            Next
                            For i = 0 To features.Count - 1
                                If i = index Then
                                    If parts("action") = "move_up" Then
                                        ' When index is 0 for move_up, or the last position for
                                        ' move_down, the neighbour index is out of range and
                                        ' throws. The Catch then ends the branch with no new list
                                        ' and no tab HTML.
                                        newpriority_list(i - 1) = features(i)
                                        newpriority_list(i) = features(i - 1)
                                    Else
                                        newpriority_list(i + 1) = features(i)
                                        newpriority_list(i) = features(i + 1)
                                    End If
                                    changed = True
                                    Exit For
                                End If
                            Next
                            ' The new list replaces the scratch list for this session only.
                            ' Nothing reaches the real devices until save_features_order runs.
                            dev.DisplayPriorityTemp = newpriority_list
                            Dim new_params As String = "ref=" & parts("ref") & "&tab=features"
                            If changed Then
                                new_params &= "&changed=true"
                            End If
                            Dim new_content = gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\devprop_tab_features.html")), new_params)
                            divToUpdate.Add("featurestabhtml", new_content)
                            Exit For
                        End If
                    Next
                Catch

                End Try

            Case "reorder_feature"
                Try
                    d = Convert.ToInt32(parts("ref"))
                    For Each dev In Global_UtilsHS4.functions.SessionsList(session).Devices
                        If dev.ref = d Then
                            Dim features = dev.DisplayPriorityTemp
                            ' "order" is a comma-separated list of one-based positions into the
                            ' current scratch list. For example, "3,1,2" over [A,B,C] builds
                            ' [C,A,B]. A position of 0, or one past the end, throws and leaves the
                            ' list unchanged.
                            Dim new_order As String() = parts("order").Split(",")
                            Dim newpriority_list As New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                            For Each index As String In new_order
                                Dim new_i As Integer = Convert.ToInt32(index)
                                newpriority_list.Add(features(new_i - 1))
                            Next
                            dev.DisplayPriorityTemp = newpriority_list
                            ' A reorder always counts as a change, so changed=true is passed
                            ' without checking whether the order actually moved.
                            Dim new_content = gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\devprop_tab_features.html")), "ref=" & parts("ref") & "&tab=features&changed=true")
                            divToUpdate.Add("featurestabhtml", new_content)
                            Exit For
                        End If
                    Next
                Catch

                End Try

            Case "save_features_order"
                Try
                    ' Works only when the posted device exists in the global device list, not only
                    ' in the session copy.
                    If Not Global_Utils.GetDeviceByRef(d) Is Nothing Then

                        For Each dev In Global_UtilsHS4.functions.SessionsList(session).Devices
                            If dev.ref = d Then
                                Dim vis As Integer = 1
                                ' Both counters start at 0 for each save and are checked after
                                ' each important feature is counted.
                                Dim visible_imp_count As Integer
                                Dim visible_normal_count As Integer
                                For Each feat As Classes.Model.Devices.FeatureDisplayPriorityCard In dev.DisplayPriorityTemp
                                    Dim featdev = Global_Utils.GetDeviceByRef(feat.Ref)
                                    If featdev IsNot Nothing Then
                                        ' Only features marked important count toward the limit.
                                        ' Normal and hidden features are ignored here.
                                        If feat.DisplayType = Classes.Model.Devices.PriorityDisplayType.DISPLAY_IMPORTANT Then
                                            'Check to ensure no more than 5 'single value' important features
                                            If CAPICode.CAPIGetAllControls(featdev, True).Count > 0 Then
                                                visible_imp_count += 1
                                            Else
                                                visible_normal_count += 1
                                            End If
                                            ' An important feature that has controls adds 2 and
                                            ' one without controls adds 1, and the total may not
                                            ' exceed 5. For example, two with controls (4) plus
                                            ' one without (1) is allowed. A further one without
                                            ' controls makes 6, so Exit Sub runs before anything
                                            ' is written.
                                            If visible_normal_count + (visible_imp_count * 2) > 5 Then
                                                pageCommands.Add("popwarningmessage", "Too many features are selected!")
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                Next
                                ' Writes the scratch order to the real feature devices.
                                ' DisplayIndex counts from 1 in list order. vis also advances for
                                ' cards whose device is missing, so the remaining features keep
                                ' their positions with a gap.
                                For Each feat As Classes.Model.Devices.FeatureDisplayPriorityCard In dev.DisplayPriorityTemp
                                    Dim featdev = Global_Utils.GetDeviceByRef(feat.Ref)
                                    If featdev IsNot Nothing Then
                                        featdev.DisplayIndex = vis
                                        featdev.DisplayType = feat.DisplayType
                                    End If
                                    vis += 1
                                Next
                                ' Runs the same device list rebuild that the delete branches use,
                                ' after the new display indexes and types have been written.
                                Global_UtilsHS4.functions.devices(Global_UtilsHS4.functions.sort_mode_current, True)
                                ' Called only after the real devices hold the new values, so the
                                ' session scratch state is reset to the saved result.
                                ResetDevicePriorityTemp(d, session)
                                pageCommands.Add("popsuccessmessage", "Changes saved.")
                                ' Renders the tab without changed=true, since the saved state and
                                ' the scratch state now agree.
                                Dim new_content = gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\devprop_tab_features.html")), "ref=" & parts("ref") & "&tab=features")
                                divToUpdate.Add("featurestabhtml", new_content)
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try

            Case "returntofeatureslist"
                ' Navigates back to the features tab of the device given by ref. d is 0 when no
                ' ref was posted.
                pageCommands.Add("newpage", "devices.html?ref=" & d.ToString & "&subpage=devprop&tab=features")

            Case "devprop_tab_html"
                ' Three built-in tabs are rendered from local templates. Any other tab name is
                ' treated as a plugin tab id in the Else branch.
                Dim tab = parts("tab")
                If tab = "settings" OrElse tab = "features" OrElse tab = "status" Then
                    Dim html = ""
                    Try
                        ' Loading a built-in tab always refreshes the session scratch list from
                        ' the saved DisplayPriority. Edits that were never saved are dropped
                        ' whenever one of these tabs is reloaded.
                        For Each dev In Global_UtilsHS4.functions.SessionsList(session).Devices
                            If dev.ref = d Then
                                dev.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                                Dim dpl = dev.DisplayPriority
                                If dpl Is Nothing Then
                                    Exit For
                                End If
                                For Each ft In dpl
                                    Dim new_ft = New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard()
                                    new_ft.Ref = ft.Ref
                                    new_ft.DisplayType = ft.DisplayType
                                    dev.DisplayPriorityTemp.Add(new_ft)
                                Next

                                Exit For
                            End If
                        Next
                        ' Rights level 2 for the current user is required to see tab content.
                        ' Without it, the tab body is replaced by "No Access".
                        If Global_UtilsHS4.functions.user_access_by_rights(2, state.UserName) Then
                            Dim requested_tab = parts("tab")
                            ' This Boolean is True when no feature was posted. "Not
                            ' plugin_feature" therefore means a feature-specific view was
                            ' requested, and only in that view is the settings tab swapped for
                            ' features.
                            Dim plugin_feature = Global_Utils.StringIsNullOrEmpty(parts("feature"))
                            If Not plugin_feature And requested_tab = "settings" Then
                                requested_tab = "features" 'exclude settings tab in feature specific view
                            End If
                            ' The template path is built from the tab name, for example
                            ' devprop_tab_status.html. The whole original query string goes to the
                            ' template, so feature and newdev reach it unchanged.
                            html = gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\devprop_tab_" & requested_tab & ".html")), querystring)
                        Else
                            html = "No Access"
                        End If
                    Catch ex As Exception
                        ' A rendering failure is shown inside the tab itself instead of being
                        ' swallowed, unlike most other branches.
                        html = "Error generating tab: " & ex.Message
                    End Try

                    ' The target key uses the posted tab name, not requested_tab. A settings
                    ' request that was redirected to the features template is therefore still
                    ' written into "settingstabhtml".
                    divToUpdate.Add(parts("tab") & "tabhtml", html)

                Else
                    Try

                        Dim tab_name As String = parts("tab")
                        If Not StringIsNullOrEmpty(tab_name) Then
                            Dim plugin_feature = ""
                            If Not Global_Utils.StringIsNullOrEmpty(parts("newdev")) Then
                                changed = True
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("feature")) Then
                                plugin_feature = parts("feature")
                            End If
                            ' Goes through the device's tab list and picks the tab whose id
                            ' matches case-insensitively and is a plugin tab but not a cynorel
                            ' plugin tab. Tabs of the latter kind are not rendered here.
                            For Each tab_item In Global_UtilsHS4.functions.device_tabs(parts("ref"), changed, plugin_feature)
                                If tab_item.id.ToLower = tab_name.ToLower AndAlso tab_item.is_plugin_tab AndAlso Not tab_item.is_cynorel_plugin_tab Then
                                    Dim hspi As ModernPluginHolder = gHSPI.GetV2PluginByID(tab_item.id)
                                    If hspi IsNot Nothing Then
                                        ' Uses the posted feature ref only when a feature was
                                        ' given and the plugin supports feature-level config.
                                        ' Otherwise the device ref d is used. That same ref is
                                        ' written into the Save button below.
                                        Dim devRef = If(plugin_feature <> "" AndAlso hspi.PluginInterface.SupportsConfigFeature, Convert.ToInt32(plugin_feature), d)
                                        Dim html As String = hspi.PluginInterface.GetJuiDeviceConfigPage(devRef)
                                        Dim config = ""
                                        Try
                                            ' The plugin returns its config page as JSON. Parsing
                                            ' or rendering errors are shown in the tab body in
                                            ' place of the form.
                                            Dim config_page = HomeSeer.Jui.Views.Page.FromJsonString(html)
                                            Dim config_html As New Text.StringBuilder(config_page.ToHtml(0))

                                            config_html.Append("<div class='modal-footer mt-3'>")
                                            config_html.AppendLine()
                                            ' The button carries the plugin id and the device ref
                                            ' as attributes, so the page's save handler knows
                                            ' which plugin and which device the form belongs to.
                                            config_html.Append(String.Format("<button type='button' class='btn btn-success jui-button-save' id='save_device_config' plugin='{0}' devref='{1}'>Save</button>", hspi.PluginId, devRef))
                                            config_html.AppendLine()
                                            config_html.Append("</div>")

                                            config = config_html.ToString()
                                        Catch ex As Exception
                                            config = "Error with device config page JSON: " & ex.Message
                                        End Try

                                        ' Each plugin tab has its own target element, keyed by the
                                        ' tab id, so several plugin tabs can coexist on one page.
                                        divToUpdate.Add("plugintabhtml_" & tab_item.id, config)
                                    End If
                                End If
                            Next
                        End If
                    Catch
                    End Try
                End If

            Case "remove_category"
                Try
                    ' This branch looks the category up by the "guid" key, while add_category uses
                    ' "id". Both resolve through GetCategoryByGUID.
                    Dim guid = parts("guid")
                    Dim child_ref = parts("childref")
                    ' A posted child ref overrides d, so the category is removed from that feature
                    ' rather than from the parent device.
                    If Not Global_Utils.StringIsNullOrEmpty(child_ref) Then
                        d = Convert.ToInt32(parts("childref"))
                    End If
                    Dim category As clsCategoryManager.category = gCategories.GetCategoryByGUID(guid)
                    If category IsNot Nothing Then
                        'remove the category from the device in both the device and the category manager
                        Try
                            gCategories.RemoveCategoryFromDevice(d, category.Name)
                        Catch
                        End Try
                    End If
                    ' The refresh is queued even when the category was not found or the removal
                    ' threw, so the page always reloads after this action.
                    pageCommands.Add("REFRESH", "TRUE")
                Catch
                End Try

            Case "add_category"
                Try
                    Dim id = parts("id")
                    Dim child_ref = parts("childref")
                    ' As in remove_category, a feature ref in childref takes priority over the
                    ' device ref. No refresh is queued for an add.
                    If Not Global_Utils.StringIsNullOrEmpty(child_ref) Then
                        d = Convert.ToInt32(parts("childref"))
                    End If
                    Dim category As clsCategoryManager.category = gCategories.GetCategoryByGUID(id)
                    If category IsNot Nothing Then
                        'add the category to the device in both the device and the category manager
                        Try
                            gCategories.AddCategoryToDevice(d, category.Name)
                        Catch
                        End Try
                    End If
                Catch
                End Try

            Case "expand_collapse"
                ' Only one pair row can be expanded at a time, because the expanded ref is a
                ' single shared field. Collapsing also clears the value/status edit selection, so
                ' a collapsed row never stays in edit mode.
                If parts("aria-expanded") IsNot Nothing Then
                    If parts("aria-expanded") = "true" Then
                        Global_UtilsHS4.functions.pair_expanded_ref = Convert.ToInt32(parts("childref"))
                    Else
                        Global_UtilsHS4.functions.pair_expanded_ref = 0
                        Global_UtilsHS4.functions.edit_pair_ref = 0
                    End If
                End If


            Case "save_range_graphic_options"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev = GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing Then
                        Dim i = Convert.ToInt32(parts("index"))
                        ' Fetches the graphic pair at the posted display index. Its range bounds
                        ' and value are then used to find the matching stored range pair below.
                        Dim pair = Global_UtilsHS4.functions.get_sgpair(pair_ref, i) 'get current range
                        Dim pairs = dev.VGPairs.GetAllPairs()
                        For Each p In pairs
                            If p.Range IsNot Nothing Then
                                'Only find the one range that matches
                                If pair.RangeMax = p.Range.RangeEnd And pair.RangeMin = p.Range.RangeStart And pair.Value = p.Value Then
                                    p.Range.RangeStatusPrefix = parts("prefix")
                                    p.Range.RangeStatusSuffix = parts("suffix")
                                    ' A missing or non-numeric decimals value throws, which ends
                                    ' the branch before the device is saved.
                                    p.Range.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                                End If
                            End If
                        Next

                        ' A checkbox is reported as set when the key is present and non-empty. An
                        ' unchecked box posts nothing, so it clears the flag.
                        If Not Global_Utils.StringIsNullOrEmpty(parts("has_addition_data")) Then
                            pair.HasAdditionalData = True
                        Else
                            pair.HasAdditionalData = False
                        End If

                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Range Options Changed")
                    End If
                Catch ex As Exception
                End Try
            Case "save_range_options"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev = GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing Then
                        Dim i = Convert.ToInt32(parts("index"))
                        ' Selects the value/status pair by its display index within the device's
                        ' pair list. The fields below are then written to that pair before the
                        ' device is saved.
                        Dim pair = Global_UtilsHS4.functions.get_vspair(pair_ref, i)

                        pair.RangeStatusPrefix = parts("prefix")
                        pair.RangeStatusSuffix = parts("suffix")
                        pair.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                        ' vsp_control_use is read as the integer value of a CAPIControlType and
                        ' sets how the pair's control is rendered.
                        pair.Render = CType(Convert.ToInt32(parts("vsp_control_use")), HomeSeerAPI.Enums.CAPIControlType)
                        If Not Global_Utils.StringIsNullOrEmpty(parts("has_addition_data")) Then
                            pair.HasAdditionalData = True
                        Else
                            pair.HasAdditionalData = False
                        End If

                        If Not Global_Utils.StringIsNullOrEmpty(parts("include_values")) Then
                            pair.IncludeValues = True
                        Else
                            pair.IncludeValues = False
                        End If

                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Range Options Changed")
                    End If
                Catch ex As Exception
                End Try
                ' The refresh is queued outside the Try, so it is sent even when parsing or saving
                ' failed.
                pageCommands.Add("REFRESH", "TRUE")

            Case "new_single_value"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    ' A new pair that serves both status and control starts at value 0 as a button
                    ' with placeholder text. It is then moved to the first free value.
                    Dim p As New VSVGPairs.VSPair(ePairStatusControl.Both)
                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                    p.Value = 0.0
                    p.Status = "Change Me"
                    p.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                    ' Steps the value up by 1 until no pair for this control/status side has it,
                    ' stopping if it passes 2000000. For example, with 0, 1 and 2 taken, the new
                    ' pair gets 3.
                    Do Until dev.VSPairs.GetPairByValue(p.Value, p.ControlStatus) Is Nothing OrElse p.Value > 2000000
                        p.Value += 1.0
                    Loop
                    Device_Code.Default_VS_Pairs_AddUpdateUtil(dev.VSPairs, p)
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Value Added")
                Catch
                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "new_range_value"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing Then
                        Dim control As New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                        ' The new range always gets the fixed target range 11000 to 11001. It is
                        ' converted to a legacy pair and stored with SetValue.
                        control.TargetRange.Min = 11000
                        control.TargetRange.Max = 11001
                        control.IsRange = True
                        Dim pair As VSVGPairs.VSPair = HomeSeerUtil.Devices.Util.Controls.ToLegacyVsPair(control)
                        dev.VSPairs.SetValue(pair)

                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device New Range Value Added")
                    End If
                Catch

                End Try
                pageCommands.Add("REFRESH", "TRUE")


            Case "new_single_graphic"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    Dim value As Double
                    If dev IsNot Nothing Then
                        ' Devices of version 4 and above get a new-style StatusGraphic converted
                        ' to a legacy pair. Older devices get a legacy VGPair directly. In both
                        ' cases the value starts at 0 and steps up by 1 until it is free.
                        If dev.Version >= 4 Then
                            'create new vgpair current version graphic pair
                            Dim sg As New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/nostatus.gif", 0, "Change Me")
                            Do Until dev.VGPairs.GetPairByValue(sg.Value) Is Nothing
                                sg.Value += 1
                            Loop
                            value = sg.Value
                            dev.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(sg))
                        Else
                            'create new vgpair legacy graphic pair
                            Dim p As New VSVGPairs.VGPair()
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Set_Value = 0.0
                            p.Graphic = "/images/HomeSeer/status/custom.gif"
                            Do Until dev.VGPairs.GetPairByValue(p.Value) Is Nothing
                                p.Set_Value = p.Value + 1.0
                            Loop
                            value = p.Value
                            Device_Code.Default_VG_Pairs_AddUpdateUtil(dev.VGPairs, p)
                        End If


                        ' Finds the display index of the newly added value in the sorted graphic
                        ' list and puts that pair into edit mode, so the page reopens with the new
                        ' row ready to edit.
                        Dim index = Global_UtilsHS4.functions.sort_vgpairs(pair_ref)
                        For Each i In index
                            If i.compare_value = value Then
                                Global_UtilsHS4.functions.edit_vgpair_ref = pair_ref
                                Global_UtilsHS4.functions.edit_pair_index = i.index
                                Exit For
                            End If
                        Next

                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Graphic Value Added")
                    End If
                Catch

                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "new_range_graphic"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing Then
                        Dim p As New HomeSeerAPI.VSVGPairs.VGPair()
                        p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                        p.RangeStart = 0.0
                        p.RangeEnd = 1.0
                        p.Graphic = "/images/HomeSeer/status/custom.gif"
                        Dim x As HomeSeerAPI.VSVGPairs.VGPair
                        ' Starts at 0 to 1 and shifts the range up by 1 while the probe value is
                        ' already taken. If the occupying pair is a range that ends above 500000,
                        ' the search stops and 0 to 100 is used instead.
                        While True
                            x = Nothing
                            x = dev.VGPairs.GetPairByValue(p.Value)
                            If x Is Nothing Then
                                Exit While
                            ElseIf x.PairType = VSVGPairs.VSVGPairType.Range And x.RangeEnd > 500000 Then
                                'just pick a range and move forward
                                p.RangeStart = 0.0
                                p.RangeEnd = 100.0
                                Exit While
                            Else
                                p.RangeStart += 1
                                p.RangeEnd += 1
                            End If
                        End While
                        ' SetValue or the add utility reports whether the range could be stored.
                        ' False produces the warning below, but the device is still saved.
                        Dim rangeAdded As Boolean
                        If dev.Version >= 4 Then
                            Dim vr = New HomeSeer.PluginSdk.Devices.ValueRange(p.RangeStart, p.RangeEnd)
                            Dim sg As New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/custom.gif", vr)
                            rangeAdded = dev.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(sg))
                        Else
                            rangeAdded = Device_Code.Default_VG_Pairs_AddUpdateUtil(dev.VGPairs, p)
                        End If

                        If Not rangeAdded Then
                            pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                        End If

                        ' This stores CInt of a Boolean comparison. VB turns False into 0 and True
                        ' into -1, so for any non-zero pair_ref the graphic edit selection is
                        ' cleared.
                        Global_UtilsHS4.functions.edit_vgpair_ref = CInt(pair_ref = 0)
                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Range Graphic Added")
                    End If
                Catch

                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "delete_vsp_pair"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim index = Convert.ToInt32(parts("index"))
                    Dim pair = Global_UtilsHS4.functions.get_vspair(pair_ref, index)
                    Dim dev As Classes.DeviceClass = Global_Utils.GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing AndAlso pair IsNot Nothing Then
                        ' Range pairs are stored under their range start and single pairs under
                        ' their value. The key passed to the Clear methods therefore depends on
                        ' the pair type.
                        If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                            Select Case pair.ControlStatus
                                Case ePairStatusControl.Both
                                    dev.VSPairs.ClearBothOnlyValue(pair.RangeStart)
                                Case ePairStatusControl.Control
                                    dev.VSPairs.ClearControlOnlyValue(pair.RangeStart)
                                Case ePairStatusControl.Status
                                    dev.VSPairs.ClearStatusOnlyValue(pair.RangeStart)

                            End Select
                        Else
                            Select Case pair.ControlStatus
                                Case ePairStatusControl.Both
                                    dev.VSPairs.ClearBothOnlyValue(pair.Value)
                                Case ePairStatusControl.Control
                                    ' For a single value, when the side-specific clear returns
                                    ' False the pair is cleared as a Both pair instead, so the
                                    ' entry is removed either way.
                                    If Not dev.VSPairs.ClearControlOnlyValue(pair.Value) Then
                                        dev.VSPairs.ClearBothOnlyValue(pair.Value)
                                    End If
                                Case ePairStatusControl.Status
                                    If Not dev.VSPairs.ClearStatusOnlyValue(pair.Value) Then
                                        dev.VSPairs.ClearBothOnlyValue(pair.Value)
                                    End If

                            End Select
                        End If
                        ' The device is saved and the change event raised even when none of the
                        ' Clear calls matched.
                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Value Pair Deleted")
                    End If
                Catch
                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "set_vsgimage"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("dlg_pair_ref"))
                    Dim index = Convert.ToInt32(parts("dlg_pair_index"))
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If dev IsNot Nothing Then

                        ' For version 4 and above, a range pair is found through its target range
                        ' minimum and a single pair through its value. The chosen graphic file
                        ' name is then appended to the status images folder.
                        If dev.Version >= 4 Then
                            Dim pair As HomeSeer.PluginSdk.Devices.StatusGraphic = Global_UtilsHS4.functions.get_sgpair(pair_ref, index)
                            Dim pPair As VSVGPairs.VGPair
                            If pair.IsRange Then
                                pPair = dev.VGPairs.GetPairByValue(pair.TargetRange.Min)
                            Else
                                pPair = dev.VGPairs.GetPairByValue(pair.Value)
                            End If
                            pPair.Graphic = "/images/HomeSeer/status/" & parts("image")
                        Else
                            Dim pair = Global_UtilsHS4.functions.get_vgpair(pair_ref, index)
                            Dim pPair As VSVGPairs.VGPair
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                pPair = dev.VGPairs.GetPairByValue(pair.RangeStart)
                            Else
                                pPair = dev.VGPairs.GetPairByValue(pair.Value)
                            End If
                            ' Only the legacy path checks for a missing stored pair before setting
                            ' the graphic. In the version 4 path a missing pair throws and is
                            ' caught without saving.
                            If pPair IsNot Nothing Then
                                pPair.Graphic = "/images/HomeSeer/status/" & parts("image")
                            End If
                        End If


                        SaveDevice(dev)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Value Image Set")

                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch
                End Try

            Case "delete_vgp_pair"
                Try
                    Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                    Dim index = Convert.ToInt32(parts("index"))

                    Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    Dim vgp_val As Double
                    Dim fnd As Boolean
                    ' Exit Try skips the save and the change event when the device is missing. The
                    ' REFRESH after End Try is still queued.
                    If dev Is Nothing Then Exit Try

                    ' Graphic statusses need to refrence the pair differently depending on the device version
                    If dev.Version >= 4 Then
                        Dim sg_pair = Global_UtilsHS4.functions.get_sgpair(pair_ref, index)
                        If sg_pair IsNot Nothing Then
                            If sg_pair.IsRange Then
                                ' New-style range graphics are identified by their minimum and
                                ' single graphics by their value. fnd records whether the indexed
                                ' pair existed at all.
                                vgp_val = sg_pair.RangeMin
                            Else
                                vgp_val = sg_pair.Value
                            End If
                            fnd = True
                        End If

                        If dev IsNot Nothing Then
                            'Try to ClearValue normally
                            If fnd AndAlso Not dev.VGPairs.ClearValue(vgp_val) Then
                                'If it failed and the target pair is a range... let's find the range pair with the same start value and TRY AGAIN
                                Dim all_pairs = dev.VGPairs.GetAllPairs()
                                ' When clearing by value fails for a range, the stored pairs are
                                ' searched for a range with the same start. Only the first match
                                ' is cleared.
                                For Each p In all_pairs
                                    If p.Range IsNot Nothing AndAlso p.Range.RangeStart = vgp_val Then
                                        dev.VGPairs.ClearValue(p.RangeStart)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Else
                        Dim pair = Global_UtilsHS4.functions.get_vgpair(pair_ref, index)
                        If pair IsNot Nothing Then
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                vgp_val = pair.RangeStart
                            Else
                                vgp_val = pair.Value
                            End If
                            fnd = True
                        End If

                        If dev IsNot Nothing Then
                            If fnd Then
                                ' The legacy path makes one ClearValue attempt, keyed by range
                                ' start or value.
                                dev.VGPairs.ClearValue(vgp_val)
                            End If
                        End If
                    End If
                    SaveDevice(dev)
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Status Graphic Deleted")

                Catch

                End Try
                pageCommands.Add("REFRESH", "TRUE")


            Case "edit_vgp_cancel"
                Try
                    Global_UtilsHS4.functions.edit_vgpair_ref = 0

                    pageCommands.Add("REFRESH", "TRUE")

                Catch
                End Try

            Case "edit_vgpair"
                Try
                    ' When no graphic pair is being edited, this first post only records the ref
                    ' and index, and the refresh then shows that row in edit mode. The save
                    ' happens on the next post for the same ref.
                    If Global_UtilsHS4.functions.edit_vgpair_ref = 0 Then
                        Global_UtilsHS4.functions.edit_pair_index = CInt(parts("index"))
                        Global_UtilsHS4.functions.edit_vgpair_ref = CInt(parts("pair_ref"))
                    Else

                        Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                        ' A post for a different device ref moves the edit selection to that pair
                        ' and navigates to its properties page without saving anything.
                        If pair_ref <> Global_UtilsHS4.functions.edit_vgpair_ref Then
                            Global_UtilsHS4.functions.edit_pair_index = CInt(parts("index"))
                            Global_UtilsHS4.functions.edit_vgpair_ref = CInt(parts("pair_ref"))
                            pageCommands.Add("newpage", "devices.html?ref=" & d.ToString & "&subpage=devprop")
                            Exit Sub
                        End If

                        ' The selection is cleared before the save, so the row leaves edit mode
                        ' even if the save below throws.
                        Global_UtilsHS4.functions.edit_vgpair_ref = 0

                        Dim index = Convert.ToInt32(parts("index"))

                        Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                        If dev IsNot Nothing Then
                            If dev.Version >= 4 Then
                                Dim sg_pair = Global_UtilsHS4.functions.get_sgpair(pair_ref, index)
                                If sg_pair IsNot Nothing Then
                                    ' The original range minimum and value are kept before the
                                    ' posted fields overwrite them, because the old stored entry
                                    ' has to be found and cleared under its original key.
                                    Dim initial_range_min = sg_pair.RangeMin
                                    Dim initial_value = sg_pair.Value
                                    If Not Global_Utils.StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                        sg_pair.RangeMax = Convert.ToDouble(parts("vsg_range_max"))
                                    End If
                                    If Not Global_Utils.StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                        sg_pair.RangeMin = Convert.ToDouble(parts("vsg_range_min"))
                                    End If
                                    If Not parts("vsg_label") Is Nothing Then
                                        sg_pair.Label = parts("vsg_label")
                                    End If

                                    Dim pairs As VSVGPairs.VGPair() = dev.VGPairs.GetAllPairs()
                                    For Each p In pairs
                                        ' Clears the old single entry by its original value, or
                                        ' the first range whose start equals the original minimum.
                                        ' The edited pair is then stored again under its new key
                                        ' by SetValue.
                                        If p.PairType = VSVGPairs.VSVGPairType.SingleValue And Not sg_pair.IsRange Then
                                            If p.Value = initial_value Then
                                                dev.VGPairs.ClearValue(initial_value)
                                            End If
                                        Else
                                            If sg_pair.IsRange AndAlso p.Range IsNot Nothing AndAlso p.Range.RangeStart = initial_range_min Then
                                                dev.VGPairs.ClearValue(initial_range_min)
                                                Exit For
                                            End If
                                        End If

                                    Next
                                    ' vsg_value is always converted, unlike the optional range
                                    ' fields. A missing value throws, and the exception is logged
                                    ' after the old entry may already have been cleared.
                                    sg_pair.Value = Convert.ToDouble(parts("vsg_value"))

                                    dev.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(sg_pair))

                                End If
                            Else
                                Dim pair = Global_UtilsHS4.functions.get_vgpair(pair_ref, index)
                                Dim pPair As VSVGPairs.VGPair
                                If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                    pPair = dev.VGPairs.GetPairByValue(pair.RangeStart)
                                Else
                                    pPair = dev.VGPairs.GetPairByValue(pair.Value)
                                End If

                                If Not Global_Utils.StringIsNullOrEmpty(parts("vsg_value")) Then
                                    ' In the legacy path, each key change clears the entry under
                                    ' the old key before changing the field, and SetValue then
                                    ' re-adds it. Otherwise the old and new keys could both exist.
                                    dev.VGPairs.ClearValue(pPair.Value)
                                    pPair.Set_Value = Convert.ToDouble(parts("vsg_value"))
                                    dev.VGPairs.SetValue(pPair)
                                End If
                                If Not Global_Utils.StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                    dev.VGPairs.ClearValue(pPair.RangeStart)
                                    pPair.RangeStart = Convert.ToDouble(parts("vsg_range_min"))
                                    dev.VGPairs.SetValue(pPair)
                                End If
                                If Not Global_Utils.StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                    pPair.RangeEnd = Convert.ToDouble(parts("vsg_range_max"))
                                End If
                            End If
                            SaveDevice(dev)
                            SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Status Graphic Changed")
                        End If

                    End If
                Catch ex As Exception
                    Console.WriteLine("Error saving VG pair: " & ex.Message)
                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "edit_cancel"
                Try
                    Global_UtilsHS4.functions.edit_pair_ref = 0

                    pageCommands.Add("REFRESH", "TRUE")

                Catch
                End Try

            Case "edit_pair"
                Try
                    ' Works like edit_vgpair: the first post selects the pair, a post for another
                    ' device switches the selection and navigates, and a post for the same device
                    ' saves.
                    If Global_UtilsHS4.functions.edit_pair_ref = 0 Then
                        Global_UtilsHS4.functions.edit_pair_index = CInt(parts("index"))
                        Global_UtilsHS4.functions.edit_pair_ref = CInt(parts("pair_ref"))
                    Else

                        Dim pair_ref = Convert.ToInt32(parts("pair_ref"))
                        If pair_ref <> Global_UtilsHS4.functions.edit_pair_ref Then
                            Global_UtilsHS4.functions.edit_pair_index = CInt(parts("index"))
                            Global_UtilsHS4.functions.edit_pair_ref = CInt(parts("pair_ref"))
                            pageCommands.Add("newpage", "devices.html?ref=" & d.ToString & "&subpage=devprop")
                            Exit Sub
                        End If

                        Global_UtilsHS4.functions.edit_pair_ref = 0

                        Dim index = Convert.ToInt32(parts("index"))

                        Dim dev As Classes.DeviceClass = GetDeviceByRef(pair_ref)
                        If dev IsNot Nothing Then
                            Dim pair = Global_UtilsHS4.functions.get_vspair(pair_ref, index)

                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_value")) Then
                                Dim vsp_pairs() As VSVGPairs.VSPair = dev.VSPairs.GetAllPairs()
                                Dim new_value As Double = Convert.ToDouble(parts("vsp_value"))
                                For Each vsp As VSVGPairs.VSPair In vsp_pairs
                                    ' Refuses a value already held by another pair, while allowing
                                    ' the pair to keep its own value. For example, with pairs 0, 1
                                    ' and 2, editing pair 1 to 2 is refused but editing it to 1 is
                                    ' allowed.
                                    If vsp.Value = new_value AndAlso pair.Value <> new_value Then
                                        'Trying to save value that matches existing pair already. Abort
                                        pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                        pageCommands.Add("newpage", "default?dvref=" & dev.HSRef.ToString())
                                        Exit Sub
                                    End If
                                Next
                                ' The entry is removed under its old value before the value
                                ' changes. The final SetValue below stores it again under the new
                                ' one.
                                dev.VSPairs.ClearValue(pair.Value)
                                pair.Value = new_value
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_status")) Then
                                pair.Status = parts("vsp_status")
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_control_use")) Then
                                ' Each layout and usage field is applied only when posted and
                                ' non-empty, so fields the form leaves out keep their current
                                ' settings.
                                pair.ControlUse = CType(CInt(parts("vsp_control_use")), HomeSeerAPI.ePairControlUse)
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_row")) Then
                                pair.Render_Location.Row = CInt(parts("vsp_row"))
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_column")) Then
                                pair.Render_Location.Column = CInt(parts("vsp_column"))
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_column_span")) Then
                                pair.Render_Location.ColumnSpan = CInt(parts("vsp_column_span"))
                            End If
                            ' Important - only do vsp_control_status if version is lower than 4
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_control_status")) AndAlso Not (dev.Version >= 4) Then
                                dev.VSPairs.ChangePairStatusControl(pair, CType(CInt(parts("vsp_control_status")), HomeSeerAPI.ePairStatusControl))
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_range_start")) Then
                                ' A new range start needs the old entry cleared and re-added,
                                ' because ranges are keyed by their start. Changing only the range
                                ' end does not change the key.
                                dev.VSPairs.ClearValue(pair.RangeStart)
                                pair.RangeStart = Convert.ToDouble(parts("vsp_range_start"))
                                dev.VSPairs.SetValue(pair)
                            End If
                            If Not Global_Utils.StringIsNullOrEmpty(parts("vsp_range_end")) Then
                                pair.RangeEnd = Convert.ToDouble(parts("vsp_range_end"))
                            End If
                            ' Stores the pair after all edits, so status, layout and range end
                            ' changes are kept even when the key did not change.
                            dev.VSPairs.SetValue(pair)

                            SaveDevice(dev)
                            SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, pair_ref, Classes.Delete_Add_Change.Change, "Device Value Status Changed")
                        End If
                    End If
                Catch ex As Exception
                    Console.WriteLine("Error in DevpropPost edit_pair: " & ex.Message)
                End Try
                pageCommands.Add("REFRESH", "TRUE")

            Case "edit_notes"
                Try
                    ' Only a non-empty note is written, so this action cannot clear a note to
                    ' blank.
                    If Not Global_Utils.StringIsNullOrEmpty(parts("device_note")) Then
                        Dim dev As Classes.DeviceClass
                        ' A feature ref in childrefnote takes priority over the device ref d.
                        If Not Global_Utils.StringIsNullOrEmpty(parts("childrefnote")) Then
                            dev = GetDeviceByRef(Convert.ToInt32(parts("childrefnote")))
                        Else
                            dev = GetDeviceByRef(d)
                        End If
                        If dev IsNot Nothing Then
                            dev.HSUserNote = parts("device_note")
                        End If
                    End If
                Catch
                End Try

            Case "update_note_text" 'just return the usernote of the device
                Try
                    ' Reads the stored note for refid and returns it as the raw response body
                    ' instead of as page commands.
                    Dim usernote = Global_UtilsHS4.functions.device_prop(parts("refid"), "usernote")
                    RawData = usernote
                Catch
                End Try

            Case "save_device_properties"
                Dim dev As Classes.DeviceClass
                Dim changed_device As Boolean = False
                ' A posted child ref means a feature is being edited. That choice also decides
                ' where the page navigates after the save.
                If Not Global_Utils.StringIsNullOrEmpty(parts("childref")) Then
                    dev = GetDeviceByRef(Convert.ToInt32(parts("childref")))
                    changed_device = True
                Else
                    dev = GetDeviceByRef(d)
                End If
                If dev IsNot Nothing Then
                    ' The ?. keeps absent fields as Nothing, and those are left unchanged. A field
                    ' that is present but blank trims to "" and is written.
                    Dim name As String = parts("name")?.Trim()
                    Dim location As String = parts("location")?.Trim()
                    Dim location2 As String = parts("location2")?.Trim()
                    Dim voice_command As String = parts("voice_command")?.Trim()
                    Dim usernote As String = parts("usernote")?.Trim()
                    Dim device_type_string As String = parts("device_type_string")?.Trim()
                    Dim from_tab = parts("fromtab")

                    If device_type_string IsNot Nothing Then
                        If device_type_string <> dev.HSDevice_Type_String Then
                            dev.HSDevice_Type_String = device_type_string
                        End If
                    End If
                    If name IsNot Nothing Then
                        If name <> dev.HSName Then
                            dev.HSName = name
                        End If
                    End If

                    'Getting previous values of location and locatoin2 (used for storing current locations prior to changing)
                    Dim dev_prev_loc As String = dev.HSLocation
                    ' The locations are captured before they are overwritten, so the features
                    ' below can be compared against the parent's old values.
                    Dim dev_prev_loc2 As String = dev.HSLocation2

                    If location IsNot Nothing Then
                        If location <> dev.HSLocation Then
                            dev.HSLocation = location
                        End If
                    End If

                    If location2 IsNot Nothing Then
                        If location2 <> dev.HSLocation2 Then
                            dev.HSLocation2 = location2
                        End If
                    End If

                    ' Features follow the parent's new location only when they still shared its
                    ' old one. For example, if the parent moves from "Kitchen" to "Garage", a
                    ' feature in "Kitchen" moves too and a feature in "Attic" stays.
                    If (dev.HSRelationship = Enums.eRelationship.Feature_Parent AndAlso dev.HSAssociatedDevices IsNot Nothing) Then
                        If (dev.HSAssociatedDevices.Count > 0) Then
                            For Each d_ref As Integer In dev.HSAssociatedDevices
                                Dim feature = GetDeviceByRef(d_ref)
                                If (feature IsNot Nothing) Then
                                    If (location IsNot Nothing AndAlso feature.HSLocation = dev_prev_loc AndAlso feature.HSLocation <> location) Then
                                        feature.HSLocation = location
                                    End If
                                    If (location2 IsNot Nothing AndAlso feature.HSLocation2 = dev_prev_loc2 AndAlso feature.HSLocation2 <> location2) Then
                                        feature.HSLocation2 = location2
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If voice_command IsNot Nothing Then
                        If voice_command <> dev.HSVoiceCommand Then
                            dev.HSVoiceCommand = voice_command
                        End If
                    End If

                    If usernote IsNot Nothing Then
                        If usernote <> dev.HSUserNote Then
                            dev.HSUserNote = usernote
                        End If
                    End If

                    ' Each call is given one power-of-two mask, for example 512 = 2^9, together
                    ' with the posted form data. The same eleven masks are passed on every save.
                    SetClearDvMisc(dev, 512, parts)
                    SetClearDvMisc(dev, 1024, parts)
                    SetClearDvMisc(dev, 8388608, parts)
                    SetClearDvMisc(dev, 4194304, parts)
                    SetClearDvMisc(dev, 8192, parts)
                    SetClearDvMisc(dev, 2097152, parts)
                    SetClearDvMisc(dev, 32, parts)
                    SetClearDvMisc(dev, 128, parts)
                    SetClearDvMisc(dev, 1048576, parts)
                    SetClearDvMisc(dev, 4096, parts)
                    SetClearDvMisc(dev, 8, parts)

                    ' User access
                    Dim selected_user_roles_list As New ArrayList
                    For i = 0 To parts.Count - 1
                        Dim key = parts.GetKey(i)
                        If key IsNot Nothing Then
                            Dim val = parts(key)
                            If Not Global_Utils.StringIsNullOrEmpty(val) Then
                                'NOTE: remember username can contain spaces, so trim values not keys 
                                val = val.Trim()
                                ' Every non-empty key of the form "user_<name>" adds <name>. The
                                ' five-character prefix is cut off but the key is not trimmed, so
                                ' names containing spaces survive.
                                If key.StartsWith("user_") Then
                                    selected_user_roles_list.Add(key.Substring(5))
                                End If
                                ' passing "Any" covers when all boxes are checked otherwise. This also covers for future "*" value sent by plugins
                                ' Once "Any" is detected in the list of users to insert, treat as special case
                                If selected_user_roles_list.Contains("Any") Then
                                    selected_user_roles_list.Clear()
                                    selected_user_roles_list.Add("Any")
                                End If
                            End If
                        End If
                    Next
                    ' Names are joined with "|", so user_a and user_b give "a|b". An empty result
                    ' leaves the stored access unchanged, so the list can never be saved as empty.
                    Dim user_access_string = String.Join("|", selected_user_roles_list.ToArray)
                    ' Only allow changes for valid settings
                    If user_access_string <> "" Then
                        If dev.HSUserAccess <> user_access_string Then
                            dev.HSUserAccess = user_access_string
                            SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dev.HSRef, Classes.Delete_Add_Change.Change, "User Access List Modified")
                        End If
                    End If


                    If Not Global_Utils.StringIsNullOrEmpty(parts("select_linked_device")) Then
                        Dim linked_device_ref As Integer
                        Try
                            linked_device_ref = Convert.ToInt32(parts("select_linked_device"))

                            ' -1 unlinks the device, setting the link to 0. A positive ref links
                            ' it. 0 and other negative values change nothing, and a non-numeric
                            ' value is ignored by the Catch.
                            If linked_device_ref = -1 Then
                                If dev.HSLinkedDevice <> 0 Then
                                    dev.HSLinkedDevice = 0
                                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dev.HSRef, Classes.Delete_Add_Change.Change, "Linked Device Removed")
                                End If
                            ElseIf linked_device_ref > 0 AndAlso dev.HSLinkedDevice <> linked_device_ref Then
                                dev.HSLinkedDevice = linked_device_ref
                                SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dev.HSRef, Classes.Delete_Add_Change.Change, "Linked Device Added")
                            End If
                        Catch
                        End Try
                    End If

                    ' remove categories
                    gCategories.RemoveAllCategoriesFromDevice(dev.HSRef)

                    ' update any category checkbox boxes on the device properties page
                    For j = 0 To parts.Count - 1
                        Dim key = parts.GetKey(j)
                        If key IsNot Nothing Then
                            Dim val = parts(key)
                            If Not Global_Utils.StringIsNullOrEmpty(val) Then
                                val = val.Trim()
                                If key.StartsWith("category_") Then
                                    ' The category name comes from the checkbox value, not from
                                    ' the key. Since all categories were removed just before, the
                                    ' device ends up with exactly the checked set.
                                    gCategories.AddCategoryToDevice(dev.HSRef, val)
                                End If
                            End If
                        End If
                    Next
                    SaveDevice(dev)

                End If


                ' Saving a top-level device always returns to the device list. Saving a feature
                ' opened from the features list returns to its parent's features tab.
                If Not changed_device Then
                    pageCommands.Add("newpage", "devices.html")
                Else
                    Try
                        If parts("fromtab") IsNot Nothing AndAlso parts("fromtab") = "featureslist" Then
                            If dev.HSRelationship = Enums.eRelationship.Feature_Parent Then
                                pageCommands.Add("newpage", "devices.html?ref=" & dev.HSRef.ToString() & "&subpage=devprop&tab=features")
                            Else
                                ' For a feature, the first associated device is used as the parent
                                ' ref in the return URL.
                                pageCommands.Add("newpage", "devices.html?ref=" & dev.HSAssociatedDevices(0).ToString() & "&subpage=devprop&tab=features")
                            End If
                        Else
                            pageCommands.Add("newpage", "devices.html")
                        End If
                    Catch
                        'No action at this stage
                    End Try
                End If

            Case "cancel"
                pageCommands.Add("newpage", "devices.html")

            Case "delete"
                Try
                    ' The device is looked up first, and DeleteDevice runs only when it exists.
                    ' The list rebuild and navigation below run either way.
                    Dim dev As Classes.DeviceClass = GetDeviceByRef(d)

                    If dev IsNot Nothing Then
                        hsiface.DeleteDevice(Convert.ToInt32(d))
                    End If

                    ' Create a fresh group of devices later used for other pages.
                    Global_UtilsHS4.functions.devices(Global_UtilsHS4.functions.sort_mode_current, True)

                    pageCommands.Add("newpage", "devices.html")

                    SaveDevice(dev)
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, d, Classes.Delete_Add_Change.Delete, "Device Device")

                Catch

                End Try

            Case "delete_child"
                ' delete feature from a device
                Try
                    ' The child's first associated device is taken as its parent. The parent's
                    ' associated count then decides whether the feature may be deleted.
                    Dim childrefdev As Classes.DeviceClass = GetDeviceByRef(CInt(parts("childref")))
                    Dim devcount = GetDeviceByRef(childrefdev.HSAssociatedDevices(0))
                    ' A parent with exactly one associated feature is refused, so a device always
                    ' keeps at least one feature.
                    If (devcount.HSAssociatedDevices.Count = 1) Then
                        pageCommands.Add("popwarningmessage", "Cannot delete the last feature!")
                    Else
                        If childrefdev IsNot Nothing Then
                            If parts("fromtab") IsNot Nothing AndAlso parts("fromtab") = "featureslist" Then
                                ' The navigation command is queued before the delete. If
                                ' DeleteDevice then throws, the page still navigates, because the
                                ' Catch only swallows the error.
                                pageCommands.Add("newpage", "devices.html?ref=" & childrefdev.HSAssociatedDevices(0).ToString() & "&subpage=devprop&tab=features")
                            Else
                                pageCommands.Add("newpage", "devices.html")
                            End If
                            hsiface.DeleteDevice(Convert.ToInt32(parts("childref")))

                            ' Create a fresh group of devices later used for other pages.
                            Global_UtilsHS4.functions.devices(Global_UtilsHS4.functions.sort_mode_current, True)
                        End If
                    End If
                Catch

                End Try



        End Select

    End Sub

#End Region

End Class
