<%@ Page AutoEventWireup="false" Inherits="PurchaseviewBrowseReport" %>
<%@ Register Assembly="CrystalDecisions.Web" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Purchase Report</title>
    <script type="text/javascript">
        // Offers each exported Excel file for download, or shows why there is none.
        function ExportExcel(response) {
            var box = document.getElementById('PDFReports');
            if (!response.IsSuccess) {
                box.textContent = response.ClientMessage || 'Export failed';
                return;
            }
            response.ExportExcelFileList.forEach(function (file) {
                var link = document.createElement('a');
                link.href = file.FileName.replace(/\\/g, '/');
                link.textContent = link.href.split('/').pop();
                link.setAttribute('download', link.textContent);
                box.appendChild(link);
                box.appendChild(document.createElement('br'));
                link.click();
            });
        }
        // Shows the exported PDF in the page.
        function ShowPDFViwer(response) {
            var frame = document.createElement('iframe');
            frame.src = response.PDFFileName.replace(/\\/g, '/');
            frame.style.width = '100%';
            frame.style.height = '90vh';
            document.getElementById('PDFReports').appendChild(frame);
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" />
        <asp:Label ID="lblrepotName" runat="server" />
        <CR:CrystalReportViewer ID="CRReport" runat="server" />
        <input type="hidden" id="hdParentPage" runat="server" />
        <asp:HiddenField ID="hdfPageName" runat="server" />
        <div id="PDFReports" runat="server"></div>
        <asp:HiddenField ID="hdfDev" runat="server" />
    </form>
</body>
</html>
