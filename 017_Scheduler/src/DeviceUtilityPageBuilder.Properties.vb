' Builds the HTML page for adding or modifying a device. DeviceProperties either creates,
' registers and saves a new device record (when the reference is 0) or looks one up in the shared
' device list. It then emits a title, the menu bar and a jQuery tab set. The built-in tabs come
' from DeviceConfig, DeviceInfo and StatusGraphicsContent unless only plugin tabs are requested.
' Each plugin that returns HTML gets its own tab, wrapped by BuildPluginDeviceTab in a form that
' posts back with action=pluginpost.
Imports System.Text
Imports HomeSeerAPI

Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    Friend Function DeviceProperties(ByVal devref As Integer, ByVal user As String, ByVal userRights As Integer, _
    ByVal tabToDisplay As String, ByVal justplugins As Boolean, ByVal newdevice As Boolean, plugname As String) As String
        Dim stb As New Text.StringBuilder
        Dim devc As Scheduler.Classes.DeviceClass = Nothing
        Dim AddingDevice As Boolean
        ' True when either the guest or the normal-user check passes; such users get only a title,
        ' menu bar and refusal message.
        Dim accessDenied As Boolean = CheckUserAccess(USER_GUEST) Or CheckUserAccess(USER_NORMAL)

        If user = "" Then user = "Unknown"
        ' Spaces become underscores so the requested tab name matches DIV IDs, which are built the
        ' same way for plugin tabs.
        tabToDisplay = tabToDisplay.Replace(" ", "_")

        ' A reference of 0 means a device is being added; any other value is looked up in the
        ' device list.
        If devref = 0 Then  'new device 
            AddingDevice = True
        End If

        ' Checked before the device is created, so a refused user never causes a new record to be
        ' added and saved.
        If AddingDevice AndAlso accessDenied Then
            stb.Append(PageTitle("", "Add Device", user, "", "", False, False, False, False, False, "logotable", Me))
            stb.Append(AddMenuBar())
            stb.Append("<b>You do not have access to this page</b>")
            DeviceProperties = stb.ToString
            Exit Function
        End If

        If AddingDevice Then

            devc = New Scheduler.Classes.DeviceClass
            ' The list key is "K" plus this reference, e.g. ref 123 gives "K123", the same form
            ' the lookup for existing devices uses.
            devc.HSRef = GenDevRef()
            devc.HSDevice_Type_String = ""
            devc.HSLocation2 = "Unknown"
            devc.HSLocation = "Unknown"

            ' The pair lists are emptied before Default_VSVG_Pairs fills them, so a new device
            ' starts with only the default pairs.
            devc.VSPairs.ClearAll()
            devc.VGPairs.ClearAll()

            'setup some basic properties
            Device_Code.Default_VSVG_Pairs(devc)

            devc.HSName = "New Device"

            devc.MISC_Set(Nothing, Enums.dvMISC.SHOW_VALUES)

            ' The shared device list is only changed while holding its SyncRoot.
            SyncLock Global_Lists.DeviceListSync.SyncRoot

                Global_Lists.DeviceListSync.Add("K" & devc.HSRef.ToString, devc)

            End SyncLock

            gTimeLastDeviceAdded = DateTime.Now

            Global_Utils.SaveDevice(devc)

            'This sets the focus to the first field on the page (the name)
            Dim s As New Text.StringBuilder
            ' Once the window has loaded, this script clicks the name field.
            s.Append("<script type='text/javascript' language='javascript'>" & vbCrLf)
            s.Append("$(window).load(function(){ " & vbCrLf)
            s.Append(" $('#devname_ID598385').click();" & vbCrLf)
            s.Append("});" & vbCrLf)
            s.Append("</script>" & vbCrLf)
            AddScript(s.ToString)

        Else
            Try
                ' A missing key, or any other exception in this block, sends the request to the
                ' error page below.
                devc = Global_Lists.DeviceListSync("K" & devref.ToString)
                Dim clone As New Scheduler.Classes.DeviceClass

                CopyDeviceClass(clone, devc)
            Catch ex As Exception
                ' The error page has only a title and message, with no menu bar or tabs.
                stb.Append(PageTitle("", "Error", user, "", "", False, False, False, False, False, "logotable", Me))


                stb.Append("<p>")
                stb.Append("<b>" & RM.GS("Device_not_found") & "</b><br><br>")
                stb.Append("</p>")

                Return stb.ToString
            End Try
        End If

        If AddingDevice Then
            stb.Append(PageTitle("", "Add Device", user, "", "", False, False, False, False, False, "logotable", Me))
        Else
            ' Empty strings replace null location and name fields before DeviceName uses the
            ' device to build the title.
            If devc.HSLocation Is Nothing Then devc.HSLocation = ""
            If devc.HSLocation2 Is Nothing Then devc.HSLocation2 = ""
            If devc.HSName Is Nothing Then devc.HSName = ""
            stb.Append(PageTitle("", "Modify " & DeviceName(devc, False), user, "", "", False, False, False, False, False, "logotable", Me))
        End If

        'do the menubar which has all the icons on it
        stb.Append(AddMenuBar())

        ' For existing devices the refusal comes after the menu bar, so the page still has its
        ' normal title and icons.
        If accessDenied Then
            stb.Append("<b>You do not have access to this page</b>")
            DeviceProperties = stb.ToString
            Exit Function
        End If

        'refresh interval of 2 seconds, timer starts disabled
        RefreshIntervalMilliSeconds = 2000
        TimerStartsDisabled = True


        stb.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", Scheduler.Classes.HTML_TableAlign.NONE, -1, -1))
        stb.Append(HTML_StartRow("", "", Scheduler.Classes.HTML_Align.NONE, "", Scheduler.Classes.HTML_VertAlign.NONE))
        stb.Append(HTML_StartCell("", 1, Scheduler.Classes.HTML_Align.NONE, False, 0, "", Scheduler.Classes.HTML_VertAlign.NONE, 0, ""))

        'tabs
        Dim DeviceTabs As New clsJQuery.jqTabs("devtabs", PAGE_NAME)

        ' When only plugin tabs are wanted, the built-in tabs are skipped and no default tab is
        ' set.
        If justplugins = False Then

            DeviceTabs.defaultTab = tabToDisplay

            'Config
            Dim aTab As New clsJQuery.Tab
            aTab.tabTitle = "Configuration"
            aTab.tabDIVID = "Configuration"
            aTab.tabContent = DeviceConfig(devc, AddingDevice, user)
            DeviceTabs.tabs.Add(aTab)


            'Details
            aTab = New clsJQuery.Tab
            aTab.tabTitle = "Advanced"
            aTab.tabDIVID = "Device_InformationID"
            aTab.tabContent = DeviceInfo(devc)
            DeviceTabs.tabs.Add(aTab)

            'Status Graphics tab
            aTab = New clsJQuery.Tab
            aTab.tabTitle = "Status Graphics"
            aTab.tabDIVID = "StatusGraphicsID"
            aTab.tabContent = StatusGraphicsContent(devc)

            DeviceTabs.tabs.Add(aTab)

        End If

        Dim objectTabHtml As String = ""

        ' This is set after the built-in tabs are built, so newdevice only makes the plugins treat
        ' the device as being added.
        If newdevice Then AddingDevice = True

        'now ask any plugins for tab objects
        If Not gHSPI.IOobjs Is Nothing Then
            For i As Integer = 0 To gHSPI.IOobjs.Count - 1
                Dim pio As AbstractPluginHolder = gHSPI.IOobjs.Values.Item(i)
                If Not pio Is Nothing Then
                    ' With justplugins, only the plugin whose Name equals plugname is asked for a
                    ' tab.
                    If justplugins AndAlso pio.Name <> plugname Then Continue For

                    ' An empty string means the plugin has no tab. Each non-empty result registers
                    ' an ajax post handler carrying this ref, plugin and instance.
                    objectTabHtml = gHSPI.GetPlugConfigDevice(pio.PluginName, pio.InstanceName, devc, user, userRights, AddingDevice)
                    If objectTabHtml <> "" Then
                        stb.Append(AddAjaxHandlerPost("action=pluginpost&ref=" & devc.HSRef.ToString & "&plugin=" & pio.PluginName & "&instance=" & pio.InstanceName, PAGE_NAME))

                        Dim aTab As New clsJQuery.Tab
                        aTab.tabTitle = pio.PluginName
                        ' For example, plugin "My Plug" with instance "A" gives the title "My
                        ' Plug-A" and the DIV ID "My_PlugA", with no separator in the ID.
                        If pio.InstanceName <> "" Then
                            aTab.tabTitle += "-" & pio.InstanceName
                        End If
                        aTab.tabDIVID = pio.PluginName.Replace(" ", "_")
                        If pio.InstanceName <> "" Then
                            aTab.tabDIVID &= pio.InstanceName.Replace(" ", "_")
                        End If

                        aTab.tabContent = BuildPluginDeviceTab(objectTabHtml, devc.HSRef, pio.PluginName, pio.InstanceName)


                        DeviceTabs.tabs.Add(aTab)
                    End If
                End If
            Next
        End If

        ' These closing tags end the cell, row and table opened before the tabs.
        stb.Append(DeviceTabs.Build())

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf)

        DeviceProperties = stb.ToString
    End Function

    ''' <summary>
    ''' The hidden ref, plugin, instance and action fields repeat the parameters of the ajax handler
    ''' registered in DeviceProperties, so a post from the tab identifies its device and plugin.
    ''' </summary>
    Private Function BuildPluginDeviceTab(ByVal tabhtml As String, ByVal ref As Integer, ByVal pluginName As String _
    , ByVal pluginInstance As String) As String

        ' A null plugin name returns plain error text with no form. A null instance becomes empty,
        ' and null HTML is replaced by an error message, so a form is still produced.
        If pluginName Is Nothing Then Return "Error, plugin Name is nothing"
        If pluginInstance Is Nothing Then pluginInstance = ""
        If tabhtml Is Nothing Then tabhtml = "Error on " & pluginName
        Dim sb As New StringBuilder

        ' Spaces become underscores in both names, e.g. "My Plug" with instance "A" gives
        ' "Form_My_Plug_A" as the first argument and "My_Plug_A" as the second.
        sb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("Form_" & pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), pluginName.Replace(" ", "_") & "_" & pluginInstance.Replace(" ", "_"), "Post", ""))
        sb.Append("<input name='ref' value='" & ref.ToString & "' type='hidden'>")
        sb.Append("<input name='plugin' value='" & pluginName & "' type='hidden'>")
        sb.Append("<input name='instance' value='" & pluginInstance & "' type='hidden'>")
        sb.Append("<input name='action' value='pluginpost' type='hidden'>")
        sb.Append(tabhtml)
        sb.Append("</form>" & vbCrLf)
        Return sb.ToString
    End Function


End Class
