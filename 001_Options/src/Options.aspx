<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Options.aspx.vb" Inherits="Options.Options" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>tenHsEcm12xx Options</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlButtons" runat="server">
            <asp:Button ID="btnReturn" runat="server" Text="Return" />
            <asp:Button ID="btnGeneral" runat="server" Text="General" />
            <asp:Button ID="btnTriggers" runat="server" Text="Triggers" />
            <asp:Button ID="btnNames" runat="server" Text="Names" />
            <asp:Button ID="btnEnergy" runat="server" Text="Energy" />
            <asp:Button ID="Button1" runat="server" Text="Charts" />
        </asp:Panel>
        <asp:Panel ID="pnlTriggers" runat="server" Visible="false">
            <h3>Triggers: the change a reading must make before its device is updated</h3>
            <table>
                <tr><td>AC Volts ECM 1</td><td><asp:TextBox ID="txtTriggersAcVoltage" runat="server" Columns="8" /></td></tr>
                <tr><td>Energy This Month (kWh)</td><td><asp:TextBox ID="txtTriggersEnergyThisMonth" runat="server" Columns="8" /></td></tr>
                <tr><td>AC Volts ECM 2</td><td><asp:TextBox ID="txtTriggersAcVoltage2" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch1 Watts</td><td><asp:TextBox ID="txtTriggersCh1Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch1 Polar Watts</td><td><asp:TextBox ID="txtTriggersCh1PolarWatts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch1 Amps</td><td><asp:TextBox ID="txtTriggersCh1Amps" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch2 Watts</td><td><asp:TextBox ID="txtTriggersCh2Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch2 Polar Watts</td><td><asp:TextBox ID="txtTriggersCh2PolarWatts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch2 Amps</td><td><asp:TextBox ID="txtTriggersCh2Amps" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux1 Watts</td><td><asp:TextBox ID="txtTriggersAux1Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux2 Watts</td><td><asp:TextBox ID="txtTriggersAux2Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux3 Watts</td><td><asp:TextBox ID="txtTriggersAux3Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux4 Watts</td><td><asp:TextBox ID="txtTriggersAux4Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux5 Watts</td><td><asp:TextBox ID="txtTriggersAux5Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch3 Watts</td><td><asp:TextBox ID="txtTriggersCh3Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch3 Polar Watts</td><td><asp:TextBox ID="txtTriggersCh3PolarWatts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch3 Amps</td><td><asp:TextBox ID="txtTriggersCh3Amps" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch4 Watts</td><td><asp:TextBox ID="txtTriggersCh4Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch4 Polar Watts</td><td><asp:TextBox ID="txtTriggersCh4PolarWatts" runat="server" Columns="8" /></td></tr>
                <tr><td>Ch4 Amps</td><td><asp:TextBox ID="txtTriggersCh4Amps" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux6 Watts</td><td><asp:TextBox ID="txtTriggersAux6Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux7 Watts</td><td><asp:TextBox ID="txtTriggersAux7Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux8 Watts</td><td><asp:TextBox ID="txtTriggersAux8Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux9 Watts</td><td><asp:TextBox ID="txtTriggersAux9Watts" runat="server" Columns="8" /></td></tr>
                <tr><td>Aux10 Watts</td><td><asp:TextBox ID="txtTriggersAux10Watts" runat="server" Columns="8" /></td></tr>
            </table>
            <asp:Button ID="btnTriggersSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Panel ID="pnlGeneral" runat="server" Visible="false">
            <h3>General</h3>
            <table>
                <tr><td>UDP port</td><td><asp:TextBox ID="txtGeneralUdpPort" runat="server" Columns="8" /></td></tr>
                <tr><td>Network interface</td><td><asp:DropDownList ID="ddlNetworkInterface" runat="server" /></td></tr>
                <tr><td>Receive timeout (seconds)</td><td><asp:TextBox ID="txtReceiveTimeout" runat="server" Columns="8" /></td></tr>
                <tr><td>Refresh (seconds)</td><td><asp:TextBox ID="txtRefresh" runat="server" Columns="8" /></td></tr>
                <tr><td>Save chart points</td><td><asp:CheckBox ID="chkSavePoints" runat="server" /></td></tr>
                <tr><td>Chart refresh rate (seconds)</td><td><asp:TextBox ID="txtChartRefreshRate" runat="server" Columns="8" /></td></tr>
            </table>
            <asp:Panel ID="Panel1" runat="server" GroupingText="Net energy">
                <asp:RadioButton ID="radNetEnergyCh1" runat="server" GroupName="NetEnergy" Text="Ch1" />
                <asp:RadioButton ID="radNetEnergyCh2" runat="server" GroupName="NetEnergy" Text="Ch2" />
                <asp:RadioButton ID="radNetEnergyBoth" runat="server" GroupName="NetEnergy" Text="Ch1 and Ch2" />
                <asp:Button ID="btnResetNetEnergy" runat="server" Text="Reset net energy" />
                <asp:Label ID="lblNetEnergyReset" runat="server" Text="Net energy will be reset." Visible="false" />
            </asp:Panel>
            <p>Generated energy <asp:DropDownList ID="ddlGeneratedEnergy" runat="server" /></p>
            <asp:Button ID="btnGeneralSave" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Panel ID="pnlNames" runat="server" Visible="false">
            <h3>Device names</h3>
            <table>
                <tr><td><asp:Label ID="Label1" runat="server" Text="Ch1" /></td><td><asp:TextBox ID="txtCh1Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label2" runat="server" Text="Ch2" /></td><td><asp:TextBox ID="txtCh2Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label3" runat="server" Text="Aux1" /></td><td><asp:TextBox ID="txtAux1Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label4" runat="server" Text="Aux2" /></td><td><asp:TextBox ID="txtAux2Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label5" runat="server" Text="Aux3" /></td><td><asp:TextBox ID="txtAux3Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label6" runat="server" Text="Aux4" /></td><td><asp:TextBox ID="txtAux4Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label7" runat="server" Text="Aux5" /></td><td><asp:TextBox ID="txtAux5Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label8" runat="server" Text="Ch3" /></td><td><asp:TextBox ID="txtCh3Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label9" runat="server" Text="Ch4" /></td><td><asp:TextBox ID="txtCh4Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label10" runat="server" Text="Aux6" /></td><td><asp:TextBox ID="txtAux6Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label11" runat="server" Text="Aux7" /></td><td><asp:TextBox ID="txtAux7Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label12" runat="server" Text="Aux8" /></td><td><asp:TextBox ID="txtAux8Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label13" runat="server" Text="Aux9" /></td><td><asp:TextBox ID="txtAux9Name" runat="server" /></td></tr>
                <tr><td><asp:Label ID="Label14" runat="server" Text="Aux10" /></td><td><asp:TextBox ID="txtAux10Name" runat="server" /></td></tr>
            </table>
            <asp:Button ID="Button2" runat="server" Text="Save" />
        </asp:Panel>
        <asp:Panel ID="pnlEnergy" runat="server" Visible="false">
            <h3>Energy cost</h3>
            <asp:Literal ID="Literal1" runat="server" Text="First day of the month " />
            <asp:DropDownList ID="ddlDayOfMonth" runat="server" />
            <h4>Billing period 1</h4>
            <p>
                <asp:CheckBox ID="ChkJan1" runat="server" Text="Jan" />
                <asp:CheckBox ID="ChkFeb1" runat="server" Text="Feb" />
                <asp:CheckBox ID="ChkMar1" runat="server" Text="Mar" />
                <asp:CheckBox ID="ChkApr1" runat="server" Text="Apr" />
                <asp:CheckBox ID="ChkMay1" runat="server" Text="May" />
                <asp:CheckBox ID="ChkJun1" runat="server" Text="Jun" />
                <asp:CheckBox ID="ChkJul1" runat="server" Text="Jul" />
                <asp:CheckBox ID="ChkAug1" runat="server" Text="Aug" />
                <asp:CheckBox ID="ChkSep1" runat="server" Text="Sep" />
                <asp:CheckBox ID="ChkOct1" runat="server" Text="Oct" />
                <asp:CheckBox ID="ChkNov1" runat="server" Text="Nov" />
                <asp:CheckBox ID="ChkDec1" runat="server" Text="Dec" />
            </p>
            <table>
                <tr><td>Fixed charge</td><td><asp:TextBox ID="txtFixed1" runat="server" Columns="8" /></td></tr>
                <tr><td>Tier 1: 0 to <asp:TextBox ID="txtKwh11" runat="server" Columns="8" /> kWh</td><td><asp:TextBox ID="txtCents11" runat="server" Columns="8" /> cents/kWh</td></tr>
                <tr><td>Tier 2: <asp:Label ID="lblTier12" runat="server" /> to <asp:TextBox ID="txtKwh12" runat="server" Columns="8" /> kWh</td><td><asp:TextBox ID="txtCents12" runat="server" Columns="8" /> cents/kWh</td></tr>
                <tr><td>Tier 3: above <asp:Label ID="lblTier13" runat="server" /> kWh</td><td><asp:TextBox ID="txtCents13" runat="server" Columns="8" /> cents/kWh</td></tr>
            </table>
            <h4>Billing period 2</h4>
            <p>
                <asp:CheckBox ID="ChkJan2" runat="server" Text="Jan" />
                <asp:CheckBox ID="ChkFeb2" runat="server" Text="Feb" />
                <asp:CheckBox ID="ChkMar2" runat="server" Text="Mar" />
                <asp:CheckBox ID="ChkApr2" runat="server" Text="Apr" />
                <asp:CheckBox ID="ChkMay2" runat="server" Text="May" />
                <asp:CheckBox ID="ChkJun2" runat="server" Text="Jun" />
                <asp:CheckBox ID="ChkJul2" runat="server" Text="Jul" />
                <asp:CheckBox ID="ChkAug2" runat="server" Text="Aug" />
                <asp:CheckBox ID="ChkSep2" runat="server" Text="Sep" />
                <asp:CheckBox ID="ChkOct2" runat="server" Text="Oct" />
                <asp:CheckBox ID="ChkNov2" runat="server" Text="Nov" />
                <asp:CheckBox ID="ChkDec2" runat="server" Text="Dec" />
            </p>
            <table>
                <tr><td>Fixed charge</td><td><asp:TextBox ID="txtFixed2" runat="server" Columns="8" /></td></tr>
                <tr><td>Tier 1: 0 to <asp:TextBox ID="txtKwh21" runat="server" Columns="8" /> kWh</td><td><asp:TextBox ID="txtCents21" runat="server" Columns="8" /> cents/kWh</td></tr>
                <tr><td>Tier 2: <asp:Label ID="lblTier22" runat="server" /> to <asp:TextBox ID="txtKwh22" runat="server" Columns="8" /> kWh</td><td><asp:TextBox ID="txtCents22" runat="server" Columns="8" /> cents/kWh</td></tr>
                <tr><td>Tier 3: above <asp:Label ID="lblTier23" runat="server" /> kWh</td><td><asp:TextBox ID="txtCents23" runat="server" Columns="8" /> cents/kWh</td></tr>
            </table>
            <asp:Button ID="Button3" runat="server" Text="Save" />
        </asp:Panel>
    </form>
</body>
</html>
