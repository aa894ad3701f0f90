<%@ Page Language="C#" Inherits="BackEndExample.UI.BaseApplicationPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Product category</title></head>
<body>
<form id="Form1" runat="server">
<bc:RecordControl ID="ProductRecord" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" UrlParam="ProductID">
  <h1><bc:FieldValueLiteral ID="ProductName" runat="server" Field="ProductName" /></h1>
  <p><bc:FieldValueImage ID="Picture" runat="server" Field="ProductID" ImageUrlFormat="images/product{0}.png" />
     <bc:FieldValueButton ID="PriceButton" runat="server" Field="UnitPrice" />
     <bc:FieldValueLinkButton ID="EmailLink" runat="server" Field="ContactEmail" /></p>
  <p>Category <bc:FieldValueDropDown ID="Category" runat="server" Field="Category" /></p>
  <p>Also shown as a list <bc:FieldValueListBox ID="CategoryList" runat="server" Field="Category" SaveData="False" /></p>
  <p>and as choices <bc:FieldValueRadioButtonList ID="CategoryChoices" runat="server" Field="Category" SaveData="False" RepeatLayout="Flow" /></p>
  <bc:Button ID="SaveButton" runat="server" Text="Save" CommandName="UpdateData" Consumers="parent:record" RedirectUrl="ShowProductsTable.aspx" />
  <bc:ImageButton ID="ListButton" runat="server" ImageUrl="images/list.png" AlternateText="Back to the list" CommandName="ResetData" Consumers="parent:record" RedirectUrl="ShowProductsTable.aspx" CausesValidation="False" />
</bc:RecordControl>
</form>
</body>
</html>
