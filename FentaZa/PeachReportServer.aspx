<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.PeachReportServer" %>
<%@ Register Assembly="Microsoft.ReportViewer.WebForms" Namespace="Microsoft.Reporting.WebForms" TagPrefix="rsweb" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>PeachReportServer</title></head>
<body>
<form id="frmPeachReportServer" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<div id="divLoading" runat="server"></div>
<div id="divXLS" runat="server"></div>
<rsweb:ReportViewer ID="ReportViewer1" runat="server" />
</form>
</body>
</html>
