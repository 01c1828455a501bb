<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.epg_grid" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<%@ Register TagPrefix="uc" TagName="program_info" Src="modules/program_info.ascx" %>
<%@ Register TagPrefix="uc" TagName="grid_row" Src="modules/grid_row.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<input type="hidden" id="reload" runat="server" /><input type="hidden" id="new_channel" runat="server" />
<div id="wait_div" class="wait" style="display:none">Loading...</div>
<table width="100%"><tr class="search_header"><td><asp:Label id="guide_date" runat="server" /> &nbsp; <asp:Label id="clock" runat="server" /></td>
<td align="right"><asp:DropDownList id="date_list" runat="server" /> <asp:DropDownList id="time_list" runat="server" /> <asp:DropDownList id="category_list" runat="server" /> <asp:LinkButton id="reload_button" runat="server" Text="Go" /></td></tr>
<tr><td><asp:LinkButton id="time_back" runat="server" Text="&lt;&lt; Earlier" /> <asp:LinkButton id="time_forward" runat="server" Text="Later &gt;&gt;" /></td>
<td align="right"><asp:LinkButton id="up_button" runat="server" Text="Previous channels" /> <asp:LinkButton id="down_button" runat="server" Text="Next channels" /></td></tr></table>
<table width="100%" cellspacing="1" cellpadding="1">
<tr><td class="grid_channel">&nbsp;</td><asp:Repeater id="time_repeater" runat="server"><ItemTemplate><td colspan="6" class="search_header"><%# DataBinder.Eval(Container.DataItem, "time") %></td></ItemTemplate></asp:Repeater></tr>
<asp:Repeater id="rr" runat="server"><ItemTemplate><uc:grid_row runat="server" channel_number='<%# DataBinder.Eval(Container.DataItem, "channel") %>' /></ItemTemplate></asp:Repeater>
</table>
<uc:program_info id="program_info1" runat="server" Visible="false" />
</form></body></html>
