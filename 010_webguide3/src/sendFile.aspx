<%@ Page Language="C#" AutoEventWireup="false" Inherits="webguide3.sendFile" %>
