<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ReportEmpty" %>
<!DOCTYPE html>
<html>
<head><title>No Data to View</title></head>
<body><form id="form1" runat="server"><div>No Data to View</div></form></body>
</html>
