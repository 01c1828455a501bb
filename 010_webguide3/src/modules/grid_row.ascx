<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.grid_row" %>
<%@ Register TagPrefix="uc" TagName="grid_program" Src="grid_program.ascx" %>
<tr><td class="grid_channel"><asp:Label id="channel_number_label" runat="server" /> <asp:HyperLink id="callsign" runat="server" /></td>
<asp:Repeater id="pr" runat="server"><ItemTemplate><uc:grid_program runat="server" title='<%# DataBinder.Eval(Container.DataItem, "title") %>' program_id='<%# DataBinder.Eval(Container.DataItem, "id") %>' start_time='<%# DataBinder.Eval(Container.DataItem, "start_time") %>' end_time='<%# DataBinder.Eval(Container.DataItem, "end_time") %>' record_mode='<%# DataBinder.Eval(Container.DataItem, "record_mode") %>' show='<%# DataBinder.Eval(Container.DataItem, "show") %>' category='<%# DataBinder.Eval(Container.DataItem, "category") %>' description='<%# DataBinder.Eval(Container.DataItem, "description") %>' /></ItemTemplate></asp:Repeater>
</tr>
