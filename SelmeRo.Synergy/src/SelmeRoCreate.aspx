<%@ Page Inherits="SelmeRo.Synergy.SelmeRoCreate" %>
