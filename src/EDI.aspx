<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="EDI.aspx.vb" Inherits="Inventory_EDI" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>EDI</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>
            <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
            <asp:DropDownList ID="ddl_status" runat="server" AutoPostBack="true">
                <asp:ListItem Value="-1">All</asp:ListItem>
                <asp:ListItem Value="0">New</asp:ListItem>
                <asp:ListItem Value="1">Sent</asp:ListItem>
                <asp:ListItem Value="99">Failed</asp:ListItem>
            </asp:DropDownList>
            <asp:Button ID="btn_search" runat="server" Text="Search" />
        </div>
        <table border="1">
            <tr><th>No.</th><th>Status</th><th>Document number</th><th>Files</th><th>Send</th></tr>
            <asp:Label ID="results" runat="server" />
        </table>
    </form>
</body>
</html>
