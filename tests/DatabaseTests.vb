' The viewer jobs that read the purchase database: each test puts in its own rows (ids 9001 to 9999).
Public Class DatabaseTests
    ''' <summary>
    ''' The shared constructor runs once before this class's first test. Each table string carries
    ''' its key column, so the loop runs, for example, "DELETE FROM Company WHERE Company_Id BETWEEN
    ''' 9001 AND 9999", clearing earlier runs before the common rows go in.
    ''' </summary>
    Shared Sub New()
        For Each table As String In {"Company WHERE Company_Id", "Project WHERE Projno", "supplier WHERE suppno", "Material_Lib WHERE Material_Id", "PO_Header WHERE PO_No",
                                     "PO_Detail WHERE PODetail_Id", "PO_Tax_Heading WHERE PO_No", "Purchase_Voucher WHERE PV_Id", "GRN WHERE GRN_Id",
                                     "Quotation_Comparison WHERE QuotComp_Id", "Quotation_Comparison_Detail WHERE QuotCompDetail_Id"}
            Execute("DELETE FROM " & table & " BETWEEN 9001 AND 9999")
        Next
        Execute("INSERT INTO Company VALUES (9001, 'Acme Builders', '1 Main Road')")
        Execute("INSERT INTO Project VALUES (9001, 'Tower A', 'Plot 7, Pune', 9001)")
        Execute("INSERT INTO supplier VALUES (9001, 'Steel Co'), (9002, 'Cement Co')")
        Execute("INSERT INTO Material_Lib (Material_Id, Material_Name, MCat1_Id) VALUES (9001, 'Cement', 1), (9002, 'Steel', 1)")
        Execute("INSERT INTO PO_Header (PO_No, PO_Date, Project_Id, Supp_No) VALUES (9001, '2024-01-05', 9001, 9001)")
        ' The headings fill tax_name1 to tax_name8 in order: CGST is 1, Cess is 4 and Excise is 8.
        ' The tests check these as Tname1, Tname4 and Tname8.
        Execute("INSERT INTO PO_Tax_Heading VALUES (9001, 'CGST', 'SGST', 'IGST', 'Cess', 'VAT', 'LBT', 'Octroi', 'Excise')")
    End Sub

    <Fact>
    Public Sub QuotationComparisonShowsTheComparedRates()
        Execute("INSERT INTO Quotation_Comparison VALUES (9001, '2024-01-05', 9001), (9002, '2024-01-06', 9001)")
        ' Comparison 9001 holds two suppliers' rates for Cement. Row 9003 belongs to comparison
        ' 9002 and is for Steel.
        Execute("INSERT INTO Quotation_Comparison_Detail VALUES (9001, 9001, 9001, 9002, 350.50, 10), (9002, 9001, 9001, 9001, 360, 10), (9003, 9002, 9002, 9001, 55, 1)")
        Dim html As String = GetReport("FileName", "QuoatationComparison", "GUID", "1", "QuotCompID", "9001")
        ViewerTests.AssertReport(html, "QuotationComparision.rpt", "")
        ' The amount is rate × quantity: 350.50 × 10 = 3505.00000.
        Assert.Contains("<tr><td>Cement</td><td>Cement Co</td><td>350.50</td><td>10.000</td><td>3505.00000</td></tr>", html)
        Assert.Contains("<tr><td>Cement</td><td>Steel Co</td><td>360.00</td><td>10.000</td><td>3600.00000</td></tr>", html)
        ' The match is on a whole cell, so supplier "Steel Co" doesn't trip it. Only the Steel row
        ' of comparison 9002 would.
        Assert.DoesNotContain("<td>Steel</td>", html)
    End Sub

    <Theory>
    <InlineData("0", "Purchase_Order.rpt")>
    <InlineData("1", "PurchaseForeign_Order.rpt")>
    Public Sub PurchaseOrderPrintShowsCompanyProjectAndTaxHeadings(ByVal foreignCurrency As String, ByVal report As String)
        ' TCurrPO picks the report file: "0" gives Purchase_Order.rpt and "1" gives
        ' PurchaseForeign_Order.rpt.
        Dim html As String = GetReport("FileName", "RaisePurchaseOrder", "GUID", "1", "ReportID", "1", "Po_No", "9001", "ReportwithTax", "1", "TCurrPO", foreignCurrency,
                                       "Formula", "{PO_Header.PO_No} EQ 9001")
        ' The URL's "EQ" comes back as "=" in the record selection formula.
        ViewerTests.AssertReport(html, report, "{PO_Header.PO_No} = 9001", "compname", "'Acme Builders'", "compaddr", "'1 Main Road'", "projName", "'Tower A'",
                                 "projaddr", "'Plot 7, Pune'", "Tname1", "'CGST'", "Tname4", "Cess", "Tname8", "Excise")
    End Sub

    <Theory>
    <InlineData("2024-01-05", "'05/01/2024'")>
    <InlineData("", "'01/01/0001'")>
    Public Sub RaisePoPrintShowsCompanyAndProject(ByVal fromDate As String, ByVal fromField As String)
        ' "2024-01-05" is expected as '05/01/2024'. An empty FromDate is expected as '01/01/0001',
        ' which is DateTime.MinValue. The Company field carries the TCurrPO value 'INR'.
        Dim html As String = GetReport("FileName", "RaisePO", "GUID", "1", "ReportID", "1", "Po_No", "9001", "FileNameId", "2", "FromDate", fromDate, "ToDate", "2024-02-10",
                                       "TCurrPO", "INR", "SelectionFormula", "{PO_Header.PO_No} EQ 9001")
        ViewerTests.AssertReport(html, "Purchase_Order.rpt", "{PO_Header.PO_No} = 9001", "compname", "'Acme Builders'", "projaddr", "'Plot 7, Pune'",
                                 "From_Date", fromField, "Company", "'INR'")
    End Sub

    <Fact>
    Public Sub AdvanceVoucherComputesTheAmountsOfItsOrder()
        Execute("INSERT INTO PO_Detail (PODetail_Id, PO_No, Mat_No, Qty, Net_Rate, CF) VALUES (9001, 9001, 9001, 10, 100, 1), (9002, 9001, 9002, 5, 40, 2)")
        ' Voucher 9002 is the one printed. 9001 is approved with 200, and 9003 has PV_Status 1.
        Execute("INSERT INTO Purchase_Voucher (PV_Id, PV_No, PV_Date, PO_No, Amount, Transport_Included, Transport, PV_Type, PV_Status, is_Approved) VALUES (9001, 500, '2024-01-06', 9001, 200, 1, 50, 0, 0, 1), (9002, 501, '2024-01-07', 9001, 300, 0, 0, 0, 0, 0)," &
                " (9003, 502, '2024-01-08', 9001, 999, 0, 0, 0, 1, 0)")
        ' GRN quantity 4 at rate 100 gives the expected GAMT of 400.
        Execute("INSERT INTO GRN (GRN_Id, GRN_Date, ProjNo, Mat_No, SuppOrStoreNo, PO_No, Qty, Rate) VALUES (9001, '2024-01-09', 9001, 9001, 9001, 9001, 4, 100)")
        Dim html As String = GetReport("FileName", "AdvanceVoucher", "GUID", "1", "ReportType", "PrintVoucher", "PONO", "9001", "PVID", "9002")
        ' PAMT 1100 matches 10 × 100 plus 5 × 40 over CF 2. ADV counts only voucher 9001's 200, so
        ' Bal_Adv is 1100 − 200 = 900. Amount and PV_No come from voucher 9002.
        ViewerTests.AssertReport(html, "AdvanceNote.rpt", "{PO_Header.PO_No} =9001", "PAMT", "1100", "ADV", "200", "Max_Adv", "1100", "Bal_Adv", "900",
                                 "GAMT", "400", "PBAMT", "550", "Amount", "300", "PV_No", "501")
    End Sub
End Class
