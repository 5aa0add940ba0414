<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ReviewPricing" %>
<!DOCTYPE html>
<html>
<head><title>ReviewPricing</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
