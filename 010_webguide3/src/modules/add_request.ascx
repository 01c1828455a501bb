<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.add_request" %>
<table width="100%">
<tr><td class="search_header" colspan="2"><asp:Label id="header_label" runat="server" />: <asp:Label id="program_title" runat="server" /></td></tr>
<tr><td>Title</td><td><asp:TextBox id="recording_title" runat="server" /></td></tr>
<tr><td>Channel</td><td><asp:ListBox id="channel_list" runat="server" Rows="5" /></td></tr>
<tr><td>Date</td><td><asp:TextBox id="record_date" runat="server" /> <a href="javascript:showCalendar('<%= record_date.ClientID %>');">Calendar</a><br /><iframe id="cal_frame"></iframe></td></tr>
<tr><td>Start</td><td><asp:TextBox id="starttime_hour" runat="server" Columns="2" />:<asp:TextBox id="starttime_minute" runat="server" Columns="2" />
<asp:DropDownList id="starttime_ampm" runat="server"><asp:ListItem>AM</asp:ListItem><asp:ListItem>PM</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>End</td><td><asp:TextBox id="endtime_hour" runat="server" Columns="2" />:<asp:TextBox id="endtime_minute" runat="server" Columns="2" />
<asp:DropDownList id="endtime_ampm" runat="server"><asp:ListItem>AM</asp:ListItem><asp:ListItem>PM</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>Frequency</td><td><asp:DropDownList id="frequency_list" runat="server" /></td></tr>
<tr><td>Keep up to</td><td><asp:DropDownList id="keepupto_list" runat="server" /></td></tr>
<tr><td>Keep</td><td><asp:DropDownList id="keepuntil_list" runat="server" /></td></tr>
<tr><td>Quality</td><td><asp:DropDownList id="quality_list" runat="server" /></td></tr>
<tr><td colspan="2"><asp:LinkButton id="save_button" runat="server" /></td></tr>
<tr><td colspan="2" class="error"><asp:Label id="error_text" runat="server" Visible="false" /></td></tr>
</table>
