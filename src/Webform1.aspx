<%@ Page AutoEventWireup="false" Codebehind="Webform1.aspx.vb" Inherits="CustomerGrid.WebForm1" %>
<!DOCTYPE html>
<html>
<head>
  <meta http-equiv="Content-Type" content="text/html; charset=utf-8">
  <title>WebForm1</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
  </form>
</body>
</html>
