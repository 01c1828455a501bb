<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.epg_search" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<input type="hidden" id="reload" runat="server" />
<div id="wait_div" class="wait" style="display:none">Searching...</div>
<table width="100%"><tr class="search_header"><td><asp:LinkButton id="search_panel_button" runat="server" /> &nbsp; <asp:LinkButton id="category_panel_button" runat="server" /></td>
<td align="right"><asp:RadioButtonList id="group_by" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="title" Selected="True">Title</asp:ListItem><asp:ListItem Value="date">Date</asp:ListItem></asp:RadioButtonList></td></tr></table>
<asp:Panel id="search_panel" runat="server"><asp:TextBox id="keyword" runat="server" Text="Keyword" /> <asp:CheckBox id="title_search" runat="server" /> <asp:CheckBox id="exact_match" runat="server" /> <asp:LinkButton id="search_button" runat="server" Text="Search" /></asp:Panel>
<asp:Panel id="category_panel" runat="server">
<asp:DataList id="category_list" runat="server" RepeatColumns="3"><ItemTemplate><asp:LinkButton runat="server" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "Id") %>' Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' OnLoad="setClickEvent" /></ItemTemplate></asp:DataList>
<asp:LinkButton id="category_back_button" runat="server" Text="&lt;&lt; All categories" /> <asp:Label id="category_label" runat="server" />
<asp:DataList id="subcategory_list" runat="server" RepeatColumns="3"><ItemTemplate><asp:LinkButton runat="server" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "Id") %>' Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' OnLoad="setClickEvent" /></ItemTemplate></asp:DataList>
</asp:Panel>
<asp:Label id="found_count" runat="server" />
<table width="100%"><asp:PlaceHolder id="items_placeholder" runat="server" /></table>
</form></body></html>
