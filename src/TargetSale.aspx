<%@ Page AutoEventWireup="false" Inherits="Preferences_TargetSale" %>
<!DOCTYPE html>
<html>
<head>
    <title>Sale Target</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lbQuestionHeader" runat="server" Text="Sale Target" />
        <asp:DropDownList ID="ddlTargetYear" runat="server" AutoPostBack="true" />
        <div id="myTable" runat="server"></div>
    </form>
</body>
</html>
