<%@ Page AutoEventWireup="false" Inherits="form_Report_frmSummRpt" %>
<%@ Register TagPrefix="rsweb" Assembly="Microsoft.ReportViewer.WebForms" Namespace="Microsoft.Reporting.WebForms" %>
<html>
<body>
    <form id="form1" runat="server">
        <rsweb:ReportViewer ID="ReportViewer1" runat="server">
            <LocalReport ReportPath="SMSSumm.rdlc" />
        </rsweb:ReportViewer>
    </form>
</body>
</html>
