<%@ Page Inherits="Sample.Reports.SubscriptionPage" AutoEventWireup="false" %>
<html>
<head><title>Report subscription</title></head>
<body>
<form runat="server">
<h3>Deliver the report to a SharePoint library</h3>
<asp:PlaceHolder id="SubscriptionHolder" runat="server" />
<asp:Button id="SaveButton" Text="Save" runat="server" />
<asp:Button id="DeliverButton" Text="Deliver" runat="server" />
<p><asp:Label id="Result" runat="server" /></p>
</form>
</body>
</html>
