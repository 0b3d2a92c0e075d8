<%@ Application Inherits="Sample.SPSDocumentUtil.Global" %>
