<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductStocktake" %>
<!DOCTYPE html>
<html>
<head><title>ProductStocktake</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
