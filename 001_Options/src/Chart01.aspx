<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Chart01.aspx.vb" Inherits="Options.Chart01" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>tenHsEcm12xx Charts</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlHeader" runat="server">
            <asp:Button ID="Button1" runat="server" Text="Home" />
            <asp:Button ID="Button2" runat="server" Text="Options" />
            <asp:Label ID="Label4" runat="server" Text="Time span" />
            <asp:DropDownList ID="ddlRefresh" runat="server" AutoPostBack="true" />
            <asp:Button ID="Button3" runat="server" Text="Refresh" />
        </asp:Panel>
        <asp:Image ID="Image1" runat="server" AlternateText="Energy chart" />
        <asp:Panel ID="pnlSelectors" runat="server">
            <table>
                <tr><td><asp:TextBox ID="TextBox1" runat="server" ReadOnly="true" Columns="2" BackColor="Blue" /></td><td><asp:DropDownList ID="ddlLine1" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox2" runat="server" ReadOnly="true" Columns="2" BackColor="Green" /></td><td><asp:DropDownList ID="ddlLine2" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox3" runat="server" ReadOnly="true" Columns="2" BackColor="Lime" /></td><td><asp:DropDownList ID="ddlLine3" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox4" runat="server" ReadOnly="true" Columns="2" BackColor="Yellow" /></td><td><asp:DropDownList ID="ddlLine4" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox5" runat="server" ReadOnly="true" Columns="2" BackColor="Orange" /></td><td><asp:DropDownList ID="ddlLine5" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox6" runat="server" ReadOnly="true" Columns="2" BackColor="Brown" /></td><td><asp:DropDownList ID="ddlLine6" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox7" runat="server" ReadOnly="true" Columns="2" BackColor="Violet" /></td><td><asp:DropDownList ID="ddlLine7" runat="server" AutoPostBack="true" /></td></tr>
                <tr><td><asp:TextBox ID="TextBox8" runat="server" ReadOnly="true" Columns="2" BackColor="Black" /></td><td><asp:DropDownList ID="ddlLine8" runat="server" AutoPostBack="true" /></td></tr>
            </table>
        </asp:Panel>
        <asp:Label ID="lblWarning" runat="server" Text="Saving chart points is switched off in the options (General): the chart stays empty." Visible="false" />
    </form>
</body>
</html>
