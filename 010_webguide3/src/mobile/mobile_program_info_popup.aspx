<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.mobile_program_info_popup" %>
<%@ Register TagPrefix="uc" TagName="mobile_program_info" Src="mobile_program_info.ascx" %>
<html><head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>Web Guide</title><meta name="viewport" content="width=device-width" /><link rel="stylesheet" type="text/css" href="../webguide.css" /></head>
<body><form id="form1" runat="server">
<uc:mobile_program_info id="program_info1" runat="server" />
<asp:PlaceHolder id="script_holder" runat="server" />
</form></body></html>
