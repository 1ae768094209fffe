<%@ Page Inherits="Host.DocBinBlob" %>
