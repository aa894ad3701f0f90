<%@ Page Language="C#" Inherits="BackEndExample.UI.SignInPage, App.Site" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
<form id="Form1" runat="server">
<h1>Sign in</h1>
<p>User name <asp:TextBox ID="UserName" runat="server" /></p>
<p>Password <asp:TextBox ID="Password" runat="server" TextMode="Password" /></p>
<p><asp:Button ID="SignIn" runat="server" Text="Sign in" OnClick="SignIn_Click" /></p>
<p><asp:Label ID="Message" runat="server" CssClass="message" /></p>
</form>
</body>
</html>
