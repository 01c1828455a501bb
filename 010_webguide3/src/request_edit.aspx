<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.request_edit" %>
<%@ Register TagPrefix="uc" TagName="header" Src="modules/service_button.ascx" %>
<%@ Register TagPrefix="uc" TagName="edit_request" Src="modules/edit_request.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:header id="header1" runat="server" />
<uc:edit_request id="edit_request1" runat="server" />
<asp:PlaceHolder id="script_holder" runat="server" />
</form></body></html>
