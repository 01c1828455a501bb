<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.header" %>
<table width="100%" class="nav"><tr>
<td><a href="default.aspx">Home</a><a href="epg_grid.aspx">Guide</a><a href="epg_search.aspx">Search</a><a href="recordings.aspx">Recordings</a><a href="recommend.aspx">Recommended</a><a href="media.aspx">Media</a><a href="settings.aspx">Settings</a><a href="about.aspx">About</a></td>
<td align="right"><asp:PlaceHolder id="recording_holder" runat="server" /> <asp:Label id="status_bar" runat="server" /></td>
</tr></table>
