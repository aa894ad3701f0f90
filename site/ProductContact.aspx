<%@ Page Language="C#" Inherits="BackEndExample.UI.BaseApplicationPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Product contact</title></head>
<body>
<form id="Form1" runat="server">
<bc:RecordControl ID="ProductRecord" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" UrlParam="ProductID">
  <h1><bc:FieldValueLiteral ID="ProductName" runat="server" Field="ProductName" /></h1>
  <p>Contact: <bc:FieldValueLabel ID="ContactEmail" runat="server" Field="ContactEmail" /></p>
  <p>Read the contact email from a text file: <bc:FieldValueFileUpload ID="ContactFile" runat="server" Field="ContactEmail" /></p>
  <bc:Button ID="SaveButton" runat="server" Text="Save" CommandName="UpdateData" Consumers="parent:record" RedirectUrl="ShowProductsTable.aspx" />
</bc:RecordControl>
</form>
</body>
</html>
