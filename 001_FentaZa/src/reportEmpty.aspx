<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ReportEmpty" %>
<!DOCTYPE html>
<html>
<head><title>ReportEmpty</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
