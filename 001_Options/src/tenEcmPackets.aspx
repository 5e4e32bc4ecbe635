<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="tenEcmPackets.aspx.vb" Inherits="Options.tenEcmPackets" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>tenHsEcm12xx Packets</title>
</head>
<body>
    <form id="form1" runat="server">
        <h3>ECM packets</h3>
        <asp:Literal ID="litStats" runat="server" />
        <p><a href="/tenHsEcm12xx/Options.aspx">Options</a> <a href="/tenHsEcm12xx/Chart01.aspx">Charts</a></p>
    </form>
</body>
</html>
