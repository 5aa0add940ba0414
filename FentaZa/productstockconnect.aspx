<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.productstockconnect" %>
<!DOCTYPE html>
<html>
<head><title>productstockconnect</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
