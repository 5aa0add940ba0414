<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductSearch" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>ProductSearch</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
