<%@ Page Inherits="RalnoNo.RalnoNoDefinitionVBScript" %>
