<%@ Control Language="C#" AutoEventWireup="false" Inherits="webguide3.mobile_grid_program" %>
<td id="gc" runat="server"><table width="100%" cellpadding="0" cellspacing="0"><tr><td id="left_continue" runat="server">&lsaquo;</td><td id="pc" runat="server"><asp:HyperLink id="pt" runat="server" /></td><td id="right_continue" runat="server" align="right">&rsaquo;</td></tr></table></td>
