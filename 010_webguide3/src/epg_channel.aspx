<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.epg_channel" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<table width="100%"><tr class="search_header"><td><asp:HyperLink id="channel_back" runat="server" Text="&lt;&lt;" /></td><td align="center"><asp:Label id="header_label" runat="server" /></td><td align="right"><asp:HyperLink id="channel_forward" runat="server" Text="&gt;&gt;" /></td></tr></table>
<asp:DataList id="program_list" runat="server" Width="100%"><ItemTemplate><table width="100%" cellspacing="0"><tr title='<%# DataBinder.Eval(Container.DataItem, "tooltip") %>'><td class="search_row" width="80%"><asp:HyperLink runat="server" NavigateUrl="javascript:;" sched_id='<%# DataBinder.Eval(Container.DataItem, "id") %>' OnDataBinding="databind_link" Text='<%# DataBinder.Eval(Container.DataItem, "title") %>' /></td><td class="search_row" width="20%" nowrap="nowrap" align="right"><%# DataBinder.Eval(Container.DataItem, "extras") %>&nbsp;<%# DataBinder.Eval(Container.DataItem, "starttime") %></td></tr></table></ItemTemplate></asp:DataList>
</form></body></html>
