' Serves a settings page for a plugin taken from the host application. It fills form controls from
' stored values on the first request and writes them back when a save button is posted. Page_Load
' sets the host and plugin fields on every request, because each click handler runs after it and
' needs them. Four tab buttons share AllButtonsOff, which hides every panel before one is shown.
' Values are stored as strings under section/key pairs: checkboxes as "1"/"0", month choices as a
' twelve-character flag string, and dropdown choices as an index or as item text.
Imports System.Net
Imports Scheduler

Partial Public Class Options
    Inherits System.Web.UI.Page

    ' This functions handle the general settings-
    '  Udp Port, selected network interface, receive timeout

    Friend hs As Scheduler.hsapplication
    ''' <summary>
    ''' Both fields are assigned at the top of every Page_Load, postbacks included, so any event
    ''' handler below can use them; they are not kept between requests.
    ''' </summary>
    Friend thePlugin As HSPI_TENHSECM12XX.HSPI

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim SelectedNetwork As String
        Dim BillPeriod As String


        Dim MyPage As Options
        ' sender is the page raising Load, so MyPage is this same instance; the host object must
        ' already be in the request's Context.Items under "Content" before the page runs.
        MyPage = sender
        hs = MyPage.Context.Items("Content")
        thePlugin = hs.Plugin("tenHsEcm12xx")


        ' The form is filled only on the first GET. On a postback, view state holds what the user
        ' typed, and the save handlers read that; reloading here would overwrite the edits with
        ' stored values and add the dropdown items a second time.
        If Not (Page.IsPostBack) Then

            ' Opens with every panel hidden and every tab button black, so only the tab buttons
            ' show until one is clicked.
            AllButtonsOff()

            Dim NetEnergyCalc As String
            NetEnergyCalc = thePlugin.GetSetting("General", "NetEnergyCalc")
            ' Stored codes map to the radios as 1 = Ch1, 2 = Ch2, 3 = both; btnGeneralSave_Click
            ' writes the same codes back. Any other value leaves all three unchecked and is only
            ' logged.
            If NetEnergyCalc = "1" Then
                radNetEnergyCh1.Checked = True
            ElseIf NetEnergyCalc = "2" Then
                radNetEnergyCh2.Checked = True
            ElseIf NetEnergyCalc = "3" Then
                radNetEnergyBoth.Checked = True
            Else
                hs.WriteLog("tenHsEcm12xx", "Invalid Setting NetEnergyCalc=" & thePlugin.GetSetting("General", "NetEnergyCalc"))
            End If

            ' Only the position of each item is saved as GeneratedEnergy, so this order is part of
            ' the stored format: index 0 is "None", 1–6 are Ch1–Ch6 and 7–21 are Aux1–Aux15.
            ' Reordering or inserting items would change what old saved indexes mean.
            ddlGeneratedEnergy.Items.Add("None")
            ddlGeneratedEnergy.Items.Add("Ch1")
            ddlGeneratedEnergy.Items.Add("Ch2")
            ddlGeneratedEnergy.Items.Add("Ch3")
            ddlGeneratedEnergy.Items.Add("Ch4")
            ddlGeneratedEnergy.Items.Add("Ch5")
            ddlGeneratedEnergy.Items.Add("Ch6")
            ddlGeneratedEnergy.Items.Add("Aux1")
            ddlGeneratedEnergy.Items.Add("Aux2")
            ddlGeneratedEnergy.Items.Add("Aux3")
            ddlGeneratedEnergy.Items.Add("Aux4")
            ddlGeneratedEnergy.Items.Add("Aux5")
            ddlGeneratedEnergy.Items.Add("Aux6")
            ddlGeneratedEnergy.Items.Add("Aux7")
            ddlGeneratedEnergy.Items.Add("Aux8")
            ddlGeneratedEnergy.Items.Add("Aux9")
            ddlGeneratedEnergy.Items.Add("Aux10")
            ddlGeneratedEnergy.Items.Add("Aux11")
            ddlGeneratedEnergy.Items.Add("Aux12")
            ddlGeneratedEnergy.Items.Add("Aux13")
            ddlGeneratedEnergy.Items.Add("Aux14")
            ddlGeneratedEnergy.Items.Add("Aux15")
            ' CInt needs a numeric string and throws on anything else; a stored "8" selects index
            ' 8, which is "Aux2".
            ddlGeneratedEnergy.SelectedIndex = CInt(thePlugin.GetSetting("General", "GeneratedEnergy"))




            ' ****************** Trigger setting *************************
            txtTriggersAcVoltage.Text = thePlugin.GetSetting("Triggers", "AcVolts")
            txtTriggersEnergyThisMonth.Text = thePlugin.GetSetting("Triggers", "EnergyThisMonth")
            ' Trigger thresholds are shown as raw text; btnTriggersSave_Click writes each box back
            ' under the same key, so the key lists in the two methods must stay matched.
            txtTriggersCh1Watts.Text = thePlugin.GetSetting("Triggers", "Ch1Watts")
            txtTriggersCh1PolarWatts.Text = thePlugin.GetSetting("Triggers", "Ch1PolarWatts")
            txtTriggersCh1Amps.Text = thePlugin.GetSetting("Triggers", "Ch1Amps")
            txtTriggersCh2Watts.Text = thePlugin.GetSetting("Triggers", "Ch2Watts")
            txtTriggersCh2PolarWatts.Text = thePlugin.GetSetting("Triggers", "Ch2PolarWatts")
            txtTriggersCh2Amps.Text = thePlugin.GetSetting("Triggers", "Ch2Amps")
            txtTriggersAux1Watts.Text = thePlugin.GetSetting("Triggers", "Aux1Watts")
            txtTriggersAux2Watts.Text = thePlugin.GetSetting("Triggers", "Aux2Watts")
            txtTriggersAux3Watts.Text = thePlugin.GetSetting("Triggers", "Aux3Watts")
            txtTriggersAux4Watts.Text = thePlugin.GetSetting("Triggers", "Aux4Watts")
            txtTriggersAux5Watts.Text = thePlugin.GetSetting("Triggers", "Aux5Watts")

            ' Second group (AcVolts2, Ch3, Ch4, Aux6–Aux10), loaded from the same "Triggers"
            ' section as the first group.
            txtTriggersAcVoltage2.Text = thePlugin.GetSetting("Triggers", "AcVolts2")
            txtTriggersCh3Watts.Text = thePlugin.GetSetting("Triggers", "Ch3Watts")
            txtTriggersCh3PolarWatts.Text = thePlugin.GetSetting("Triggers", "Ch3PolarWatts")
            txtTriggersCh3Amps.Text = thePlugin.GetSetting("Triggers", "Ch3Amps")
            txtTriggersCh4Watts.Text = thePlugin.GetSetting("Triggers", "Ch4Watts")
            txtTriggersCh4PolarWatts.Text = thePlugin.GetSetting("Triggers", "Ch4PolarWatts")
            txtTriggersCh4Amps.Text = thePlugin.GetSetting("Triggers", "Ch4Amps")

            txtTriggersAux6Watts.Text = thePlugin.GetSetting("Triggers", "Aux6Watts")
            txtTriggersAux7Watts.Text = thePlugin.GetSetting("Triggers", "Aux7Watts")
            txtTriggersAux8Watts.Text = thePlugin.GetSetting("Triggers", "Aux8Watts")
            txtTriggersAux9Watts.Text = thePlugin.GetSetting("Triggers", "Aux9Watts")
            txtTriggersAux10Watts.Text = thePlugin.GetSetting("Triggers", "Aux10Watts")


            txtGeneralUdpPort.Text = thePlugin.GetSetting("General", "UdpPort")
            txtRefresh.Text = thePlugin.GetSetting("General", "Refresh")
            ' Only the exact string "1" checks the box; empty, "0" or anything else leaves it
            ' unchecked.
            If (thePlugin.GetSetting("General", "SavePoints") = "1") Then
                chkSavePoints.Checked = True
            Else
                chkSavePoints.Checked = False
            End If


            Dim allNics() As String
            Dim nicIndex As Integer
            ' The list holds the machine's IPv4 addresses followed by a final "Any" entry, so it
            ' always has at least one item.
            allNics = GetIpAddresses()
            For nicIndex = 0 To allNics.Length - 1
                ddlNetworkInterface.Items.Add(allNics(nicIndex))
            Next nicIndex

            SelectedNetwork = thePlugin.GetSetting("General", "SelectedNetworkInterface")
            ' Check to see if the SelectedNetwork is in the list
            If ddlNetworkInterface.Items.IndexOf(ddlNetworkInterface.Items.FindByText(SelectedNetwork)) >= 0 Then
                ddlNetworkInterface.SelectedIndex = ddlNetworkInterface.Items.IndexOf(ddlNetworkInterface.Items.FindByText(SelectedNetwork))
            Else
                ddlNetworkInterface.SelectedIndex = 0
            End If

            txtReceiveTimeout.Text = thePlugin.GetSetting("General", "ReceiveTimeout")
            txtChartRefreshRate.Text = thePlugin.GetSetting("General", "ChartRefreshRate")


            ' Device names are shown as stored; Button2_Click compares each box with the stored
            ' value to decide whether a device must be renamed.
            txtCh1Name.Text = thePlugin.GetSetting("DeviceNames", "Ch1")
            txtCh2Name.Text = thePlugin.GetSetting("DeviceNames", "Ch2")

            txtAux1Name.Text = thePlugin.GetSetting("DeviceNames", "Aux1")
            txtAux2Name.Text = thePlugin.GetSetting("DeviceNames", "Aux2")
            txtAux3Name.Text = thePlugin.GetSetting("DeviceNames", "Aux3")
            txtAux4Name.Text = thePlugin.GetSetting("DeviceNames", "Aux4")
            txtAux5Name.Text = thePlugin.GetSetting("DeviceNames", "Aux5")


            txtCh3Name.Text = thePlugin.GetSetting("DeviceNames", "Ch3")
            txtCh4Name.Text = thePlugin.GetSetting("DeviceNames", "Ch4")

            txtAux6Name.Text = thePlugin.GetSetting("DeviceNames", "Aux6")
            txtAux7Name.Text = thePlugin.GetSetting("DeviceNames", "Aux7")
            txtAux8Name.Text = thePlugin.GetSetting("DeviceNames", "Aux8")
            txtAux9Name.Text = thePlugin.GetSetting("DeviceNames", "Aux9")
            txtAux10Name.Text = thePlugin.GetSetting("DeviceNames", "Aux10")

            Dim I As Integer
            ' Days 1 to 28 only, so the chosen day exists in every month.
            For I = 1 To 28
                ddlDayOfMonth.Items.Add(I.ToString)
            Next


            ' The item at index n holds the text n+1, so a stored "15" gives index 14, which
            ' displays "15". The value must be numeric and between 1 and 28 to hit a real item.
            ddlDayOfMonth.SelectedIndex = CInt(thePlugin.GetSetting("MonthlyEnergy", "FirstDayOfMonth")) - 1

            ' The flag string holds one character per month, January first; "1" checks the box.
            ' "110000000011" checks Jan, Feb, Nov and Dec. Substring throws if the stored string
            ' has fewer than twelve characters.
            BillPeriod = thePlugin.GetSetting("BillPeriod1", "Months")
            If (BillPeriod.Substring(0, 1) = "1") Then
                ChkJan1.Checked = True
            Else
                ChkJan1.Checked = False
            End If
            If (BillPeriod.Substring(1, 1) = "1") Then
                ChkFeb1.Checked = True
            Else
                ChkFeb1.Checked = False
            End If
            If (BillPeriod.Substring(2, 1) = "1") Then
                ChkMar1.Checked = True
            Else
                ChkMar1.Checked = False
            End If
            If (BillPeriod.Substring(3, 1) = "1") Then
                ChkApr1.Checked = True
            Else
                ChkApr1.Checked = False
            End If
            If (BillPeriod.Substring(4, 1) = "1") Then
                ChkMay1.Checked = True
            Else
                ChkMay1.Checked = False
            End If
            If (BillPeriod.Substring(5, 1) = "1") Then
                ChkJun1.Checked = True
            Else
                ChkJun1.Checked = False
            End If
            If (BillPeriod.Substring(6, 1) = "1") Then
                ChkJul1.Checked = True
            Else
                ChkJul1.Checked = False
            End If
            If (BillPeriod.Substring(7, 1) = "1") Then
                ChkAug1.Checked = True
            Else
                ChkAug1.Checked = False
            End If
            If (BillPeriod.Substring(8, 1) = "1") Then
                ChkSep1.Checked = True
            Else
                ChkSep1.Checked = False
            End If
            If (BillPeriod.Substring(9, 1) = "1") Then
                ChkOct1.Checked = True
            Else
                ChkOct1.Checked = False
            End If
            If (BillPeriod.Substring(10, 1) = "1") Then
                ChkNov1.Checked = True
            Else
                ChkNov1.Checked = False
            End If
            If (BillPeriod.Substring(11, 1) = "1") Then
                ChkDec1.Checked = True
            Else
                ChkDec1.Checked = False
            End If
            ' Same twelve-flag layout for the second period. Nothing here stops a month from being
            ' checked in both periods or in neither.
            BillPeriod = thePlugin.GetSetting("BillPeriod2", "Months")
            If (BillPeriod.Substring(0, 1) = "1") Then
                ChkJan2.Checked = True
            Else
                ChkJan2.Checked = False
            End If
            If (BillPeriod.Substring(1, 1) = "1") Then
                ChkFeb2.Checked = True
            Else
                ChkFeb2.Checked = False
            End If
            If (BillPeriod.Substring(2, 1) = "1") Then
                ChkMar2.Checked = True
            Else
                ChkMar2.Checked = False
            End If
            If (BillPeriod.Substring(3, 1) = "1") Then
                ChkApr2.Checked = True
            Else
                ChkApr2.Checked = False
            End If
            If (BillPeriod.Substring(4, 1) = "1") Then
                ChkMay2.Checked = True
            Else
                ChkMay2.Checked = False
            End If
            If (BillPeriod.Substring(5, 1) = "1") Then
                ChkJun2.Checked = True
            Else
                ChkJun2.Checked = False
            End If
            If (BillPeriod.Substring(6, 1) = "1") Then
                ChkJul2.Checked = True
            Else
                ChkJul2.Checked = False
            End If
            If (BillPeriod.Substring(7, 1) = "1") Then
                ChkAug2.Checked = True
            Else
                ChkAug2.Checked = False
            End If
            If (BillPeriod.Substring(8, 1) = "1") Then
                ChkSep2.Checked = True
            Else
                ChkSep2.Checked = False
            End If
            If (BillPeriod.Substring(9, 1) = "1") Then
                ChkOct2.Checked = True
            Else
                ChkOct2.Checked = False
            End If
            If (BillPeriod.Substring(10, 1) = "1") Then
                ChkNov2.Checked = True
            Else
                ChkNov2.Checked = False
            End If
            If (BillPeriod.Substring(11, 1) = "1") Then
                ChkDec2.Checked = True
            Else
                ChkDec2.Checked = False
            End If

            txtKwh11.Text = thePlugin.GetSetting("BillPeriod1", "Kwh1")
            txtKwh12.Text = thePlugin.GetSetting("BillPeriod1", "Kwh2")
            ' The tier labels repeat the kWh limits next to the tiers that start there; the
            ' TextChanged handlers keep them in step after the user edits the boxes.
            lblTier12.Text = txtKwh11.Text
            lblTier13.Text = txtKwh12.Text

            txtKwh21.Text = thePlugin.GetSetting("BillPeriod2", "Kwh1")
            txtKwh22.Text = thePlugin.GetSetting("BillPeriod2", "Kwh2")
            lblTier22.Text = txtKwh21.Text
            lblTier23.Text = txtKwh22.Text

            txtCents11.Text = thePlugin.GetSetting("BillPeriod1", "Cents1")
            txtCents12.Text = thePlugin.GetSetting("BillPeriod1", "Cents2")
            txtCents13.Text = thePlugin.GetSetting("BillPeriod1", "Cents3")

            txtCents21.Text = thePlugin.GetSetting("BillPeriod2", "Cents1")
            txtCents22.Text = thePlugin.GetSetting("BillPeriod2", "Cents2")
            txtCents23.Text = thePlugin.GetSetting("BillPeriod2", "Cents3")
            txtFixed1.Text = thePlugin.GetSetting("BillPeriod1", "Fixed")
            txtFixed2.Text = thePlugin.GetSetting("BillPeriod2", "Fixed")
        End If

    End Sub

    ''' <summary>
    ''' Tab handler: resets all tabs, then highlights this button and shows its panel. The General,
    ''' Names and Energy tabs work the same way.
    ''' </summary>
    Protected Sub btnTriggers_Click(sender As Object, e As EventArgs) Handles btnTriggers.Click

        AllButtonsOff()

        btnTriggers.ForeColor = Drawing.Color.Blue
        pnlTriggers.Visible = True
    End Sub

    ''' <summary>
    ''' Writes every trigger box as typed, with no validation; an empty box is saved as an empty
    ''' string.
    ''' </summary>
    Protected Sub btnTriggersSave_Click(sender As Object, e As EventArgs) Handles btnTriggersSave.Click

        thePlugin.SaveSetting("Triggers", "AcVolts", txtTriggersAcVoltage.Text)
        thePlugin.SaveSetting("Triggers", "EnergyThisMonth", txtTriggersEnergyThisMonth.Text)
        thePlugin.SaveSetting("Triggers", "Ch1Watts", txtTriggersCh1Watts.Text)
        thePlugin.SaveSetting("Triggers", "Ch1PolarWatts", txtTriggersCh1PolarWatts.Text)
        thePlugin.SaveSetting("Triggers", "Ch1Amps", txtTriggersCh1Amps.Text)
        thePlugin.SaveSetting("Triggers", "Ch2Watts", txtTriggersCh2Watts.Text)
        thePlugin.SaveSetting("Triggers", "Ch2PolarWatts", txtTriggersCh2PolarWatts.Text)
        thePlugin.SaveSetting("Triggers", "Ch2Amps", txtTriggersCh2Amps.Text)
        thePlugin.SaveSetting("Triggers", "Aux1Watts", txtTriggersAux1Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux2Watts", txtTriggersAux2Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux3Watts", txtTriggersAux3Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux4Watts", txtTriggersAux4Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux5Watts", txtTriggersAux5Watts.Text)


        thePlugin.SaveSetting("Triggers", "AcVolts2", txtTriggersAcVoltage2.Text)
        thePlugin.SaveSetting("Triggers", "Ch3Watts", txtTriggersCh3Watts.Text)
        thePlugin.SaveSetting("Triggers", "Ch3PolarWatts", txtTriggersCh3PolarWatts.Text)
        thePlugin.SaveSetting("Triggers", "Ch3Amps", txtTriggersCh3Amps.Text)
        thePlugin.SaveSetting("Triggers", "Ch4Watts", txtTriggersCh4Watts.Text)
        thePlugin.SaveSetting("Triggers", "Ch4PolarWatts", txtTriggersCh4PolarWatts.Text)
        thePlugin.SaveSetting("Triggers", "Ch4Amps", txtTriggersCh4Amps.Text)


        thePlugin.SaveSetting("Triggers", "Aux6Watts", txtTriggersAux6Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux7Watts", txtTriggersAux7Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux8Watts", txtTriggersAux8Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux9Watts", txtTriggersAux9Watts.Text)
        thePlugin.SaveSetting("Triggers", "Aux10Watts", txtTriggersAux10Watts.Text)

        ' Runs after all the writes. The names save also calls LoadSettings, but the general and
        ' energy saves do not.
        thePlugin.LoadSettings()
        AllButtonsOff()

    End Sub

    ''' <summary>
    ''' Response.Redirect ends processing of this request, so nothing after it runs.
    ''' </summary>
    Private Sub btnReturn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReturn.Click
        AllButtonsOff()
        Response.Redirect("/stat")
    End Sub

    ''' <summary>
    ''' Hides all four panels and turns every tab button black. Each tab handler calls this before
    ''' showing its own panel, and each save calls it so the page goes back to the closed state.
    ''' </summary>
    Private Sub AllButtonsOff()
        btnReturn.ForeColor = System.Drawing.Color.Black
        btnTriggers.ForeColor = System.Drawing.Color.Black
        pnlTriggers.Visible = False


        pnlGeneral.Visible = False
        btnGeneral.ForeColor = System.Drawing.Color.Black

        pnlNames.Visible = False
        btnNames.ForeColor = System.Drawing.Color.Black

        pnlEnergy.Visible = False
        btnEnergy.ForeColor = System.Drawing.Color.Black

    End Sub

    Private Function GetIpAddresses() As String()
        Dim LocalIp As IPHostEntry
        Dim IPAddresses() As IPAddress
        Dim ipAddressIndex As Integer
        Dim isInterestingIp As Boolean
        Dim interestingIndex As Integer
        Dim allInterestingAddress() As String

        ' Resolves this machine's own host name through DNS; a failed lookup throws, and nothing
        ' here catches it.
        LocalIp = Dns.GetHostEntry(Dns.GetHostName)
        IPAddresses = LocalIp.AddressList
        interestingIndex = 0
        ' Starts as Nothing. VB's ReDim Preserve on a Nothing array creates a new one, so the
        ' first match makes a one-element array and each later match grows it by one.
        allInterestingAddress = Nothing
        For ipAddressIndex = 0 To IPAddresses.GetUpperBound(0)

            'We are interersted in only ipV4.
            isInterestingIp = (IPAddresses(ipAddressIndex).AddressFamily.ToString.Trim = "InterNetwork")

            ' AddressFamily.InterNetwork is the IPv4 family, so IPv6 and other entries are
            ' skipped.
            If isInterestingIp Then
                ReDim Preserve allInterestingAddress(interestingIndex)
                allInterestingAddress(interestingIndex) = IPAddresses(ipAddressIndex).ToString
                interestingIndex += 1
            End If

        Next ipAddressIndex

        ' interestingIndex equals the number of IPv4 addresses found, so this adds one slot past
        ' them for "Any": with two addresses the array grows to indexes 0..2 and "Any" goes at 2.
        ReDim Preserve allInterestingAddress(interestingIndex)
        allInterestingAddress(interestingIndex) = "Any"

        Return allInterestingAddress
    End Function


    Private Sub btnGeneral_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGeneral.Click
        AllButtonsOff()

        btnGeneral.ForeColor = Drawing.Color.Blue
        pnlGeneral.Visible = True
        ' Hides the confirmation shown by btnResetNetEnergy_Click, so it only appears straight
        ' after a reset.
        lblNetEnergyReset.Visible = False

    End Sub

    Private Sub btnGeneralSave_Click(sender As Object, e As EventArgs) Handles btnGeneralSave.Click


        ' Port, refresh, timeout and chart-rate values are stored as typed text, without parsing
        ' or range checks.
        thePlugin.SaveSetting("General", "UdpPort", txtGeneralUdpPort.Text)
        thePlugin.SaveSetting("General", "Refresh", txtRefresh.Text)

        If chkSavePoints.Checked Then
            thePlugin.SaveSetting("General", "SavePoints", "1")
        Else
            thePlugin.SaveSetting("General", "SavePoints", "0")
        End If

        ' Saves the item text (an address or "Any") rather than the index, because the address
        ' list can differ the next time it is built; Page_Load matches the text again and falls
        ' back to index 0.
        thePlugin.SaveSetting("General", "SelectedNetworkInterface", ddlNetworkInterface.Items.Item(ddlNetworkInterface.SelectedIndex).Text)
        thePlugin.SaveSetting("General", "ReceiveTimeout", txtReceiveTimeout.Text)
        thePlugin.SaveSetting("General", "ChartRefreshRate", txtChartRefreshRate.Text)


        ' If no radio is checked, as happens after Page_Load found an invalid code, nothing is
        ' written and the old value stays.
        If (radNetEnergyCh1.Checked = True) Then
            thePlugin.SaveSetting("General", "NetEnergyCalc", "1")
        ElseIf radNetEnergyCh2.Checked = True Then
            thePlugin.SaveSetting("General", "NetEnergyCalc", "2")
        ElseIf radNetEnergyBoth.Checked = True Then
            thePlugin.SaveSetting("General", "NetEnergyCalc", "3")
        End If

        ' Stores the position, not the text, of the chosen source; see the item order built in
        ' Page_Load.
        thePlugin.SaveSetting("General", "GeneratedEnergy", CStr(ddlGeneratedEnergy.SelectedIndex))

        AllButtonsOff()

    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        AllButtonsOff()
        ' Sends the browser to the chart page in the plugin's folder.
        Response.Redirect("\tenHsEcm12xx\Chart01.aspx")
    End Sub

    Protected Sub btnNames_Click(sender As Object, e As EventArgs) Handles btnNames.Click
        AllButtonsOff()

        btnNames.ForeColor = Drawing.Color.Blue
        pnlNames.Visible = True

    End Sub


    Protected Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Each channel goes through UpdateDeviceName on its own. A failure there is caught and
        ' logged inside that method, so the remaining channels are still processed and
        ' LoadSettings still runs.
        UpdateDeviceName("DeviceNames", "Ch1", txtCh1Name.Text)
        UpdateDeviceName("DeviceNames", "Ch2", txtCh2Name.Text)
        UpdateDeviceName("DeviceNames", "Aux1", txtAux1Name.Text)
        UpdateDeviceName("DeviceNames", "Aux2", txtAux2Name.Text)
        UpdateDeviceName("DeviceNames", "Aux3", txtAux3Name.Text)
        UpdateDeviceName("DeviceNames", "Aux4", txtAux4Name.Text)
        UpdateDeviceName("DeviceNames", "Aux5", txtAux5Name.Text)
        UpdateDeviceName("DeviceNames", "Ch3", txtCh3Name.Text)
        UpdateDeviceName("DeviceNames", "Ch4", txtCh4Name.Text)
        UpdateDeviceName("DeviceNames", "Aux6", txtAux6Name.Text)
        UpdateDeviceName("DeviceNames", "Aux7", txtAux7Name.Text)
        UpdateDeviceName("DeviceNames", "Aux8", txtAux8Name.Text)
        UpdateDeviceName("DeviceNames", "Aux9", txtAux9Name.Text)
        UpdateDeviceName("DeviceNames", "Aux10", txtAux10Name.Text)
        thePlugin.LoadSettings()
        AllButtonsOff()

    End Sub
    ''' <summary>
    ''' Renames the host device for one channel when the trimmed new name differs from the stored
    ''' one. The device is found by its current full name, which is the plugin prefix plus the old
    ''' stored name. The setting is saved only after the rename succeeds, so any exception along the
    ''' way leaves the stored name as it was. An unchanged name, or one that differs only by
    ''' surrounding spaces, does nothing.
    ''' </summary>
    Private Sub UpdateDeviceName(section As String, Channel As String, NewName As String)
        Dim DeviceID As Integer
        Dim OldName As String

        Try
            NewName = NewName.Trim
            OldName = thePlugin.GetSetting(section, Channel)
            If OldName <> NewName Then
                ' The lookup depends on the device name still matching the prefix plus the stored
                ' old name; if the device was renamed elsewhere, the lookup no longer finds it.
                DeviceID = hs.GetDeviceRefByName("tenHsEcm12xx " & OldName)
                Dim DeviceMember As Scheduler.Classes.DeviceClass
                DeviceMember = hs.GetDeviceByRef(DeviceID)
                DeviceMember.Name = NewName
                ' This write runs last, so it is skipped whenever the lookup or the rename throws.
                thePlugin.SaveSetting(section, Channel, NewName)
            End If
        Catch ex As Exception
            ' The message and any inner exception message are logged; the exception is not
            ' rethrown, so the page carries on.
            hs.WriteLog("tenHsEcm12xx", "Exception Updating a Device Name")
            hs.WriteLog("tenHsEcm12xx", "  " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                hs.WriteLog("tenHsEcm12xx", "  " & ex.InnerException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Saves both billing periods. Each set of twelve checkboxes becomes a flag string in
    ''' January-to-December order, the same layout Page_Load reads. For example, Jan, Feb, Nov and
    ''' Dec checked gives "110000000011".
    ''' </summary>
    Protected Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        Dim BillingPeriod As String

        BillingPeriod = ""
        If (ChkJan1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkFeb1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkMar1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkApr1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkMay1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkJun1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkJul1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkAug1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkSep1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkOct1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkNov1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkDec1.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If

        thePlugin.SaveSetting("BillPeriod1", "Months", BillingPeriod)


        ' Resets the builder so the second period's flags don't append to the first period's
        ' twelve.
        BillingPeriod = ""
        If (ChkJan2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkFeb2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkMar2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkApr2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkMay2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkJun2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkJul2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkAug2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkSep2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkOct2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkNov2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If
        If (ChkDec2.Checked = True) Then
            BillingPeriod = BillingPeriod & "1"
        Else
            BillingPeriod = BillingPeriod & "0"
        End If

        thePlugin.SaveSetting("BillPeriod2", "Months", BillingPeriod)

        ' Kwh1 and Kwh2 are the two limits between the three price tiers, and Cents1–Cents3 are
        ' the matching rates. All are stored as typed text.
        thePlugin.SaveSetting("BillPeriod1", "Kwh1", txtKwh11.Text)
        thePlugin.SaveSetting("BillPeriod1", "Kwh2", txtKwh12.Text)
        thePlugin.SaveSetting("BillPeriod2", "Kwh1", txtKwh21.Text)
        thePlugin.SaveSetting("BillPeriod2", "Kwh2", txtKwh22.Text)

        thePlugin.SaveSetting("BillPeriod1", "Cents1", txtCents11.Text)
        thePlugin.SaveSetting("BillPeriod1", "Cents2", txtCents12.Text)
        thePlugin.SaveSetting("BillPeriod1", "Cents3", txtCents13.Text)
        thePlugin.SaveSetting("BillPeriod2", "Cents1", txtCents21.Text)
        thePlugin.SaveSetting("BillPeriod2", "Cents2", txtCents22.Text)
        thePlugin.SaveSetting("BillPeriod2", "Cents3", txtCents23.Text)

        thePlugin.SaveSetting("BillPeriod1", "Fixed", txtFixed1.Text)
        thePlugin.SaveSetting("BillPeriod2", "Fixed", txtFixed2.Text)
        ' ddlDayOfMonth.Text returns the selected item's value, which equals its text "1".."28",
        ' so Page_Load can subtract 1 to get the index back.
        thePlugin.SaveSetting("MonthlyEnergy", "FirstDayOfMonth", ddlDayOfMonth.Text)

        AllButtonsOff()

    End Sub



    Protected Sub btnEnergy_Click(sender As Object, e As EventArgs) Handles btnEnergy.Click
        AllButtonsOff()

        btnEnergy.ForeColor = Drawing.Color.Blue
        pnlEnergy.Visible = True
    End Sub

    ''' <summary>
    ''' Copies the first-period first limit into the label that opens tier 2. This runs on a
    ''' postback when the text has changed, before the clicked button's handler.
    ''' </summary>
    Protected Sub txtKwh11_TextChanged(sender As Object, e As EventArgs) Handles txtKwh11.TextChanged
        lblTier12.Text = txtKwh11.Text
    End Sub

    Protected Sub txtKwh12_TextChanged(sender As Object, e As EventArgs) Handles txtKwh12.TextChanged
        lblTier13.Text = txtKwh12.Text
    End Sub

    Protected Sub txtKwh21_TextChanged(sender As Object, e As EventArgs) Handles txtKwh21.TextChanged
        lblTier22.Text = txtKwh21.Text
    End Sub

    Protected Sub txtKwh22_TextChanged(sender As Object, e As EventArgs) Handles txtKwh22.TextChanged
        lblTier23.Text = txtKwh22.Text
    End Sub

    ''' <summary>
    ''' Only sets a "Restart" flag under "ThisMonth" and shows a confirmation; it resets no totals
    ''' itself.
    ''' </summary>
    Protected Sub btnResetNetEnergy_Click(sender As Object, e As EventArgs) Handles btnResetNetEnergy.Click
        thePlugin.SaveSetting("ThisMonth", "Restart", "1")
        lblNetEnergyReset.Visible = True
    End Sub
End Class
