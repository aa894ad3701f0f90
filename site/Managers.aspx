<%@ Page Language="C#" Inherits="BackEndExample.UI.ManagersPage, App.Site" %>
<%@ Register TagPrefix="bc" Namespace="BaseClasses.Web.UI.WebControls" Assembly="BaseClasses" %>
<!DOCTYPE html>
<html>
<head><title>Managers</title></head>
<body>
<form id="Form1" runat="server">
<bc:BasePageSettings ID="PageSettings" runat="server" LoginRequired="Managers" />
<h1>Managers</h1>
<p>Signed in: <asp:Label ID="SignedInUser" runat="server" CssClass="user" /></p>
<p><asp:Button ID="SignOut" runat="server" Text="Sign out" OnClick="SignOut_Click" /></p>
</form>
</body>
</html>
