<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.mobile_program_info" %>
<table width="100%">
<tr><td class="search_header"><asp:Label id="program_title" runat="server" /></td></tr>
<tr><td><asp:Label id="program_time" runat="server" /></td></tr>
<tr><td><asp:Label id="program_description" runat="server" /></td></tr>
<tr id="record_row" runat="server"><td><input type="button" id="button_record" runat="server" value="Record" onserverclick="button_record_Click" /></td></tr>
<tr id="record_series_row" runat="server"><td><input type="button" id="button_record_series" runat="server" value="Record series" onserverclick="button_record_series_Click" /></td></tr>
<tr id="dont_record_row" runat="server"><td><input type="button" id="button_dont_record" runat="server" value="Do not record" onserverclick="button_dont_record_Click" /></td></tr>
<tr id="dont_record_series_row" runat="server"><td><input type="button" id="button_cancel_series" runat="server" value="Cancel series" onserverclick="button_cancel_series_Click" /></td></tr>
<tr><td><asp:Button id="back_button" runat="server" Text="Back to the guide" /></td></tr>
<tr><td class="error"><asp:Label id="error_text" runat="server" /><asp:Label id="entry_id" runat="server" Visible="false" /></td></tr>
</table>
