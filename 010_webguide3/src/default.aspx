<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3._default" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<%@ Register TagPrefix="uc" TagName="program_info" Src="modules/program_info.ascx" %>
<%@ Register TagPrefix="uc" TagName="program_info_recorded1" Src="modules/program_info_recorded1.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%">
<tr><td class="search_header"><asp:Label id="date_label" runat="server" /> &nbsp; <asp:Label id="time_label" runat="server" /></td></tr>
<tr><td class="search_row"><a href="epg_grid.aspx">TV guide</a></td></tr>
<tr><td class="search_row"><a href="epg_search.aspx">Search</a></td></tr>
<tr><td class="search_row"><a href="recordings.aspx">Recordings</a></td></tr>
<tr id="recommend_row" runat="server"><td class="search_row"><a href="recommend.aspx">Recommended</a></td></tr>
<tr id="media_row" runat="server"><td class="search_row"><a href="media.aspx">Media</a></td></tr>
<tr id="settings_row" runat="server"><td class="search_row"><a href="settings.aspx">Settings</a></td></tr>
<tr><td class="search_row"><a href="about.aspx">About</a></td></tr>
<tr id="message_row" runat="server"><td><asp:Label id="message_label" runat="server" /></td></tr>
</table>
<table width="100%"><asp:PlaceHolder id="items_placeholder" runat="server" /></table>
<uc:program_info id="program_info1" runat="server" Visible="false" />
<uc:program_info_recorded1 id="program_info_recorded1" runat="server" Visible="false" />
</form></body></html>
