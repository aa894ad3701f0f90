<%@ Page Language="C#" Inherits="BackEndExample.UI.EditProductsPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<%@ Register TagPrefix="app" TagName="ProductLinks" Src="ProductLinks.ascx" %>
<%@ Register TagPrefix="app" TagName="ManagerLinks" Src="ManagerLinks.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Product</title></head>
<body>
<form id="Form1" runat="server">
<bc:BasePageSettings ID="PageSettings" runat="server" Cache="never" />
<h1>Product</h1>
<bc:ValidationSummary ID="Errors" runat="server" ShowSummary="True" />
<bc:RecordControl ID="ProductRecord" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" UrlParam="ProductID">
  <table>
    <tr><td>Product</td><td><bc:FieldValueLabel ID="ProductID" runat="server" Field="ProductID" /></td></tr>
    <tr><td>Product name</td><td>
      <bc:FieldValueTextBox ID="ProductName" runat="server" Field="ProductName" />
      <bc:RequiredFieldValidator ID="ProductNameRequired" runat="server" ControlToValidate="ProductName" ErrorMessage="Product name is required." Display="Dynamic" />
    </td></tr>
    <tr><td>Category</td><td><bc:FieldValueTextBox ID="Category" runat="server" Field="Category" /></td></tr>
    <tr><td>Unit price</td><td><bc:FieldValueTextBox ID="UnitPrice" runat="server" Field="UnitPrice" /></td></tr>
    <tr><td>In stock</td><td><bc:FieldValueCheckBox ID="InStock" runat="server" Field="InStock" /></td></tr>
    <tr><td>Contact email</td><td>
      <bc:FieldValueTextBox ID="ContactEmail" runat="server" Field="ContactEmail" />
      <bc:EmailValidator ID="ContactEmailValid" runat="server" ControlToValidate="ContactEmail" ErrorMessage="Contact email is not a valid email address." Display="Dynamic" />
    </td></tr>
    <tr><td>Added on</td><td><bc:FieldValueTextBox ID="AddedOn" runat="server" Field="AddedOn" /></td></tr>
  </table>
  <bc:Button ID="SaveButton" runat="server" Text="Save" CommandName="UpdateData" Consumers="parent:record" RedirectUrl="ShowProductsTable.aspx" />
  <bc:Button ID="DeleteButton" runat="server" Text="Delete" CommandName="DeleteRecord" Consumers="parent:record" RedirectUrl="ShowProductsTable.aspx" CausesValidation="False" />
  <bc:Button ID="BackButton" runat="server" Text="Back" CommandName="ResetData" Consumers="parent:record" RedirectUrl="Back" CausesValidation="False" />
  <a href="ShowProductsTable.aspx">Back to the list</a>
</bc:RecordControl>
<p><app:ProductLinks ID="Links" runat="server" CssClass="links" /> <app:ManagerLinks ID="ManagerLinks" runat="server" RequiredRoles="Managers" /></p>
</form>
</body>
</html>
