<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.media" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%">
<tr id="video_row" runat="server"><td class="search_row"><asp:LinkButton id="videos_button" runat="server" /></td></tr>
<tr id="picture_row" runat="server"><td class="search_row"><asp:LinkButton id="picture_button" runat="server" /></td></tr>
<tr id="music_row" runat="server"><td class="search_row"><asp:LinkButton id="music_button" runat="server" /></td></tr></table>
<table width="100%">
<tr class="search_header"><td colspan="3"><asp:Label id="header_label" runat="server" />:
<asp:Repeater id="breadcrumb" runat="server"><ItemTemplate> / <asp:LinkButton runat="server" Text='<%# Container.DataItem %>' /></ItemTemplate></asp:Repeater></td></tr>
<tr id="error_row" runat="server"><td colspan="3" class="error"><asp:Label id="error_label" runat="server" /></td></tr>
<asp:Repeater id="folder_list" runat="server"><ItemTemplate><tr><td class="search_row" colspan="3">[<asp:LinkButton runat="server" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "Name") %>' Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' />]</td></tr></ItemTemplate></asp:Repeater>
<asp:Repeater id="item_list" runat="server"><ItemTemplate><tr><td class="search_row" width="70%"><asp:LinkButton runat="server" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "file") %>' Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' /></td><td class="search_row"><%# DataBinder.Eval(Container.DataItem, "item_date") %></td><td class="search_row" align="right"><%# DataBinder.Eval(Container.DataItem, "item_size") %></td></tr></ItemTemplate></asp:Repeater>
</table>
</form></body></html>
