<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductTrans" %>
<!DOCTYPE html>
<html>
<head><title>ProductTrans</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
