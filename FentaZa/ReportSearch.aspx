<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ReportSearch" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>ReportSearch</title></head>
<body><form id="frmProductReports" runat="server"><asp:ScriptManager ID="ScriptManager1" runat="server" /></form></body>
</html>
