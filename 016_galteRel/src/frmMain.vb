' Shows everything about one device (value, status pairs, CAPI controls, relationships and flags)
' in a window, and turns each shown item into a script snippet on the clipboard. Startup runs from
' a one-shot timer after Load: a modal connect form runs first, then the saved window position and
' settings are restored and the device grid is filled from G.colDevices. A device reference given
' on the command line is then selected. The three location and name combo boxes cascade through
' their SelectedIndexChanged handlers, so selecting a value in order ends in DisplayDeviceInfo
' redrawing the panel. Each copy icon fills ClipName (keyed by device name) and ClipDevRef (keyed
' by device reference), and UpdateClipboard picks one by the UseDevRef setting.
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports System.Net.Dns
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeerAPI.DeviceTypeInfo_m
Imports System.IO.File
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.VSVGPairs
Imports System.Reflection

Public Class frmMain

    ''' <summary>
    ''' Declared WithEvents so client_Disconnected receives its Disconnected event. OpenHsConnection
    ''' assigns it, and the failure, close and disconnect paths dispose it and set it to Nothing.
    ''' </summary>
    Public WithEvents client As IScsServiceClient(Of IHSApplication)

#Region "Globals"
    Dim MaxWidth As Integer = 600
    ''' <summary>
    ''' Name-keyed snippet, with "@@" where the object name goes. Every click handler sets both this
    ''' and ClipDevRef before calling UpdateClipboard. Switching the radio buttons copies the last
    ''' built pair again in the other form.
    ''' </summary>
    Dim ClipName As String = " "
    ''' <summary>
    ''' Reference-keyed twin of ClipName. It holds numbers rather than quoted names; for picDevRef
    ''' it is only the bare reference digits.
    ''' </summary>
    Dim ClipDevRef As String = " "
    ''' <summary>
    ''' Device chosen from a "Display" cell in the relationships grid.
    ''' grdRelationships_CellContentClick sets it, and tmrChangeDevice_Tick reads it on the next
    ''' tick.
    ''' </summary>
    Dim ChangeToDevice As DeviceClass

    ''' <summary>
    ''' The helper forms are created once in tmrStartup_Tick, given a MainForm back reference and
    ''' hidden. They are shown again each time they are needed, so combo contents such as cboValues
    ''' are cleared and refilled before every use.
    ''' </summary>
    Dim SearchForm As frmSearch
    Dim DevicesForm As frmDevicesGrid
    Dim SelectValueform As frmSelectValue

    Dim MiscFieldsform As frmMiscFields
#End Region

#Region "Startup & Initialization"
    ''' <summary>
    ''' Keeps Load short: it hides the window, checks for a second copy and leaves the connection
    ''' and the UI setup to tmrStartup_Tick.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Hide()

        Dim cp = Process.GetCurrentProcess
        Dim pn = System.IO.Path.GetFileNameWithoutExtension(cp.MainModule.ModuleName)
        ' GetProcessesByName counts processes whose name matches this executable's, this one
        ' included, so a count above one means another copy is already running. Application.Exit
        ' then raises FormClosing with ApplicationExitCall, which ends the process in
        ' frmMain_FormClosing.
        If Process.GetProcessesByName(pn).Length > 1 Then
            Application.Exit()
        End If

        ' While this flag is True, frmMain_Move does not save positions, so moves made while the
        ' form is placed at startup are not written to the settings.
        G.ProgramStartingUp = True

        Me.tmrStartup.Start()
    End Sub

    ''' <summary>
    ''' Runs the real startup once. The timer is stopped first so a slow connect dialog cannot let a
    ''' second tick re-enter this handler.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        Dim docpath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Dim myPath = My.Application.Info.DirectoryPath

        tmrStartup.Stop()
        Me.Hide()

        ' After an upgrade the per-version settings store starts empty with UpgradeSettings True.
        ' Upgrade copies the previous values in, and clearing and saving the flag makes the copy
        ' happen only once per new version.
        If My.Settings.UpgradeSettings Then
            My.Settings.Upgrade()
            My.Settings.UpgradeSettings = False
            My.Settings.Save()
            Log("New Version Detected.  Settings copied from prior version.")
        End If

        G.DebugFile = Application.UserAppDataPath & "\galteRelDEBUG.txt"
        ' StreamWriter with only a path overwrites the file, so each run starts a fresh debug log.
        ' The writer stays open until CloseHsConnection closes it in its Finally block.
        G.DebugWriter = New System.IO.StreamWriter(G.DebugFile)
        Log("galteRel started")
        ' Rewrites a small text file in the user's Documents folder at every start, holding the
        ' full path of the running executable.
        System.IO.File.WriteAllText(docpath & "\galteRelLocation.txt", myPath & "\galteRel.exe")

        G.mf = Me

        ' The connect dialog is modal, so the lines below run only after it closes. G.HsConnected
        ' is then tested, and End stops the process at once when no connection was made.
        Dim cf As New frmConnect
        cf.ShowDialog()
        cf.Close()
        If G.HsConnected = False Then
            End
        End If

        ' Saved coordinates below zero are clamped, so a FormTop of -8 becomes 0. This keeps the
        ' window's top-left corner from sitting off the screen.
        If My.Settings.FormTop < 0 Then
            Me.Top = 0
        Else
            Me.Top = My.Settings.FormTop
        End If
        If My.Settings.FormLeft < 0 Then
            Me.Left = 0
        Else
            Me.Left = My.Settings.FormLeft
        End If
        Me.Show()

        ' Cleared only after Show, so from here on every Move event persists the window position.
        G.ProgramStartingUp = False

        Me.Text = "galteRel " & Version()

        ' Assigning these Text values raises their TextChanged handlers, which save the same
        ' values back to My.Settings.
        txtScriptName.Text = My.Settings.ScriptName
        txtScriptParms.Text = My.Settings.ScriptParms
        txtScriptEntryPoint.Text = My.Settings.ScriptEntryPoint

        ' Checking a radio button raises the CheckedChanged handlers, which save UseDevRef, set
        ' picDevRef's visibility and run UpdateClipboard.
        If My.Settings.UseDevRef Then
            radUseDevRef.Checked = True
        Else
            radUseName.Checked = True
        End If

        ' Setting this text raises txtHs3Object_TextChanged, which saves HsObject again and clears
        ' the clipboard.
        txtHs3Object.Text = My.Settings.HsObject.ToString

        SearchForm = New frmSearch
        SearchForm.MainForm = Me
        SearchForm.Hide()

        SelectValueform = New frmSelectValue
        SelectValueform.MainForm = Me
        SelectValueform.Hide()

        MiscFieldsform = New frmMiscFields
        MiscFieldsform.MainForm = Me
        MiscFieldsform.Hide()

        'Create Devices Grid Form
        DevicesForm = New frmDevicesGrid
        ' The grid form starts at the left screen edge and stays hidden until picGridIcon_Click
        ' toggles it.
        DevicesForm.MainForm = Me
        DevicesForm.Left = 0
        'populate with devices
        Dim s As String = ""
        ' One array is reused for every row. Rows.Add copies the values into the new row's cells,
        ' so overwriting the array on the next pass does not change earlier rows.
        Dim RowItems(7) As String
        For Each d As KeyValuePair(Of String, String()) In G.colDevices
            ' The grid's column order differs from the order of each G.colDevices entry's value
            ' array. Location2 (index 1) comes first, and indexes 7 and 6 are swapped for the last
            ' two columns.
            RowItems(0) = d.Value(1)    'location2
            RowItems(1) = d.Value(0)    'location
            RowItems(2) = d.Value(2)    'name
            ' The reference is padded to four digits, so 42 shows as "0042". Sorting the text
            ' column then keeps references up to 9999 in numeric order.
            RowItems(3) = Format(CInt(d.Value(3)), "0000")    'devRef
            RowItems(4) = d.Value(4)    'Address
            RowItems(5) = d.Value(5)    'Code
            RowItems(6) = d.Value(7)    'Interface
            RowItems(7) = d.Value(6)    'Type String


            ' The returned row index is not needed further, since the row is complete when added.
            Dim RowNum = DevicesForm.grdDevices.Rows.Add(RowItems)


        Next


        'Location2 is first grid column
        s = Util.hs.GetINISetting("Settings", "gLocLabel2", "", "")
        ' Column headers take the location labels from the INI settings gLocLabel2 and gLocLabel,
        ' with an empty string as the default.
        DevicesForm.grdDevices.Columns(0).HeaderText = s

        'Location1 is Second grid Column
        s = Util.hs.GetINISetting("Settings", "gLocLabel", "", "")
        DevicesForm.grdDevices.Columns(1).HeaderText = s

        'chk command line args for a device number
        Dim sArgs = Environment.GetCommandLineArgs
        ' Element 0 of GetCommandLineArgs is the program path, so index 1 is the first real
        ' argument. HandleCommandLine treats it as a device reference.
        If sArgs.Length > 1 Then
            HandleCommandLine(sArgs(1))
        End If


        Log("galteRel Startup Complete")
    End Sub
    ''' <summary>
    ''' Writes only when the Debug setting is on. Each line is "timestamp | message", and the writer
    ''' is flushed per line so the file is complete even when the process stops through End. The
    ''' empty Catch means a failed write never reaches the caller.
    ''' </summary>
    Friend Sub Log(s As String)
        Try
            If My.Settings.Debug Then
                G.DebugWriter.WriteLine(DateTime.Now.ToString & " | " & s)
                G.DebugWriter.Flush()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every path through this handler ends the process with End. An ApplicationExitCall, such as
    ''' the one from the duplicate-instance check in Load, ends before anything is logged.
    ''' UserClosing and all other reasons log and call CloseHsConnection, which itself ends with
    ''' End.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.ApplicationExitCall Then
            End
        End If

        Log("Shutdown request: " & e.CloseReason.ToString)
        If e.CloseReason = CloseReason.WindowsShutDown Then
            End
        End If

        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = False


            Log("galteRel Shutting Down")
            CloseHsConnection()

            End

        End If

        e.Cancel = False


        Log("galteRel Shutting Down")
        CloseHsConnection()
        End


    End Sub

#End Region

#Region "HomeSeer IPC"

    ''' <summary>
    ''' Builds a service client for ipAddress on TCP port 10400 and makes up to five connect
    ''' attempts (retries runs from 1 to 5). It returns the service proxy, or Nothing when client
    ''' creation fails, when a non-timeout exception occurs, or when every attempt times out.
    ''' </summary>
    Friend Function OpenHsConnection(ByVal ipAddress As String) As IHSApplication

        Log("OpenHsConnection called with: " & ipAddress)
        client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)( _
               New HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint(ipAddress, 10400), Nothing)

        If IsNothing(client) Then
            Log("CreateClient Failed")
            Return Nothing
        Else
            Log("CreateClient successful, CommunicationState: " & client.CommunicationState.ToString)
        End If

        Dim host As HomeSeerAPI.IHSApplication
        Dim retries As Integer = 1
        ' Only exceptions whose message contains "timeout occurred." lead to another attempt. For
        ' example, timeouts on attempts 1 and 2 and success on attempt 3 return the proxy after
        ' three Connect calls.
        While retries < 6
            Log("Attempting to Connect, this is attempt number: " & retries.ToString)
            Try

                client.Connect()

                Log("client.Connect attempted, CommunicationState: " & client.CommunicationState.ToString)
                Dim Version As Double

                host = client.ServiceProxy
                If IsNothing(host) Then
                    Log("host is nothing, did not retrieve ServiceProxy")
                Else
                    Log("host should now be good ServiceProxy")
                End If

                'let's try to get the APIVersion of the HomeSeer server
                Log("Attempting to get APIVersion through Proxy")

                ' Reading APIVersion forces a round trip through the proxy, so a proxy that cannot
                ' talk to the host throws here, inside the retry Try, rather than later in a
                ' caller.
                Version = host.APIVersion

                Log("Successfully retrieved APIVersion through the host Proxy: " & Version.ToString)

            Catch ex As Exception
                Log("Exception in OpenHsConnection: " & ex.Message)
                ' The message is lowercased and the search text is already lowercase, so the match
                ' ignores the casing of the exception text.
                If ex.Message.ToLower.Contains("timeout occurred.") Then
                    Log("   Exception is a timeout, so keep trying")
                    retries += 1
                    Continue While
                End If

                ' Any other failure ends the attempts: the half-built client is disposed and
                ' cleared before Nothing is returned.
                If Not client Is Nothing Then
                    client.Dispose()
                    client = Nothing
                End If
                Return Nothing
            End Try
            ' Reached only when the whole Try block finished without an exception, which means the
            ' connection and the APIVersion call both succeeded.
            Exit While
        End While
        Dim hs As HomeSeerAPI.IHSApplication
        Try
            Log("Now trying: hs=host")
            hs = host
        Catch ex As Exception
            Log("Exception hs = host: " & ex.Message)
            Return Nothing
        End Try

        Log("OpenHsConnection appears to have completed successfuly")
        Return hs
    End Function

    ''' <summary>
    ''' Disconnects and disposes the client. The debug writer is closed in Finally whether or not
    ''' disconnecting throws, and End then terminates the process, so no caller resumes after this
    ''' call.
    ''' </summary>
    Friend Sub CloseHsConnection()
        Try

            Log("Disconnecting from CYNOREL")
            client.Disconnect()

            If Not client Is Nothing Then
                client.Dispose()
                client = Nothing
            End If
        Catch ex As Exception
            Log("Exception in CloseHsConnection: " & ex.Message)
        Finally
            G.DebugWriter.Close()
        End Try

        End
    End Sub


    ''' <summary>
    ''' When the connection drops, the client is disposed and set to Nothing here, which leaves
    ''' client empty for every later use.
    ''' </summary>
    Private Sub client_Disconnected(sender As Object, e As EventArgs) Handles client.Disconnected
        If Not client Is Nothing Then
            client.Dispose()
            client = Nothing
        End If
        Log("client_Disconnected Event")
    End Sub


#End Region

#Region "Populate Combo Boxes"
    ''' <summary>
    ''' First step of the cascade. It rebuilds cboLocation1 with the distinct location values whose
    ''' location2 equals the chosen item, then selects index 0. That fires
    ''' cboLocation1_SelectedIndexChanged, which fills the names and in turn triggers
    ''' DisplayDeviceInfo.
    ''' </summary>
    Private Sub cboLocation2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLocation2.SelectedIndexChanged
        Log("Location2 selection changed, populating Location1")

        Dim s As String = cboLocation2.Items(cboLocation2.SelectedIndex).ToString
        cboLocation1.Items.Clear()
        For Each d As KeyValuePair(Of String, String()) In G.colDevices
            If d.Value(1) = s Then
                ' Many devices share one location, so the Contains test keeps each location text
                ' in the list once.
                If cboLocation1.Items.Contains(d.Value(0)) Then
                Else
                    cboLocation1.Items.Add(d.Value(0))
                End If
            End If
        Next
        cboLocation1.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Rebuilds cboName with the distinct names of devices that match both the chosen location and
    ''' location2. Selecting index 0 then fires cboName_SelectedIndexChanged for the first name.
    ''' </summary>
    Private Sub cboLocation1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLocation1.SelectedIndexChanged
        Log("Location1 selection changed, populating Name")

        Dim loc1 As String = cboLocation1.Items(cboLocation1.SelectedIndex).ToString
        Dim loc2 As String = cboLocation2.Items(cboLocation2.SelectedIndex).ToString

        cboName.Items.Clear()
        For Each d As KeyValuePair(Of String, String()) In G.colDevices
            ' Both location values must match, because the same location1 text can appear under
            ' different location2 values.
            If d.Value(0) = loc1 And d.Value(1) = loc2 Then
                If cboName.Items.Contains(d.Value(2)) Then
                Else
                    cboName.Items.Add(d.Value(2))
                End If
            End If
        Next
        cboName.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Runs whenever the chosen device changes. The clipboard and its label are cleared so they no
    ''' longer hold a snippet built for the previously shown device.
    ''' </summary>
    Private Sub cboName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboName.SelectedIndexChanged
        Log("Name selection changed, Update Device Display")
        'reset clipboard
        Clipboard.Clear()
        lblClipBoard.Text = ""

        'device changed, reset display
        DisplayDeviceInfo()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole device panel. The device is found by its full name, and every value is
    ''' fetched again from hs by reference, so the panel reflects the host's state at the moment of
    ''' the call.
    ''' </summary>
    Private Sub DisplayDeviceInfo()
        'start populating fields
        Dim s As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Log("DisplayDeviceInfo for: " & s)
        ' The reference found from the full name drives every later lookup in this method, and its
        ' text is also shown in lblDevRef.
        Dim dvRef As Integer = hs.GetDeviceRefByName(s)
        Dim dv As DeviceClass = hs.GetDeviceByRef(dvRef)

        lblValue.Text = hs.DeviceValueEx(dvRef).ToString

        Dim pairs() As VSVGPairs.VSPair
        pairs = hs.DeviceVSP_GetAllStatus(dvRef)
        Log("    Numbers of VsPairs: " & pairs.Count.ToString)

        lstVsPairs.Items.Clear()
        ' A SingleValue pair gives one line, such as "100=   On". A Range pair gives a "RANGE:
        ' start TO end" header followed by the status text at its two ends only. For a range of 1
        ' to 99, only the statuses at 1 and 99 are listed.
        For Each pr As VSVGPairs.VSPair In pairs
            If pr.PairType = VSVGPairs.VSVGPairType.SingleValue Then
                Dim val As Double = pr.Value
                Dim status As String = hs.DeviceVSP_GetStatus(dvRef, val, ePairStatusControl.Both)
                lstVsPairs.Items.Add(val.ToString & "=   " & status)
            ElseIf pr.PairType = VSVGPairs.VSVGPairType.Range Then
                Log("    VsPair:  RangeStart:" & pr.RangeStart.ToString & "  RangeEnd:" & pr.RangeEnd.ToString)
                lstVsPairs.Items.Add("RANGE: " & pr.RangeStart.ToString & " TO " & pr.RangeEnd.ToString)
                Dim status As String = hs.DeviceVSP_GetStatus(dvRef, pr.RangeStart, ePairStatusControl.Both)
                lstVsPairs.Items.Add("    " & pr.RangeStart.ToString & "=  " & status)
                status = hs.DeviceVSP_GetStatus(dvRef, pr.RangeEnd, ePairStatusControl.Both)
                lstVsPairs.Items.Add("    " & pr.RangeEnd.ToString & "=  " & status)
            End If

        Next
        lstVsPairs.Refresh()

        ' Status text is looked up for the current value with Status only, which is the same call
        ' the picStatus snippet reproduces.
        lblStatus.Text = hs.DeviceVSP_GetStatus(dvRef, hs.DeviceValue(dvRef), ePairStatusControl.Status)

        ' Address and Code each look the device up again by name rather than reusing dv. These
        ' lines match the snippets that picAddress and picCode build.
        Dim address As String = CType(hs.GetDeviceByRef(hs.GetDeviceRefByName(s)), Scheduler.Classes.DeviceClass).Address(hs)
        lblAddress.Text = address

        Dim code As String = CType(hs.GetDeviceByRef(hs.GetDeviceRefByName(s)), Scheduler.Classes.DeviceClass).Code(hs)
        lblCode.Text = code

        Dim devstring As String = hs.DeviceStringByName(s)
        txtString.Text = devstring

        lblDevRef.Text = dvRef.ToString
        ' picDevRef's visibility follows UseDevRef here, the same way radUseName_CheckedChanged
        ' sets it when the radio buttons change.
        If My.Settings.UseDevRef Then
            picDevRef.Hide()
        Else
            picDevRef.Show()
        End If

        Dim devicedatetime As Date = hs.DeviceDateTime(dvRef)
        Dim lastchanged As Date = hs.DeviceLastChangeRef(dvRef)
        Dim devicetime As Integer = hs.DeviceTime(dvRef)

        ' The three time labels read DeviceTime, DeviceDateTime and DeviceLastChangeRef for this
        ' reference, which are the calls behind the matching copy icons.
        lblDeviceTime.Text = hs.DeviceTime(dvRef).ToString
        lblDeviceDateTime.Text = hs.DeviceDateTime(dvRef).ToString
        lblDeviceLastChange.Text = hs.DeviceLastChangeRef(dvRef).ToString

        ' The device type record carries separate API, type and subtype description texts, shown
        ' in three labels.
        Dim rstate As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(hs)
        lblDeviceApi.Text = rstate.Device_API_Description
        lblDeviceType.Text = rstate.Device_Type_Description
        lblDeviceSubType.Text = rstate.Device_SubType_Description

        lblDeviceInfo.Text = dv.Device_Type_String(hs)
        ' The full type string is also set as the tooltip of both info labels, so hovering shows
        ' it in full.
        tipDeviceInfo.SetToolTip(lblDeviceInfo, lblDeviceInfo.Text)
        tipDeviceInfo.SetToolTip(lblDeviceTypeDeviceInfo, lblDeviceInfo.Text)

        'show CAPI information
        Dim capistatus As HomeSeerAPI.CAPI.CAPIStatus = hs.CAPIGetStatus(dvRef)
        lblCAPIStatus.Text = capistatus.Status.ToString
        ' Fills one grid row per control. Column 0 stays blank and acts as the copy cell, column 1
        ' holds "Execute", column 2 holds the value or "start-end", and column 3 holds the label.
        ' grdCapi_CellContentClick uses that column 3 label to look the control up again.
        Dim capicontrols() As HomeSeerAPI.CAPI.CAPIControl = hs.CAPIGetControlEx(dvRef, True)
        grdCapi.Rows.Clear()
        If capicontrols.Length > 0 Then
            For Each cc As CAPIControl In capicontrols
                Dim RowItems(3) As String
                RowItems(1) = "Execute"
                Dim tip As String = "Type:" & cc.ControlType.ToString
                ' A control without a Range shows its single ControlValue. A ranged control shows
                ' "start-end" in the cell, with decimals, prefix and suffix in the tooltip; for
                ' example "0-100" with a tooltip line "Range:0-100(0)".
                If IsNothing(cc.Range) Then
                    RowItems(2) = cc.ControlValue.ToString
                Else
                    RowItems(2) = cc.Range.RangeStart.ToString & "-" & cc.Range.RangeEnd.ToString
                    tip &= vbCrLf & "Range:" & cc.Range.RangeStart.ToString & "-" & cc.Range.RangeEnd.ToString
                    tip &= "(" & cc.Range.RangeStatusDecimals.ToString & ")"
                    tip &= vbCrLf & "Prefix:" & cc.Range.RangeStatusPrefix
                    tip &= vbCrLf & "Suffix:" & cc.Range.RangeStatusSuffix
                End If

                RowItems(3) = cc.Label
                grdCapi.Rows.Add(RowItems)
                grdCapi.Rows(grdCapi.RowCount - 1).Height = 18
                grdCapi.Rows(grdCapi.RowCount - 1).Cells(3).ToolTipText = tip
                grdCapi.Rows(grdCapi.RowCount - 1).Cells(2).ToolTipText = tip
            Next
        End If


        ' Enum.GetValues returns the ePairControlUse values in ascending order, converted here to
        ' Integer. Values of zero or below are skipped.
        Dim vals As Integer() = CType(System.Enum.GetValues(GetType(ePairControlUse)), Integer())
        Dim FirstControlUseValue As Integer = vals(2)
        Dim FirtControlUse As String = CType(FirstControlUseValue, ePairControlUse).ToString
        Dim ctlNote As String

        lstControlUse.Items.Clear()
        For Each value As Integer In vals
            If value > 0 Then
                Dim tstring = CType(value, ePairControlUse).ToString
                ' Each use that has a matching control adds an item such as "_On=On" (the use
                ' name, then the control label). picControlUse_Click later splits on "=" to
                ' recover "_On".
                Dim myControl As CAPIControl = hs.CAPIGetSingleControlByUse(dvRef, CType(value, ePairControlUse))
                If myControl Is Nothing Then
                    ctlNote = ""
                Else
                    lstControlUse.Items.Add(tstring & "=" & myControl.Label)
                    FirtControlUse = CType(FirstControlUseValue, ePairControlUse).ToString
                    Dim cz As CAPIControl = hs.CAPIGetSingleControl(dvRef, True, myControl.Label, False, False)
                    If cz Is Nothing Then
                    Else
                    End If
                End If
            End If
        Next

        'show CAPIOn
        Dim capion As HomeSeerAPI.CAPI.CAPIControl = hs.CAPIGetSingleControlByUse(dvRef, ePairControlUse._On)
        'handle the device relationship
        grdRelationships.Rows.Clear()
        Log("Device Relationship: " & CType(dv.Relationship(hs), Integer))
        ' Not_Set, Indeterminate and Standalone show only the device itself. Parent_Root and Child
        ' show the whole family anchored on the parent: a Child first finds its parent's
        ' reference, then the parent row is added, followed by one row per associated device.
        Select Case dv.Relationship(hs)
            Case HomeSeerAPI.Enums.eRelationship.Not_Set, HomeSeerAPI.Enums.eRelationship.Indeterminate, HomeSeerAPI.Enums.eRelationship.Standalone
                Dim Items(3) As String
                Items(0) = dv.Relationship(hs).ToString
                Items(1) = dvRef.ToString
                Items(2) = dv.Name(hs)
                Items(3) = "Display"
                ' Column 1 holds the reference and column 3 the "Display" text that
                ' grdRelationships_CellContentClick responds to. The tooltip on column 2 gives the
                ' full location and name.
                grdRelationships.Rows.Add(Items)
                grdRelationships.Rows(grdRelationships.Rows.Count - 1).Cells(2).ToolTipText = s
            Case HomeSeerAPI.Enums.eRelationship.Parent_Root, HomeSeerAPI.Enums.eRelationship.Child
                Dim DevRefForGrid As Integer
                If dv.Relationship(hs) = eRelationship.Child Then
                    DevRefForGrid = hs.GetDeviceParentRefByRef(dvRef)
                Else
                    DevRefForGrid = dvRef
                End If

                'add parent
                Dim Items(3) As String
                Dim ParentDev As DeviceClass = hs.GetDeviceByRef(DevRefForGrid)
                Items(0) = ParentDev.Relationship(hs).ToString
                Items(1) = DevRefForGrid.ToString
                Items(2) = ParentDev.Name(hs)
                Items(3) = "Display"
                grdRelationships.Rows.Add(Items)
                grdRelationships.Rows(grdRelationships.Rows.Count - 1).Cells(2).ToolTipText = ParentDev.Location2(hs) & " " & ParentDev.Location(hs) & " " & ParentDev.Name(hs)

                'add children
                Dim children As Integer() = CType(hs.GetDeviceByRef(DevRefForGrid), DeviceClass).AssociatedDevices(hs)
                Log("Number of Children: " & children.Count.ToString)
                For Each childref As Integer In children
                    Items = New String(3) {}

                    Dim ChildDev As DeviceClass = hs.GetDeviceByRef(childref)
                    ' A child reference that returns no device still gets a row, with "Error" in
                    ' the text columns, so the list length matches the parent's associated device
                    ' count.
                    If Not IsNothing(ChildDev) Then
                        Items(0) = ChildDev.Relationship(hs).ToString
                        Items(1) = childref.ToString
                        Items(2) = ChildDev.Name(hs)
                        Items(3) = "Display"
                        grdRelationships.Rows.Add(Items)
                        grdRelationships.Rows(grdRelationships.Rows.Count - 1).Cells(2).ToolTipText = ChildDev.Location2(hs) & " " & ChildDev.Location(hs) & " " & ChildDev.Name(hs)

                    Else
                        Items(0) = "Error"
                        Items(1) = childref.ToString
                        Items(2) = "Error"
                        Items(3) = "Error"
                        grdRelationships.Rows.Add(Items)
                    End If
                Next
                ' Selects the row for the device being shown and scrolls so one row above it stays
                ' in view. If the device is in row 3, row 2 becomes the first displayed row; row 0
                ' keeps 0, since -1 is not a valid index.
                For Each row As DataGridViewRow In grdRelationships.Rows
                    Dim devref As Integer = CType(row.Cells(1).Value, Integer)
                    If devref = dvRef Then
                        grdRelationships.CurrentRow.Selected = False
                        grdRelationships.Rows(row.Index).Selected = True

                        If row.Index > 0 Then
                            grdRelationships.FirstDisplayedScrollingRowIndex = row.Index - 1
                        Else
                            grdRelationships.FirstDisplayedScrollingRowIndex = row.Index
                        End If

                        Exit For
                    End If
                Next
            ' Any other relationship value leaves the grid empty.
            Case Else

        End Select

        'misc checkboxes
        Log("DD:  about to MISC_Check dv")

        ' Lists each flag the device has set, using the same texts GetMiscField offers. The log
        ' line before each check records which one was running if a call throws.
        lstMisc.Items.Clear()

        Log("DD:  about to MISC_Check dv - VA")
        If dv.MISC_Check(hs, Enums.dvMISC.AUTO_VOICE_COMMAND) Then lstMisc.Items.Add("Voice Command")

        Log("DD:  about to MISC_Check dv - PA")
        If dv.MISC_Check(hs, Enums.dvMISC.CONTROL_POPUP) Then lstMisc.Items.Add("Control PopUp")

        Log("DD:  about to MISC_Check dv - HA")
        If dv.MISC_Check(hs, Enums.dvMISC.HIDDEN) Then lstMisc.Items.Add("Hidden")

        Log("DD:  about to MISC_Check dv - INC_PF")
        If dv.MISC_Check(hs, Enums.dvMISC.INCLUDE_POWERFAIL) Then lstMisc.Items.Add("Include Power Fail")

        Log("DD:  about to MISC_Check dv - MYHS_COMACT")
        If dv.MISC_Check(hs, Enums.dvMISC.MYHS_DEVICE_CHANGE_NOTIFY) Then lstMisc.Items.Add("MyHs Device Change Notify")

        Log("DD:  about to MISC_Check dv - NO_GRAPHIC_DISPLAY")
        If dv.MISC_Check(hs, Enums.dvMISC.NO_GRAPHICS_DISPLAY) Then lstMisc.Items.Add("No Graphics Display")

        Log("DD:  about to MISC_Check dv - SD")
        If dv.MISC_Check(hs, Enums.dvMISC.NO_LOG) Then lstMisc.Items.Add("No Log")

        Log("DD:  about to MISC_Check dv - NO_STATUS_DISPLAYn")
        If dv.MISC_Check(hs, Enums.dvMISC.NO_STATUS_DISPLAY) Then lstMisc.Items.Add("No Status Display")

        Log("DD:  about to MISC_Check dv - NS-Trig")
        If dv.MISC_Check(hs, Enums.dvMISC.NO_STATUS_TRIGGER) Then lstMisc.Items.Add("No Status Trigger")

        Log("DD:  about to MISC_Check dv - SDNCLC")
        If dv.MISC_Check(hs, Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) Then lstMisc.Items.Add("Set Does Not Change Last Change")

        Log("DD:  about to MISC_Check dv - SHOWVAL")
        If dv.MISC_Check(hs, Enums.dvMISC.SHOW_VALUES) Then lstMisc.Items.Add("Show Values")

        Log("DD:  about to MISC_Check dv - SO")
        If dv.MISC_Check(hs, Enums.dvMISC.STATUS_ONLY) Then lstMisc.Items.Add("Status Only")

        Log("DD:  about to MISC_Check dv - Confirm")
        If dv.MISC_Check(hs, Enums.dvMISC.VOICE_COMMAND_CONFIRM) Then lstMisc.Items.Add("Voice Command Confirm")

        Log("DD:  about to .Status_Support dv - STATECON")
        If dv.Status_Support(hs) Then lstMisc.Items.Add("Status Support")

        Log("DD:  about to .Can_Dim dv - CND")
        If dv.Can_Dim(hs) Then lstMisc.Items.Add("Can Dim")

        Log("DD:  about to Interface dv - CND")
        ' The interface name reuses the text that fills the device grid's Interface column.
        lblInterface.Text = dv.Interface(hs)

        Log("DisplayDeviceInfo Complete")
    End Sub

