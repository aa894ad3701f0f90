<%@ Page Language="C#" Inherits="BackEndExample.UI.ShowProductsTablePage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Products (page state in the session)</title></head>
<body>
<form id="Form1" runat="server">
<bc:TableControl ID="Products" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site"
    AllowPaging="True" PageSize="2" Consumers="NextPager">
  <table>
    <bc:RecordRepeater ID="ProductsRepeater" runat="server">
      <ItemTemplate>
        <bc:RecordControl ID="ProductRow" runat="server">
          <tr><td class="name"><bc:FieldValueLabel ID="ProductName" runat="server" Field="ProductName" /></td></tr>
        </bc:RecordControl>
      </ItemTemplate>
    </bc:RecordRepeater>
  </table>
  <bc:LinkButton ID="NextLink" runat="server" Text="Next" CommandName="Search" Consumers="NextPager" CausesValidation="False" /><bc:PagingControl ID="NextPager" runat="server" NextPageControlName="NextLink" CurrentPageControlName="CurrentPage" Consumers="Products" />
  Page <bc:Label ID="CurrentPage" runat="server" />
</bc:TableControl>
</form>
</body>
</html>
