<%@ Application Language="C#" Inherits="webguide3.Global" %>
