<%@ Page Inherits="QuavaVan.QuavaVanCategory" %>
