<%@ Page Language="C#" Inherits="BackEndExample.UI.BaseApplicationPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Product pages</title></head>
<body>
<form id="Form1" runat="server">
<bc:RecordControl ID="ProductRecord" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" UrlParam="ProductID">
  <h1><bc:FieldValueLiteral ID="ProductName" runat="server" Field="ProductName" /></h1>
  <bc:Button ID="ChoicesButton" runat="server" Text="Choices" CommandName="ResetData" Consumers="parent:record" CausesValidation="False" RedirectUrl="ProductChoices.aspx?ProductID={ProductID}" />
  <bc:Button ID="ContactButton" runat="server" Text="Contact" CommandName="ResetData" Consumers="parent:record" CausesValidation="False" RedirectUrl="ProductContact.aspx?ProductID={0}" RedirectArgument="ProductID" />
</bc:RecordControl>
</form>
</body>
</html>
