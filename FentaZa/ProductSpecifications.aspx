<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductSpecifications" %>
<!DOCTYPE html>
<html>
<head><title>ProductSpecifications</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
