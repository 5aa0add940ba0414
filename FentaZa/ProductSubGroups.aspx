<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ProductSubGroups" %>
<!DOCTYPE html>
<html>
<head><title>ProductSubGroups</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
