<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.settings" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%">
<tr class="search_header"><td colspan="2"><asp:Label id="setting_title" runat="server" /></td></tr>
<tr><td class="search_row"><asp:CheckBox id="use_password" runat="server" AutoPostBack="true" /></td><td class="search_row"><asp:TextBox id="password" runat="server" /></td></tr>
<tr><td class="search_row">Guide rows</td><td class="search_row"><asp:DropDownList id="guide_rows" runat="server"><asp:ListItem>5</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>25</asp:ListItem><asp:ListItem>50</asp:ListItem><asp:ListItem>75</asp:ListItem><asp:ListItem>100</asp:ListItem><asp:ListItem>125</asp:ListItem><asp:ListItem>150</asp:ListItem><asp:ListItem>175</asp:ListItem><asp:ListItem>200</asp:ListItem><asp:ListItem>250</asp:ListItem><asp:ListItem>500</asp:ListItem><asp:ListItem>1000</asp:ListItem></asp:DropDownList></td></tr>
<tr><td class="search_row">Home page rows</td><td class="search_row"><asp:DropDownList id="homepage_rows" runat="server"><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>10</asp:ListItem></asp:DropDownList></td></tr>
<tr><td class="search_row" colspan="2"><asp:CheckBox id="color_grid" runat="server" /></td></tr>
<tr><td class="search_row">Recorded TV share</td><td class="search_row"><asp:TextBox id="recorded_tv_share" runat="server" /> <asp:HyperLink id="share_test" runat="server" /></td></tr>
<tr><td colspan="2"><asp:LinkButton id="save_button" runat="server" /> &nbsp; <asp:LinkButton id="cancel_button" runat="server" /></td></tr>
<tr id="error_row" runat="server" visible="false"><td colspan="2" class="error">The settings could not be saved.</td></tr>
<tr class="search_header"><td colspan="2"><asp:Label id="settings_mce_title" runat="server" /></td></tr>
<tr><td class="search_row">Recordings folder</td><td class="search_row"><asp:Label id="storage_drive" runat="server" /> <asp:Label id="storage_allocation" runat="server" /></td></tr>
<tr><td colspan="2"><asp:PlaceHolder id="storage_meter" runat="server" /></td></tr>
<tr><td colspan="2"><asp:LinkButton id="button_update_guide" runat="server" /> <asp:Label id="guide_update_message" runat="server" Visible="false" /></td></tr>
<tr class="search_header"><td><asp:Label id="recording_history" runat="server" /></td><td align="right"><asp:LinkButton id="xml_download" runat="server" Text="Download" /> <asp:LinkButton id="clear_history_button" runat="server" Text="Clear" /></td></tr>
</table>
<table width="100%"><asp:PlaceHolder id="list" runat="server" /></table>
</form></body></html>
