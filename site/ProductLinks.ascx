<%@ Control Language="C#" Inherits="BaseClasses.Web.UI.BaseUserControl, BaseClasses" %>
<a href="EditProducts.aspx">Add a product</a> <a href="ShowProductsTable.aspx">All products</a>
