<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.about" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%">
<tr><td class="search_header" colspan="2">About the web guide</td></tr>
<tr><td class="search_row">Version</td><td class="search_row"><asp:Label id="version" runat="server" /></td></tr>
<tr><td class="search_row">Your address</td><td class="search_row"><asp:Label id="ip" runat="server" /></td></tr>
<tr><td class="search_row">Time zone (hours from UTC)</td><td class="search_row"><asp:Label id="timezone" runat="server" /></td></tr>
<tr><td class="search_row">Guide data from</td><td class="search_row"><asp:Label id="data_start" runat="server" /></td></tr>
<tr><td class="search_row">Guide data until</td><td class="search_row"><asp:Label id="data_end" runat="server" /> <asp:Label id="expires" runat="server" Text="(expired)" /></td></tr>
<tr><td class="search_row">Region</td><td class="search_row"><asp:Label id="region_label" runat="server" /></td></tr>
</table>
</form></body></html>
