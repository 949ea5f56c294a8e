<%@ Page Language="C#" AutoEventWireup="false" Inherits="editor_licensing_licenseCalculation2023" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>License calculation</title>
    <script type="text/javascript" src="/javascript/jquery/jquery.min.js"></script>
    <link rel="stylesheet" type="text/css" href="licenseCalculation.css" />
</head>
<body>
    <form id="form1" runat="server">
        <asp:Button ID="btn_get_calranex_lite" runat="server" Text="Calranex lite" />
        <asp:Button ID="btn_get_calranex_basic" runat="server" Text="Calranex basic" />
        <asp:Button ID="btn_get_calranex_trial" runat="server" Text="Calranex trial" />
        <div id="div_results" runat="server">
            <asp:Table ID="tbl_pdfResults" runat="server" />
        </div>
        <div id="div_licenseCalculation_console" runat="server"></div>
    </form>
</body>
</html>
