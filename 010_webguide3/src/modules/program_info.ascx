<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.program_info" %>
<table width="100%" class="program_info">
<tr><td class="search_header"><asp:Label id="program_title" runat="server" /> <asp:HyperLink id="search" runat="server" Text="?" /></td></tr>
<tr><td><asp:Label id="program_time" runat="server" /><asp:Label id="air_date" runat="server" /></td></tr>
<tr><td><asp:Label id="program_description" runat="server" /></td></tr>
<tr><td><asp:Label id="program_genre" runat="server" /> <asp:Label id="program_rating" runat="server" /> <asp:Label id="program_rating_reasons" runat="server" /></td></tr>
<tr><td><asp:Label id="credits" runat="server" /></td></tr>
<tr id="record_row" runat="server"><td><asp:LinkButton id="button_record" runat="server" /></td></tr>
<tr id="record_series_row" runat="server"><td><asp:LinkButton id="button_record_series" runat="server" /></td></tr>
<tr id="dont_record_row" runat="server"><td><asp:LinkButton id="button_dont_record" runat="server" /></td></tr>
<tr id="dont_record_series_row" runat="server"><td><asp:LinkButton id="button_cancel_series" runat="server" /></td></tr>
<tr id="edit_row" runat="server"><td><asp:HyperLink id="edit_link" runat="server" /></td></tr>
<tr><td class="error"><asp:Label id="error_text" runat="server" /><asp:Label id="entry_id" runat="server" Visible="false" /></td></tr>
</table>
