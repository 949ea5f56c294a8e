<%@ Page Language="C#" AutoEventWireup="false" Inherits="editor_licensing_licenseCalculation2023bis" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>License calculation</title>
    <script type="text/javascript" src="/javascript/jquery/jquery.min.js"></script>
    <link rel="stylesheet" type="text/css" href="licenseCalculation.css" />
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadComboBox ID="cmb_customers" runat="server" />
        <telerik:RadComboBox ID="cmb_schemes" runat="server" />
        <asp:Button ID="btn_get" runat="server" Text="get" />
        <div id="div_results" runat="server">
            <asp:Table ID="tbl_pdfResults" runat="server" />
        </div>
        <div id="div_licenseCalculation_console" runat="server"></div>
    </form>
</body>
</html>
