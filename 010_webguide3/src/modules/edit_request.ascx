<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.edit_request" %>
<table width="100%">
<tr><td class="search_header" colspan="2"><asp:Label id="header_label" runat="server" />: <asp:Label id="program_title" runat="server" /></td></tr>
<tr><td>Quality</td><td><asp:DropDownList id="quality_list" runat="server" /></td></tr>
<tr><td>Keep</td><td><asp:DropDownList id="keepuntil_list" runat="server" /></td></tr>
<tr><td>Start</td><td><asp:DropDownList id="pre_padding_list" runat="server" /></td></tr>
<tr><td>Stop</td><td><asp:DropDownList id="post_padding_list" runat="server" /></td></tr>
<tr><td>Channel</td><td><asp:RadioButtonList id="channel_list" runat="server" RepeatDirection="Horizontal" /></td></tr>
<tr><td id="series_table" runat="server" colspan="2">Keep up to <asp:DropDownList id="keepupto_list" runat="server" /></td></tr>
<tr id="record_series_row" runat="server"><td colspan="2">&nbsp;</td></tr>
<tr id="dont_record_row" runat="server"><td colspan="2"><asp:LinkButton id="dont_record_button" runat="server" Text="Do not record" /></td></tr>
<tr id="cancel_series_row" runat="server"><td colspan="2"><asp:LinkButton id="cancel_series_button" runat="server" Text="Cancel series" /></td></tr>
<tr><td colspan="2"><asp:LinkButton id="save_button" runat="server" /></td></tr>
<tr><td colspan="2" class="error"><asp:Label id="error_text" runat="server" /></td></tr>
</table>
<table width="100%"><tr class="search_header"><td colspan="2">Upcoming</td></tr><asp:PlaceHolder id="list_holder" runat="server" /></table>
