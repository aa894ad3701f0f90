<%@ Page Language="C#" Inherits="BackEndExample.UI.BaseApplicationPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Edit products</title></head>
<body>
<form id="Form1" runat="server">
<bc:TableControl ID="Products" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" AllowPaging="True" PageSize="10">
  <table>
    <bc:RecordRepeater ID="Rows" runat="server"><ItemTemplate>
      <bc:RecordControl ID="Row" runat="server"><tr>
        <td><bc:FieldValueTextBox ID="ProductName" runat="server" Field="ProductName" /></td>
        <td><bc:FieldValueTextBox ID="UnitPrice" runat="server" Field="UnitPrice" /></td>
        <td><bc:FieldValueTextBox ID="Category" runat="server" Field="Category" /></td>
        <td><bc:FieldValueCheckBox ID="InStock" runat="server" Field="InStock" /></td></tr>
      </bc:RecordControl>
    </ItemTemplate></bc:RecordRepeater>
  </table>
  <bc:Button ID="Add" runat="server" Text="Add row" CommandName="AddRecord" Consumers="Products" CausesValidation="False" />
  <bc:Button ID="Save" runat="server" Text="Save all" CommandName="UpdateData" Consumers="Products" />
</bc:TableControl>
</form>
</body>
</html>
