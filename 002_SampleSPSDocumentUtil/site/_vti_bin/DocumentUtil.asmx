<%@ WebService Class="Sample.SPSDocumentUtil.DocumentUtil" %>
