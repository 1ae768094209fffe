<%@ Page Inherits="SelmeRo.Synergy.SelmeRoLicense" %>
