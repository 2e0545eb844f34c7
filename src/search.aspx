<%@ Page Language="C#" AutoEventWireup="false" Inherits="CashInet._search" %>
<!DOCTYPE html>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8"><title></title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lblHead" runat="server" /><br>
<asp:Label ID="lblPoruka" runat="server" /><br>
<asp:Label ID="lblPoruka1" runat="server" />
<asp:TextBox ID="txtSearchText" runat="server" /><br>
<asp:CheckBox ID="chkAnd" runat="server" /><br>
<asp:ImageButton ID="btnSearch" runat="server" />
<asp:ImageButton ID="btnClose" runat="server" />
</form>
</body>
</html>
