<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.program_info_popup" %>
<%@ Register TagPrefix="uc" TagName="program_info" Src="modules/program_info.ascx" %>
<%@ Register TagPrefix="uc" TagName="program_info_recorded1" Src="modules/program_info_recorded1.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><link rel="stylesheet" type="text/css" href="webguide.css" /><script type="text/javascript" src="webguide.js"></script></head>
<body><form id="form1" runat="server">
<uc:program_info id="program_info1" runat="server" Visible="false" />
<uc:program_info_recorded1 id="program_info_recorded1" runat="server" Visible="false" />
<asp:PlaceHolder id="script_holder" runat="server" Visible="false"><script type="text/javascript">if (window.parent != window && window.parent.refreshAfterChange) window.parent.refreshAfterChange();</script></asp:PlaceHolder>
</form></body></html>
