<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.mobile_default" %>
