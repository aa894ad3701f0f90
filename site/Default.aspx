<%@ Page Language="C#" %>
<!DOCTYPE html>
<html>
<head><title>Back end example</title></head>
<body>
  <h1>Back end example</h1>
</body>
</html>
