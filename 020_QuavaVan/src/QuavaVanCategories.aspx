<%@ Page Inherits="QuavaVan.QuavaVanCategories" %>
