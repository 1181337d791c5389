' One test a viewer job of the page: the Crystal stand-in shows what the page computed from the URL.
Public Class ViewerTests
    Private Shared Function Encode(ByVal text As String) As String
        Return Web.HttpUtility.HtmlEncode(text)
    End Function

    <Fact>
    Public Sub SupplierMasterShowsSupplierNoAsFormulaAndParameter()
        Dim html As String = GetReport("FileName", "Suppliermaster", "GUID", "1", "SupplierNo", "7", "sbSelectionFormula", "{supplier.suppno} EQ 7")
        Assert.Contains("<h2 class=""report-file"">vendor_approval.rpt</h2>", html)
        Assert.Contains(Encode("{supplier.suppno} = 7"), html)
        Assert.Contains("<tr><td>0</td><td>7</td></tr>", html)
        Assert.Contains("<tr><td>Supplier_no</td><td>7</td></tr>", html)
    End Sub
End Class
