<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.pw_box" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="../webguide.css" /><script type="text/javascript" src="../webguide.js"></script></head>
<body><form id="form1" runat="server">
<table align="center">
<tr><td class="search_header">Web guide password</td></tr>
<tr><td><asp:TextBox id="password" runat="server" TextMode="Password" /> <asp:LinkButton id="reload_button" runat="server" Text="Log in" /></td></tr>
<tr id="message_row" runat="server"><td class="error"><asp:Label id="message" runat="server" /></td></tr>
</table>
</form></body></html>
