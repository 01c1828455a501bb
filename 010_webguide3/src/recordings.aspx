<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.recordings" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%"><tr><td id="recorded_button_holder" runat="server"><asp:LinkButton id="recorded_button" runat="server" /></td><td id="scheduled_button_holder" runat="server"><asp:LinkButton id="scheduled_button" runat="server" /></td>
<td><asp:HyperLink id="add_button" runat="server" NavigateUrl="request_add.aspx" /></td>
<td align="right"><asp:RadioButtonList id="group_by" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="title">Title</asp:ListItem><asp:ListItem Value="date" Selected="True">Date</asp:ListItem></asp:RadioButtonList></td></tr>
<tr class="search_header"><td colspan="4"><asp:Label id="header_label" runat="server" /></td></tr></table>
<table width="100%"><asp:PlaceHolder id="recorded_items_placeholder" runat="server" /><asp:PlaceHolder id="scheduled_items_placeholder" runat="server" /></table>
</form></body></html>
