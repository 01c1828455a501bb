<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.program_info_recorded1" %>
<table width="100%" class="program_info">
<tr><td class="search_header"><asp:Label id="program_title" runat="server" /> <asp:HyperLink id="search" runat="server" Text="?" /></td></tr>
<tr><td><asp:Label id="program_time" runat="server" /><asp:Label id="air_date" runat="server" /></td></tr>
<tr><td><asp:Label id="program_description" runat="server" /></td></tr>
<tr><td><asp:Label id="program_genre" runat="server" /> <asp:Label id="program_rating" runat="server" /> <asp:Label id="program_rating_reasons" runat="server" /></td></tr>
<tr><td><asp:Label id="credits" runat="server" /></td></tr>
<tr><td>
<table id="button_play_holder" runat="server"><tr><td><asp:LinkButton id="button_play" runat="server" /></td></tr></table>
<table id="button_stream_holder" runat="server"><tr><td><asp:LinkButton id="button_stream" runat="server" /></td></tr></table>
<table id="button_download_holder" runat="server"><tr><td><asp:LinkButton id="button_download" runat="server" /></td></tr></table>
<table id="button_delete_holder" runat="server"><tr><td><asp:LinkButton id="button_delete" runat="server" /></td></tr></table>
</td></tr>
<tr><td class="error"><asp:Label id="error_text" runat="server" /></td></tr>
</table>
