<%@ Page Language="C#" Inherits="BackEndExample.UI.ShowProductsTablePage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Products</title></head>
<body>
<form id="Form1" runat="server">
<h1>Products</h1>
<bc:TableControl ID="Products" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site"
    AllowPaging="True" PageSize="3" AllowSorting="True" AllowFiltering="True" SuppressErrors="False"
    Consumers="SearchFilter,CategoryFilter,AddedFilter,CategoryDrill,SortByName,SortByPrice,FirstPager,PrevPager,NextPager,LastPager,ProductCount">
  <p>
    Search <bc:TextBox ID="SearchText" runat="server" />
    <bc:SearchFilterControl ID="SearchFilter" runat="server" DisplayControl="SearchText" Fields="ProductName,Category" FilterOperator="Contains" Consumers="Products" />
    Category <bc:DropDownList ID="CategoryList" runat="server" />
    <bc:FieldValueFilterControl ID="CategoryFilter" runat="server" DisplayControl="CategoryList" Field="Category" Consumers="Products" />
    Added from <bc:TextBox ID="AddedFrom" runat="server" />
    <bc:DateFieldValueFilterControl ID="AddedFilter" runat="server" DisplayControl="AddedFrom" Field="AddedOn" FilterOperator="Greater Than Or Equal" Consumers="Products" />
    <bc:Button ID="SearchButton" runat="server" Text="Search" CommandName="Search" Consumers="SearchFilter,CategoryFilter,AddedFilter" />
    <bc:Button ID="ExportButton" runat="server" Text="Export CSV" CommandName="ExportData" Consumers="Products" CausesValidation="False" />
  </p>
  <p>
    Browse: <asp:PlaceHolder ID="CategoryPath" runat="server" /> <asp:PlaceHolder ID="CategorySubcategories" runat="server" />
    <bc:CategoryFilterControl ID="CategoryDrill" runat="server" Fields="Category" PathContainerName="CategoryPath" SubcategoryContainerName="CategorySubcategories" FirstPathValueText="All categories" FirstSubcategoryValueText="Any category" Consumers="Products" />
  </p>
  <table id="ProductsGrid">
    <tr>
      <th>Product</th>
      <th><bc:LinkButton ID="SortByNameLink" runat="server" Text="Product name" /><bc:FieldSortControl ID="SortByName" runat="server" FieldSortControlName="SortByNameLink" Field="ProductName" Consumers="Products" /></th>
      <th>Category</th>
      <th><bc:LinkButton ID="SortByPriceLink" runat="server" Text="Unit price" /><bc:FieldSortControl ID="SortByPrice" runat="server" FieldSortControlName="SortByPriceLink" Field="UnitPrice" Consumers="Products" /></th>
      <th>In stock</th>
      <th></th>
    </tr>
    <bc:RecordRepeater ID="ProductsRepeater" runat="server">
      <ItemTemplate>
        <bc:RecordControl ID="ProductRow" runat="server">
          <tr class="product">
            <td class="id"><bc:FieldValueLabel ID="ProductID" runat="server" Field="ProductID" /></td>
            <td class="name"><bc:FieldValueLabel ID="ProductName" runat="server" Field="ProductName" /></td>
            <td class="category"><bc:FieldValueLabel ID="Category" runat="server" Field="Category" /></td>
            <td class="price"><bc:FieldValueLabel ID="UnitPrice" runat="server" Field="UnitPrice" /></td>
            <td class="stock"><bc:FieldValueLabel ID="InStock" runat="server" Field="InStock" /></td>
            <td><bc:TableControlRadioButton ID="SelectedRecord" runat="server" GroupName="SelectedRecord" /></td>
          </tr>
        </bc:RecordControl>
      </ItemTemplate>
    </bc:RecordRepeater>
  </table>
  <p>
    <bc:LinkButton ID="FirstLink" runat="server" Text="First" CommandName="Search" Consumers="FirstPager" CausesValidation="False" /><bc:PagingControl ID="FirstPager" runat="server" FirstPageControlName="FirstLink" Consumers="Products" />
    <bc:LinkButton ID="PrevLink" runat="server" Text="Previous" CommandName="Search" Consumers="PrevPager" CausesValidation="False" /><bc:PagingControl ID="PrevPager" runat="server" PrevPageControlName="PrevLink" CurrentPageControlName="CurrentPage" TotalPagesControlName="TotalPages" Consumers="Products" />
    Page <bc:Label ID="CurrentPage" runat="server" /> of <bc:Label ID="TotalPages" runat="server" />
    <bc:LinkButton ID="NextLink" runat="server" Text="Next" CommandName="Search" Consumers="NextPager" CausesValidation="False" /><bc:PagingControl ID="NextPager" runat="server" NextPageControlName="NextLink" Consumers="Products" />
    <bc:LinkButton ID="LastLink" runat="server" Text="Last" CommandName="Search" Consumers="LastPager" CausesValidation="False" /><bc:PagingControl ID="LastPager" runat="server" LastPageControlName="LastLink" FirstRecordControlName="FirstRecord" LastRecordControlName="LastRecord" TotalRecordsControlName="TotalRecords" Consumers="Products" />
    Rows <bc:Label ID="FirstRecord" runat="server" /> to <bc:Label ID="LastRecord" runat="server" /> of <bc:Label ID="TotalRecords" runat="server" />
  </p>
  <p>
    Products: <bc:TableStatisticsLabel ID="ProductCount" runat="server" TableName="BackEndExample.Business.ProductsTable, App.Site" QueryFunction="Count" AllowPaging="False" />
    Total of the prices found: <bc:TableControlFieldSumLabel ID="PriceSum" runat="server" Field="UnitPrice" />
    <bc:Button ID="DeleteButton" runat="server" Text="Delete selected" CommandName="DeleteRecord" Consumers="Products" CausesValidation="False" />
    <a href="EditProducts.aspx">Add a product</a>
  </p>
</bc:TableControl>
</form>
</body>
</html>
