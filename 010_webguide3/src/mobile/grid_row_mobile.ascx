<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.grid_row_mobile" %>
<%@ Register TagPrefix="uc" TagName="mobile_grid_program" Src="mobile_grid_program.ascx" %>
<tr><td class="grid_channel"><asp:Label id="channel_number_label" runat="server" /></td>
<asp:Repeater id="pr" runat="server"><ItemTemplate><uc:mobile_grid_program runat="server" title='<%# DataBinder.Eval(Container.DataItem, "title") %>' program_id='<%# DataBinder.Eval(Container.DataItem, "id") %>' start_time='<%# DataBinder.Eval(Container.DataItem, "start_time") %>' end_time='<%# DataBinder.Eval(Container.DataItem, "end_time") %>' record_mode='<%# DataBinder.Eval(Container.DataItem, "record_mode") %>' show='<%# DataBinder.Eval(Container.DataItem, "show") %>' genre='<%# DataBinder.Eval(Container.DataItem, "genre") %>' /></ItemTemplate></asp:Repeater>
</tr>
