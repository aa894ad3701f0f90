<%@ Page Language="C#" Inherits="BackEndExample.UI.ForbiddenPage, App.Site" %>
<!DOCTYPE html>
<html>
<head><title>Forbidden</title></head>
<body>
<h1>Forbidden</h1>
<p>You are signed in without the role this page asks for.</p>
</body>
</html>
