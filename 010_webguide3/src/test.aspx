<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.test" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<asp:DataList id="DataList1" runat="server"><ItemTemplate><asp:LinkButton runat="server" CommandArgument='<%# Container.DataItem %>' Text='<%# Container.DataItem %>' /></ItemTemplate></asp:DataList>
</form></body></html>
