<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.recommend" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<input type="hidden" id="reload" runat="server" /><input type="hidden" id="new_channel" runat="server" />
<table width="100%"><tr class="search_header"><td><asp:Label id="header_label" runat="server" /></td>
<td align="right"><asp:RadioButtonList id="group_by" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="title" Selected="True">Title</asp:ListItem><asp:ListItem Value="date">Date</asp:ListItem></asp:RadioButtonList></td></tr>
<tr id="error_row" runat="server" visible="false"><td colspan="2" class="error">The recommendation service could not be reached.</td></tr></table>
<table width="100%"><asp:PlaceHolder id="items_placeholder" runat="server" /></table>
</form></body></html>
