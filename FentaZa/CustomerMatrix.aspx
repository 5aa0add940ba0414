<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.CustomerMatrix" %>
<!DOCTYPE html>
<html>
<head><title>CustomerMatrix</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
