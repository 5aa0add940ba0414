<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductViewAlternates" %>
<!DOCTYPE html>
<html>
<head><title>ProductViewAlternates</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
