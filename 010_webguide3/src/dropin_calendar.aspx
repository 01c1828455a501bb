<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.dropin_calendar" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body id="body" runat="server"><form id="form1" runat="server">
<asp:Calendar id="cal" runat="server" ForeColor="White" />
</form></body></html>
