<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ReportEdit" %>
<!DOCTYPE html>
<html>
<head><title>ReportEdit</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