#End Region

#Region "Toolbar custom button Copy to clipboard Functions"

    ''' <summary>
    ''' Both variants hold the plain full device name, so the same text is copied whichever radio
    ''' button is set.
    ''' </summary>
    Private Sub picCopy_Click(sender As Object, e As EventArgs) Handles picCopy.Click
        ClipDevRef = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        ClipName = ClipDevRef
        UpdateClipboard()
    End Sub


    ''' <summary>
    ''' Copies whatever text is on the clipboard into its label and repaints the label at once.
    ''' </summary>
    Private Sub tmrClipboard_Tick(sender As Object, e As EventArgs)
        lblClipBoard.Text = Clipboard.GetText
        lblClipBoard.Refresh()
    End Sub

    ''' <summary>
    ''' With DevName "Kitchen Light", reference 42 and "hs" in the object box, the copy is either
    ''' hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Light")) or hs.DeviceValueEx(42). Chr(34)
    ''' supplies the double quotes.
    ''' </summary>
    Private Sub picValue_Click(sender As Object, e As EventArgs) Handles picValue.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceValueEx(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "))"
        ClipDevRef = "@@.DeviceValueEx(" & DevRef.ToString & ")"
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Builds the same lookup that fills lblStatus. Both the reference and the current value are
    ''' fetched inside the snippet, so it reads the status at the time the script runs.
    ''' </summary>
    Private Sub picStatus_Click(sender As Object, e As EventArgs) Handles picStatus.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceVSP_GetStatus(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & ")," &
            "@@.DeviceValue(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & ")),ePairStatusControl.Status)"
        ClipDevRef = "@@.DeviceVSP_GetStatus(" & DevRef.ToString & ",@@.DeviceValue(" & DevRef.ToString & "),ePairStatusControl.Status)"
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Snippet for the device address. The pasted code needs the cast to DeviceClass before it
    ''' calls Address with the object.
    ''' </summary>
    Private Sub picAddress_Click(sender As Object, e As EventArgs) Handles picAddress.Click
        Dim s As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim dvRef As String = hs.GetDeviceRefByName(s)
        ClipName = "(CType(@@.GetDeviceByRef(@@.GetDeviceRefByName(" & Chr(34) & s & Chr(34) & ")),Scheduler.Classes.DeviceClass).Address(@@))"
        ClipDevRef = "(CType(@@.GetDeviceByRef(" & dvRef.ToString & "),Scheduler.Classes.DeviceClass).Address(@@))"
        UpdateClipboard()

    End Sub

    Private Sub picCode_Click(sender As Object, e As EventArgs) Handles picCode.Click
        Dim s As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim dvRef As Integer = hs.GetDeviceRefByName(s)
        ClipName = "(CType(@@.GetDeviceByRef(@@.GetDeviceRefByName(" & Chr(34) & s & Chr(34) & ")),Scheduler.Classes.DeviceClass).Code(@@))"
        ClipDevRef = "(CType(@@.GetDeviceByRef(" & dvRef.ToString & "),Scheduler.Classes.DeviceClass).Code(@@))"
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' The name variant uses DeviceStringByName directly, while the reference variant uses
    ''' DeviceString.
    ''' </summary>
    Private Sub picString_Click(sender As Object, e As EventArgs) Handles picString.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceStringByName(" & Chr(34) & DevName & Chr(34) & ")"
        ClipDevRef = "@@.DeviceString(" & DevRef.ToString & ")"
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Switching radio buttons fires both handlers, one for the button being unchecked and one for
    ''' the button being checked. Both store radUseDevRef.Checked, so the setting matches the
    ''' checked button, and the last built pair is copied again in the new form.
    ''' </summary>
    Private Sub radUseDevRef_CheckedChanged(sender As Object, e As EventArgs) Handles radUseDevRef.CheckedChanged
        My.Settings.UseDevRef = radUseDevRef.Checked
        My.Settings.Save()
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' This handler also sets picDevRef's visibility. Because both handlers fire on every switch,
    ''' the icon follows the new setting.
    ''' </summary>
    Private Sub radUseName_CheckedChanged(sender As Object, e As EventArgs) Handles radUseName.CheckedChanged
        My.Settings.UseDevRef = radUseDevRef.Checked
        My.Settings.Save()
        If My.Settings.UseDevRef Then
            picDevRef.Hide()
        Else
            picDevRef.Show()
        End If
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Every snippet is stored with "@@" where the script's server object goes, and the name from
    ''' the CYNOREL Object box is put in only here. With "hs" in that box, "@@.DeviceValueEx(42)"
    ''' becomes "hs.DeviceValueEx(42)". The WritingToClipBoard flag makes a nested call return at
    ''' once instead of writing twice.
    ''' </summary>
    Private Sub UpdateClipboard()
        If Util.WritingToClipBoard Then
            Exit Sub
        End If
        Util.WritingToClipBoard = True
        Dim s As String

        If My.Settings.UseDevRef Then
            ' Every "@@" is replaced, so a snippet with a nested lookup gets the object name at
            ' each call site.
            s = ClipDevRef.Replace("@@", My.Settings.HsObject)
        Else
            s = ClipName.Replace("@@", My.Settings.HsObject)
        End If
        Try
            ' Sets the text with copy True, so it stays on the clipboard after the program ends,
            ' and retries up to three times 250 ms apart if the clipboard is busy.
            Clipboard.SetDataObject(s, True, 3, 250)
            lblClipBoard.Text = s
            Log("Clipboard set to: " & s)
        Finally
            ' Clearing the flag in Finally means a failed clipboard write still leaves later
            ' updates free to run.
            Util.WritingToClipBoard = False
        End Try
    End Sub

    ''' <summary>
    ''' The reference variant is only the digits, for example "42". It has no "@@", so the Replace
    ''' in UpdateClipboard leaves it unchanged.
    ''' </summary>
    Private Sub picDevRef_Click(sender As Object, e As EventArgs) Handles picDevRef.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim

        ClipName = "@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & ")"
        ClipDevRef = hs.GetDeviceRefByName(DevName).ToString
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Time snippets in both variants. The name variant uses DeviceTimeByName, and the reference
    ''' variant passes the number to DeviceTime.
    ''' </summary>
    Private Sub picDeviceTime_Click(sender As Object, e As EventArgs) Handles picDeviceTime.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceTimeByName(" & Chr(34) & DevName & Chr(34) & ")"
        ClipDevRef = "@@.DeviceTime(" & DevRef.ToString & ")"
        UpdateClipboard()
    End Sub

    Private Sub picDeviceDateTime_Click(sender As Object, e As EventArgs) Handles picDeviceDateTime.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceDateTime(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "))"
        ClipDevRef = "@@.DeviceDateTime(" & DevRef.ToString & ")"
        UpdateClipboard()
    End Sub

    Private Sub picDeviceLastChange_Click(sender As Object, e As EventArgs) Handles picDeviceLastChange.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As Integer = hs.GetDeviceRefByName(DevName)
        ClipName = "@@.DeviceLastChangeRef(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "))"
        ClipDevRef = "@@.DeviceLastChangeRef(" & DevRef.ToString & ")"
        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Column 0 copies code that runs the control named in column 3, and column 1 runs the control
    ''' right away. A control with a Range first asks for a value through GetRange, both when
    ''' copying and when running.
    ''' </summary>
    Private Sub grdCapi_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdCapi.CellContentClick
        Dim DevName As String
        Dim DevRef As Integer
        Dim col As Integer = e.ColumnIndex
        Dim row As Integer = e.RowIndex
        Dim hasRange As Boolean = False

        DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        DevRef = hs.GetDeviceRefByName(DevName)

        ' The control is found again by its label from column 3, so two controls with the same
        ' label resolve to the one CAPIGetSingleControl returns.
        Dim cAPIControl As CAPIControl = hs.CAPIGetSingleControl(DevRef, True, grdCapi.Rows(row).Cells(3).Value.ToString, False, False)
        If Not IsNothing(cAPIControl) Then
            If Not IsNothing(cAPIControl.Range) Then
                hasRange = True
            End If
        End If

        Select Case col
            Case 0
                ' A ranged control gets three pasted lines: fetch the control, set ControlValue to
                ' the chosen value (for example 50), then pass it to CAPIControlHandler. A control
                ' without a range fits in one nested call.
                If hasRange Then
                    Dim x As Double = GetRange(cAPIControl)
                    ClipDevRef = "Dim cc as HomeSeerAPI.CAPI.CAPIControl = @@.CAPIGetSingleControl(" & DevRef.ToString & ", True, " & Chr(34) & grdCapi.Rows(row).Cells(3).Value.ToString & Chr(34) & ", False, False)"
                    ClipDevRef &= vbCrLf
                    ClipDevRef &= "cc.ControlValue = " & x.ToString
                    ClipDevRef &= vbCrLf
                    ClipDevRef &= "Dim cr as HomeSeerAPI.CAPI.CAPIControlResponse = @@.CAPIControlHandler(cc)"

                    ClipName = "Dim cc as HomeSeerAPI.CAPI.CAPIControl = @@.CAPIGetSingleControl(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "), True, " & Chr(34) & grdCapi.Rows(row).Cells(3).Value.ToString & Chr(34) & ", False, False)"
                    ClipName &= vbCrLf
                    ClipName &= "cc.ControlValue = " & x.ToString
                    ClipName &= vbCrLf
                    ClipName &= "Dim cr as HomeSeerAPI.CAPI.CAPIControlResponse = @@.CAPIControlHandler(cc)"
                Else
                    Dim s As String = grdCapi.Rows(row).Cells(3).Value.ToString
                    ClipDevRef = "@@.CAPIControlHandler(@@.CAPIGetSingleControl(" & DevRef.ToString & ",True," & Chr(34) & s.ToString & Chr(34) & ",False,False))"
                    ClipName = "@@.CAPIControlHandler(@@.CAPIGetSingleControl(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "),True," & Chr(34) & s.ToString & Chr(34) & ",False,False))"
                End If

                UpdateClipboard()

            Case 1
                If hasRange Then
                    Dim x As Double = GetRange(cAPIControl)
                    cAPIControl.ControlValue = x
                    Dim cAPIControlResponse = hs.CAPIControlHandler(cAPIControl)
                Else
                    Dim cAPIControlResponse = hs.CAPIControlHandler(cAPIControl)
                End If
                ' The panel is hidden while the UI thread sleeps two seconds after the control
                ' runs. DisplayDeviceInfo then reads the values again, so they include the change.
                pnlDeviceInfo.Hide()
                Threading.Thread.Sleep(2000)
                DisplayDeviceInfo()
                pnlDeviceInfo.Show()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Snippet for the status that lblCAPIStatus shows. Status is read from the record
    ''' CAPIGetStatus returns.
    ''' </summary>
    Private Sub picCAPIStatus_Click(sender As Object, e As EventArgs) Handles picCAPIStatus.Click
        Dim s As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim dvRef As Integer = hs.GetDeviceRefByName(s)

        ClipDevRef = "@@.CAPIGetStatus(" & dvRef.ToString & ").Status"
        ClipName = "@@.CAPIGetStatus(@@.GetDeviceRefByName(" & Chr(34) & s & Chr(34) & ")).Status"

        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' The pasted code is a full Dim statement, so it declares s and fills it with the device type
    ''' string.
    ''' </summary>
    Private Sub picDeviceType_Click(sender As Object, e As EventArgs) Handles picDeviceType.Click
        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As String = hs.GetDeviceRefByName(DevName)

        ClipName = "Dim s as String = CType(@@.GetDeviceByRef(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & ")),Scheduler.Classes.DeviceClass).Device_Type_String(@@)"
        ClipDevRef = "Dim s as String = CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).Device_Type_String(@@)"

        UpdateClipboard()
    End Sub

    ''' <summary>
    ''' Every keystroke saves the new object name and clears the clipboard, so it no longer holds a
    ''' snippet made with the old name.
    ''' </summary>
    Private Sub txtHs3Object_TextChanged(sender As Object, e As EventArgs) Handles txtHs3Object.TextChanged
        My.Settings.HsObject = txtHs3Object.Text
        My.Settings.Save()
        Clipboard.Clear()
    End Sub

    ''' <summary>
    ''' Saves the position on every Move event once startup is over. tmrStartup_Tick reads these
    ''' values, clamped at zero, on the next start.
    ''' </summary>
    Private Sub frmMain_Move(sender As Object, e As EventArgs) Handles Me.Move
        If Not G.ProgramStartingUp Then
            My.Settings.FormTop = Me.Top
            My.Settings.FormLeft = Me.Left
            My.Settings.Save()
        End If
    End Sub


    ''' <summary>
    ''' Offers every value from RangeStart to RangeEnd in steps of 1, formatted with one decimal, in
    ''' a modal dialog. It returns the chosen text converted back to Double. A range of 0 to 3
    ''' offers 0.0, 1.0, 2.0 and 3.0, and a range of 0.5 to 2 offers 0.5 and 1.5.
    ''' </summary>
    Private Function GetRange(cc As CAPIControl) As Double

        SelectValueform.cboValues.Items.Clear()
        Dim Start As Double = cc.Range.RangeStart
        Dim Ended As Double = cc.Range.RangeEnd
        Dim d As Double

        For d = Start To Ended
            SelectValueform.cboValues.Items.Add(Format(d, "0.0"))
        Next
        SelectValueform.cboValues.SelectedIndex = 0

        Dim R As Rectangle = grdCapi.GetCellDisplayRectangle(2, 0, False)

        SelectValueform.ShowDialog(Me)

        ' The value is read after the dialog closes, however it was closed. If the user never
        ' changes it, this is the first value, selected above.
        Return CType(SelectValueform.cboValues.Items(SelectValueform.cboValues.SelectedIndex), Double)

    End Function

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        DisplayDeviceInfo()
    End Sub

    ''' <summary>
    ''' One-shot switch to ChangeToDevice. Each combo is set in cascade order, and its handler
    ''' refills the next combo before that combo's FindStringExact runs. Because the switch runs on
    ''' a later tick, grdRelationships_CellContentClick has already returned before
    ''' DisplayDeviceInfo clears and refills that grid.
    ''' </summary>
    Private Sub tmrChangeDevice_Tick(sender As Object, e As EventArgs) Handles tmrChangeDevice.Tick
        tmrChangeDevice.Stop()
        cboLocation2.SelectedIndex = cboLocation2.FindStringExact(ChangeToDevice.Location2(hs).Trim)
        Threading.Thread.Sleep(100)
        cboLocation1.SelectedIndex = cboLocation1.FindStringExact(ChangeToDevice.Location(hs).Trim)
        Threading.Thread.Sleep(100)
        cboName.SelectedIndex = cboName.FindStringExact(ChangeToDevice.Name(hs).Trim)
    End Sub

    Private Sub grdRelationships_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdRelationships.CellContentClick
        ' Only the "Display" column (index 3) acts, and it takes the reference from column 1. A
        ' reference that returns no device does nothing.
        If e.ColumnIndex = 3 Then
            ChangeToDevice = hs.GetDeviceByRef(CInt(grdRelationships.Rows(e.RowIndex).Cells(1).Value))
            If ChangeToDevice IsNot Nothing Then tmrChangeDevice.Start()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Stores the chosen event name in the settings so the choice persists.
    ''' </summary>
    Private Sub cboEvents_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboEvents.SelectedIndexChanged
        My.Settings.SelectedEvent = cboEvents.Items(cboEvents.SelectedIndex).ToString
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Triggers the event named by the selected item, passing hs.TriggerEvent the item's text.
    ''' </summary>
    Private Sub btnEvent_Click(sender As Object, e As EventArgs) Handles btnEvent.Click
        Log("Event Button Triggering: " & cboEvents.Items(cboEvents.SelectedIndex).ToString)
        hs.TriggerEvent(cboEvents.Items(cboEvents.SelectedIndex).ToString)
    End Sub

    ''' <summary>
    ''' Case-insensitive substring search over the keys of G.colDevices, repeated on every
    ''' keystroke. An empty search box matches every key, since any string contains the empty
    ''' string.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged

        SearchForm.lstSearchResults.Items.Clear()
        For Each s As String In G.colDevices.Keys
            If s.ToUpper.Trim.Contains(txtSearch.Text.ToUpper.Trim) Then
                SearchForm.lstSearchResults.Items.Add(s)
            End If
        Next

        ' The window size is saved on each search keystroke, alongside showing the results.
        My.Settings.FormHeight = Me.Height
        My.Settings.FormWidth = Me.Width
        My.Settings.Save()

        SearchForm.Show()
        ' Focus returns to the search box after the results form is shown, so typing can continue
        ' there.
        txtSearch.Focus()
    End Sub


    Private Sub txtScriptName_TextChanged(sender As Object, e As EventArgs) Handles txtScriptName.TextChanged
        My.Settings.ScriptName = txtScriptName.Text
        My.Settings.Save()
    End Sub

    Private Sub txtScriptParms_TextChanged(sender As Object, e As EventArgs) Handles txtScriptParms.TextChanged
        My.Settings.ScriptParms = txtScriptParms.Text
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The panel stays hidden while hs.RunScriptFunc runs the named script and entry point with the
    ''' parameter text. It is then redrawn so any device changes the script made are shown.
    ''' </summary>
    Private Sub btnRunScript_Click(sender As Object, e As EventArgs) Handles btnRunScript.Click
        pnlDeviceInfo.Hide()
        hs.RunScriptFunc(txtScriptName.Text, txtScriptEntryPoint.Text, txtScriptParms.Text, True, True)
        DisplayDeviceInfo()
        pnlDeviceInfo.Show()
    End Sub

    Private Sub txtScriptEntryPoint_TextChanged(sender As Object, e As EventArgs) Handles txtScriptEntryPoint.TextChanged
        My.Settings.ScriptEntryPoint = txtScriptEntryPoint.Text
        My.Settings.Save()
    End Sub

    Public Function Version() As String
        Dim v As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location)
        Version = v.FileMajorPart & "." & v.FileMinorPart
    End Function


    ''' <summary>
    ''' The index from GetMiscField selects the snippet. Indexes 0 to 12 build an If block around
    ''' MISC_Check for one flag, 13 uses Status_Support and 14 uses Can_Dim. "XXXX" marks where the
    ''' pasted code is to go, and any other index is only logged.
    ''' </summary>
    Private Sub picMisc_Click(sender As Object, e As EventArgs) Handles picMisc.Click
        Dim selObj As Integer = GetMiscField()

        Dim misc As Integer
        Dim miscString As String
        Dim DevName As String
        Dim DevRef As String

        Select Case selObj
            Case 0
                misc = Enums.dvMISC.AUTO_VOICE_COMMAND
                ' The flag's member name is added to "HomeSeerAPI.Enums.dvMisc.", for example
                ' "HomeSeerAPI.Enums.dvMisc.AUTO_VOICE_COMMAND". Visual Basic names ignore case,
                ' so the pasted dvMisc resolves to dvMISC.
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ' In these literals a doubled quote gives one quote character, so the name lands
                ' inside quotes: ...GetDeviceRefByName("Kitchen Light")),... with the rest of the
                ' line following.
                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 1
                misc = Enums.dvMISC.CONTROL_POPUP
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 2
                ' Same template as the cases above, with the HIDDEN flag in the MISC_Check call.
                misc = Enums.dvMISC.HIDDEN
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 3
                misc = Enums.dvMISC.INCLUDE_POWERFAIL
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 4
                misc = Enums.dvMISC.MYHS_DEVICE_CHANGE_NOTIFY
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 5
                misc = Enums.dvMISC.NO_GRAPHICS_DISPLAY
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 6
                misc = Enums.dvMISC.NO_LOG
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 7
                misc = Enums.dvMISC.NO_STATUS_DISPLAY
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 8
                misc = Enums.dvMISC.NO_STATUS_TRIGGER
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 9
                misc = Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 10
                misc = Enums.dvMISC.SHOW_VALUES
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 11
                misc = Enums.dvMISC.STATUS_ONLY
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            Case 12
                misc = Enums.dvMISC.VOICE_COMMAND_CONFIRM
                miscString = "HomeSeerAPI.Enums.dvMisc." & CType(misc, Enums.dvMISC).ToString
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).MISC_Check(@@," & miscString & ") Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            ' Status_Support is a method on the device rather than a MISC flag, so no miscString
            ' is built here.
            Case 13
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).Status_Support(@@) Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).Status_Support(@@) Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            ' Can_Dim, like Status_Support, is called directly on the cast device.
            Case 14
                DevName = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
                DevRef = hs.GetDeviceRefByName(DevName)

                ClipName = "If CType(@@.GetDeviceByRef(@@.GetDeviceRefByName("""
                ClipName &= DevName
                ClipName &= """)),Scheduler.Classes.DeviceClass).Can_Dim(@@) Then"
                ClipName &= vbCrLf
                ClipName &= "    XXXX"
                ClipName &= vbCrLf
                ClipName &= "End If"
                ClipDevRef = "If CType(@@.GetDeviceByRef(" & DevRef.ToString & "),Scheduler.Classes.DeviceClass).Can_Dim(@@) Then"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "    XXXX"
                ClipDevRef &= vbCrLf
                ClipDevRef &= "End If"
                UpdateClipboard()

            ' The Case numbers follow the order of the items added in GetMiscField. An index
            ' outside 0 to 14 gives no snippet and only writes a log line.
            Case Else
                Log("picMisc_Click   Invalid value returned from GetMiscField: " & selObj.ToString)
        End Select

    End Sub

    ''' <summary>
    ''' The order of these items must match the Case numbers in picMisc_Click, and their texts match
    ''' the labels used in lstMisc. The dialog is modal, and the selected index is returned however
    ''' the dialog was closed; it starts at 0, which is the voice command case.
    ''' </summary>
    Private Function GetMiscField() As Integer
        MiscFieldsform.cboMiscFields.Items.Clear()
        MiscFieldsform.cboMiscFields.Items.Add("Voice Command")
        MiscFieldsform.cboMiscFields.Items.Add("Control PopUp")
        MiscFieldsform.cboMiscFields.Items.Add("Hidden")
        MiscFieldsform.cboMiscFields.Items.Add("Include Power Fail")
        MiscFieldsform.cboMiscFields.Items.Add("MyHs Device Change Notify")
        MiscFieldsform.cboMiscFields.Items.Add("No Graphics Display")
        MiscFieldsform.cboMiscFields.Items.Add("No Log")
        MiscFieldsform.cboMiscFields.Items.Add("No Status Display")
        MiscFieldsform.cboMiscFields.Items.Add("No Status Trigger")
        MiscFieldsform.cboMiscFields.Items.Add("Set Does Not Change Last Change")
        MiscFieldsform.cboMiscFields.Items.Add("Show Values")
        MiscFieldsform.cboMiscFields.Items.Add("Status Only")
        MiscFieldsform.cboMiscFields.Items.Add("Voice Command Confirm")
        MiscFieldsform.cboMiscFields.Items.Add("Status Support")
        MiscFieldsform.cboMiscFields.Items.Add("Can Dim")

        MiscFieldsform.cboMiscFields.SelectedIndex = 0
        MiscFieldsform.ShowDialog()
        Return MiscFieldsform.cboMiscFields.SelectedIndex
    End Function


    ''' <summary>
    ''' Shows or hides the one device grid form built at startup instead of creating a new one.
    ''' </summary>
    Private Sub picGridIcon_Click(sender As Object, e As EventArgs) Handles picGridIcon.Click
        If DevicesForm.Visible = True Then
            DevicesForm.Hide()
        Else
            DevicesForm.Show()
        End If
    End Sub

    Private Sub picControlUse_Click(sender As Object, e As EventArgs) Handles picControlUse.Click

        Dim FullControlUse As String
        Dim SelectedItem As String
        ' Without a selection there is no control use to copy, so a message is shown and nothing
        ' changes on the clipboard.
        If lstControlUse.SelectedIndex < 0 Then
            MsgBox("You Must Select a CAPI ControlUse item", MsgBoxStyle.OkOnly, "galteRel")
            Exit Sub
        End If
        SelectedItem = lstControlUse.SelectedItem.ToString
        ' "_Dim=Dim" splits into "_Dim" and "Dim". Element 0 is the enum member name, so it
        ' becomes "ePairControlUse._Dim" in the pasted code.
        Dim s = SelectedItem.Split(Convert.ToChar("="))
        Dim ControlUse As String = s(0)

        FullControlUse = "ePairControlUse." & ControlUse

        Dim DevName As String = (cboLocation2.Text & " " & cboLocation1.Text & " " & cboName.Text).Trim
        Dim DevRef As String = hs.GetDeviceRefByName(DevName)

        ClipDevRef = "Dim cc As CAPIControl = @@.CAPIGetSingleControlByUse(" & DevRef.ToString() & ", " & FullControlUse & ")"
        ' Only _Dim gets two extra lines: ControlValue is set to 50, then the control is passed to
        ' CAPIControlHandler. Other uses paste just the line that fetches the control.
        If ControlUse = "_Dim" Then
            ClipDevRef &= vbCrLf & "cc.ControlValue = 50"
            ClipDevRef &= vbCrLf & "Dim cr as CAPIControlResponse = @@.CAPIControlHandler(cc)"
        End If
        ClipName = "Dim cc As CAPIControl = @@.CAPIGetSingleControlByUse(@@.GetDeviceRefByName(" & Chr(34) & DevName & Chr(34) & "), " & FullControlUse & ")"
        If ControlUse = "_Dim" Then
            ClipName &= vbCrLf & "cc.ControlValue = 50"
            ClipName &= vbCrLf & "Dim cr as CAPIControlResponse = @@.CAPIControlHandler(cc)"
        End If
        UpdateClipboard()
    End Sub

    Friend Sub HandleCommandLine(s As String)
        ' The argument is converted with CInt, so "42" selects device 42. The combos are then set
        ' in cascade order, as in tmrChangeDevice_Tick.
        Dim DevRef As Integer = CInt(s)

        Dim dv As DeviceClass = hs.GetDeviceByRef(DevRef)
        cboLocation2.SelectedIndex = cboLocation2.FindStringExact(dv.Location2(hs).Trim)
        Threading.Thread.Sleep(100)
        cboLocation1.SelectedIndex = cboLocation1.FindStringExact(dv.Location(hs).Trim)
        Threading.Thread.Sleep(100)
        cboName.SelectedIndex = cboName.FindStringExact(dv.Name(hs).Trim)
        ' Returns the window to its normal size so the chosen device is visible.
        Me.WindowState = FormWindowState.Normal
    End Sub
End Class
