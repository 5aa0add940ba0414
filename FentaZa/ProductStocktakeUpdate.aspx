<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductStocktakeUpdate" %>
<!DOCTYPE html>
<html>
<head><title>ProductStocktakeUpdate</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
