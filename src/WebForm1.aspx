<%@ Page Language="C#" AutoEventWireup="false" Inherits="CRWebSamples.WebForm1" %>
<%@ Register TagPrefix="CR" Namespace="CrystalDecisions.Web" Assembly="CrystalDecisions" %>
<html>
<body>
    <form runat="server">
        <CR:CrystalReportViewer id="CrystalReportViewer1" runat="server" />
    </form>
</body>
</html>
