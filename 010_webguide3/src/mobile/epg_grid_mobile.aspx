<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.epg_grid_mobile" %>
<%@ Register TagPrefix="uc" TagName="grid_row_mobile" Src="grid_row_mobile.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><meta name="viewport" content="width=device-width" /><link rel="stylesheet" type="text/css" href="../webguide.css" /></head>
<body><form id="form1" runat="server">
<asp:Label id="guide_date" runat="server" /> <asp:DropDownList id="date_list" runat="server" /> <asp:DropDownList id="time_list" runat="server" />
<input type="button" id="reload_button" runat="server" value="Go" onserverclick="reload_button_Click" /><br />
<input type="button" id="time_back" runat="server" value="&lt;" onserverclick="time_back_Click" />
<input type="button" id="time_forward" runat="server" value="&gt;" onserverclick="time_forward_Click" />
<input type="button" id="up_button" runat="server" value="Up" onserverclick="up_button_Click" />
<input type="button" id="down_button" runat="server" value="Down" onserverclick="down_button_Click" />
<table width="100%" cellspacing="1" cellpadding="1">
<tr><td class="grid_channel">&nbsp;</td><asp:Repeater id="time_repeater" runat="server"><ItemTemplate><td colspan="6" class="search_header"><%# DataBinder.Eval(Container.DataItem, "time") %></td></ItemTemplate></asp:Repeater></tr>
<asp:Repeater id="rr" runat="server"><ItemTemplate><uc:grid_row_mobile runat="server" channel_number='<%# DataBinder.Eval(Container.DataItem, "channel") %>' /></ItemTemplate></asp:Repeater>
</table>
</form></body></html>
