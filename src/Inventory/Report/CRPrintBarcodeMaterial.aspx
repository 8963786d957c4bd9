<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_Report_CRPrintBarcodeMaterial" %>
<%@ Register Assembly="CrystalDecisions.Web" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head><title>Print material barcode</title></head>
<body>
    <form id="form1" runat="server">
        <div id="resultText" runat="server"></div>
        <CR:CrystalReportViewer ID="CrReport" runat="server" />
    </form>
</body>
</html>
