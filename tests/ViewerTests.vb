Imports System.IO

' The viewer jobs of the page: what the Crystal stand-in shows is what the page computed from the URL.
Public Class ViewerTests
    ''' <summary>
    ''' The URL carries dates as yyyy-MM-dd. Most reports show them as quoted dd/MM/yyyy, so these
    ''' become '05/01/2024' and '10/02/2024'.
    ''' </summary>
    Private Const Dates As String = "2024-01-05"
    Private Const DatesTo As String = "2024-02-10"

    ' Asserts the report file, the selection formula and each name/value pair (formula field or parameter).
    Friend Shared Sub AssertReport(ByVal html As String, ByVal report As String, ByVal formula As String, ParamArray pairs As String())
        ' Expected values are HTML-encoded to match the page's encoding, and the markup must match
        ' character for character.
        Assert.Contains("<h2 class=""report-file"">" & Web.HttpUtility.HtmlEncode(report) & "</h2>", html)
        ' Nothing skips the formula check. An empty string still demands an empty code element.
        If formula IsNot Nothing Then
            Assert.Contains("<code class=""selection-formula"">" & Web.HttpUtility.HtmlEncode(formula) & "</code>", html)
        End If
        ' Pairs alternate name and value, and an odd count runs past the end of the array. Each
        ' pair must appear as its own table row; their order is not checked.
        For index As Integer = 0 To pairs.Length - 1 Step 2
            Assert.Contains("<tr><td>" & Web.HttpUtility.HtmlEncode(pairs(index)) & "</td><td>" & Web.HttpUtility.HtmlEncode(pairs(index + 1)) & "</td></tr>", html)
        Next
    End Sub

    <Fact>
    Public Sub SupplierMasterShowsSupplierNoAsFormulaAndParameter()
        ' The URL's word operator EQ is shown as "=". SupplierNo 7 appears under both expected
        ' names.
        Dim html As String = GetReport("FileName", "Suppliermaster", "GUID", "1", "SupplierNo", "7", "sbSelectionFormula", "{supplier.suppno} EQ 7")
        AssertReport(html, "vendor_approval.rpt", "{supplier.suppno} = 7", "0", "7", "Supplier_no", "7")
    End Sub

    <Fact>
    Public Sub RequisitionDetailTurnsOperatorsAndTakesTheLastProject()
        Dim html As String = GetReport("FileName", "RequisitionBrowseDetail", "GUID", "1", "Project_Id", "3,4", "Fromdate", Dates, "Todate", DatesTo,
                                       "SelectionFormula", "{Requisition_Header.Requisition_date} GES date(2024,1,5) and {Requisition_Header.Requisition_date} LES date(2024,2,10) and {Requisition_Header.ReqStatus_Id} EQ 1")
        ' GES becomes >= and LES becomes <=. From Project_Id "3,4" only the part after the last
        ' comma, '4', reaches Projnm.
        AssertReport(html, "ReqTracking1.rpt", "{Requisition_Header.Requisition_date} >= date(2024,1,5) and {Requisition_Header.Requisition_date} <= date(2024,2,10) and {Requisition_Header.ReqStatus_Id} = 1",
                     "Fromdate", "'05/01/2024'", "Todate", "'10/02/2024'", "Projnm", "'4'")
    End Sub

    <Theory>
    <InlineData("EnquiryBrowse", "Enquiry.rpt")>
    <InlineData("QuoatationComparisonBrowse", "CompareQuotation.rpt")>
    <InlineData("OC_Bill", "OC_Bill.rpt")>
    Public Sub FormulaOnlyReportsShowTheUrlFormula(ByVal fileName As String, ByVal report As String)
        ' The three file names get the same query, and each is checked only for its own report
        ' file and the converted formula.
        Dim html As String = GetReport("FileName", fileName, "GUID", "1", "Enquiry_Id", "3", "SelectionFormula", "{Enquiry_Header.Enquiry_Id} EQ 3")
        AssertReport(html, report, "{Enquiry_Header.Enquiry_Id} = 3")
    End Sub

    <Theory>
    <InlineData("Ratemaster", "Fromdate", "Todate")>
    <InlineData("Rate Master GST", "fromdate", "todate")>
    Public Sub RateMasterShowsPeriodAndFormula(ByVal fileName As String, ByVal fromField As String, ByVal toField As String)
        ' Both file names use ratemaster.rpt. The two names are expected with different capitals,
        ' so HTML matching tells them apart.
        Dim html As String = GetReport("FileName", fileName, "GUID", "1", "Fromdate", Dates, "Todate", DatesTo, "Formula", "{RateMaster.Rate_Date} GES date(2024,1,5)")
        AssertReport(html, "ratemaster.rpt", "{RateMaster.Rate_Date} >= date(2024,1,5)", fromField, "'05/01/2024'", toField, "'10/02/2024'")
    End Sub

    <Theory>
    <InlineData("0", "POBrowse.rpt")>
    <InlineData("1", "POBrowse_Tax.rpt")>
    Public Sub PurchaseOrderBrowseAddsTheProjectsToTheFormula(ByVal withTax As String, ByVal report As String)
        ' The literal text ProjectIdSelectionFormula) in the Formula is replaced using
        ' ProjectIdStrig. "1,2" becomes " And ({PO_Header.Project_Id} = 1 or
        ' {PO_Header.Project_Id} = 2)". The space already before the placeholder plus the inserted
        ' leading space gives the double space in the expected text. ReportwithTax 0 or 1 picks
        ' the report.
        Dim html As String = GetReport("FileName", "RaisePurchaseOrder", "GUID", "1", "ReportID", "0", "ReportwithTax", withTax, "FromDate", Dates, "ToDate", DatesTo,
                                       "ProjectIdStrig", "1,2", "Formula", "{PO_Header.PO_Date} GES date(2024,1,5) ProjectIdSelectionFormula)")
        AssertReport(html, report, "{PO_Header.PO_Date} >= date(2024,1,5)  And ({PO_Header.Project_Id} = 1 or {PO_Header.Project_Id} = 2)",
                     "fromdate", "'05/01/2024'", "todate", "'10/02/2024'")
    End Sub

    <Fact>
    Public Sub PurchaseOrderWithoutRateNeedsNoDatabase()
        ' ReportID 1 with FileNameId 2 picks the report without rates, and no pairs are expected.
        Dim html As String = GetReport("FileName", "RaisePurchaseOrder", "GUID", "1", "ReportID", "1", "FileNameId", "2", "Formula", "{PO_Header.PO_No} EQ 9")
        AssertReport(html, "Purchase_Order_wo_rate.rpt", "{PO_Header.PO_No} = 9")
    End Sub

    <Fact>
    Public Sub AdvanceBrowseBuildsTheFormulaFromTheOptions()
        Dim html As String = GetReport("FileName", "AdvanceVoucher", "GUID", "1", "ReportType", "PrintBrowse", "ProjID", "1", "ProjNm", "Tower A", "SupplierID", "7",
                                       "POID", "3", "FromDate", Dates, "Todate", DatesTo, "SuppName", "Acme", "Pending", "0", "Approve", "1", "Normal", "0",
                                       "AdvToSuppStatus", "1", "AdvRecToSuppStatus", "0", "AdvToTransStatus", "1")
        ' Dates and IDs from the query become conditions with their exact spacing. The two type
        ' flags set to 1 correspond to two PV_Type values. Project and supplier names return as
        ' quoted values.
        AssertReport(html, "AdvanceBrowse.rpt", "{Purchase_Voucher.PV_Date}  >=  date(2024,1,5) and {Purchase_Voucher.PV_Date}  <= date(2024,2,10) and {PO_Header.Project_Id} = 1" &
                     " and {supplier.suppno} = 7 and {PO_Header.PO_No} = 3 And ({Purchase_Voucher.PV_Type} = 0  OR {Purchase_Voucher.PV_Type} = 2 )" &
                     " and {Purchase_Voucher.is_Approved} = 1 and {Purchase_Voucher.PV_Status} <> 1",
                     "ProjNm", "'Tower A'", "Suppnm", "'Acme'", "PONO", "'3'")
    End Sub

    <Theory>
    <InlineData(1, "Purchase_Bill_Browse.rpt", "Supplier", "'Acme'")>
    <InlineData(2, "Purchase_Bill_Summary.rpt", "SummId", "'1'")>
    <InlineData(3, "PurchaseBill1.rpt", "Projnm", "'Tower A'")>
    <InlineData(4, "PB_OC_Bill.rpt", Nothing, Nothing)>
    Public Sub PurchaseBillBrowseReports(ByVal reportId As Integer, ByVal report As String, ByVal field As String, ByVal value As String)
        ' Every ReportID gets the same query, so only the report file and its one expected pair
        ' differ.
        Dim html As String = GetReport("FileName", "PurchaseBillBrowse", "GUID", "1", "ReportID", reportId.ToString(), "Project", "Tower A", "Supplier", "Acme",
                                       "Status", "1", "PONO", "3", "Dateperiod", "Jan", "viewType", "0", "SummId", "1", "SelectionFormula", "{Purchase_Bills.Bill_date} LES date(2024,2,10)")
        ' For report 4 the empty array reaches the ParamArray, so only the file and formula are
        ' checked.
        AssertReport(html, report, "{Purchase_Bills.Bill_date} <= date(2024,2,10)", If(field Is Nothing, {}, {field, value}))
    End Sub

    <Fact>
    Public Sub PurchaseBillApproveShowsTheProject()
        ' ProjectName from the URL is shown under the name Projnm.
        Dim html As String = GetReport("FileName", "PurchaseBillApprove", "GUID", "1", "ProjectName", "Tower A", "SelectionFormula", "{Purchase_Bills.Bill_Id} EQ 4")
        AssertReport(html, "Purchasebill.rpt", "{Purchase_Bills.Bill_Id} = 4", "Projnm", "'Tower A'")
    End Sub

    <Theory>
    <InlineData(0, "Short_Supply.rpt", "From_Date", "'05/01/2024'")>
    <InlineData(1, "Req Wise Short Supply.rpt", "WithoutZero", "1")>
    <InlineData(2, "SupplierSummary.rpt", "ToDate", "'10/02/2024'")>
    <InlineData(3, "rptsupplierQualification.rpt", "To_Date", "'10/02/2024'")>
    <InlineData(4, "Requisition_Summary.rpt", "Projnm", "'Tower A'")>
    <InlineData(5, "POCancelled.rpt", "From_Date", "'05/01/2024'")>
    <InlineData(6, "PORateAnalysis.rpt", "FromDate", "2024/01/05", "ToDate", "2024/02/10")>
    <InlineData(8, "POLeadTimeAnalysis.rpt", "ToDate", "2024/02/10")>
    <InlineData(9, "SupplierWiseTransaction.rpt", "@fromAmount", "100")>
    Public Sub SupplierReports(ByVal reportId As Integer, ByVal report As String, ByVal ParamArray pairs As String())
        ' The query carries every input any of these reports reads. Each InlineData names only the
        ' pairs its report shows. Reports 6 and 8 show yyyy/MM/dd without quotes. WithoutZero and
        ' @fromAmount show the URL values unchanged.
        Dim html As String = GetReport("FileName", "SupplierReport", "GUID", "1", "ReportID", reportId.ToString(), "FromDate", Dates, "ToDate", DatesTo, "WithoutZero", "1",
                                       "SupplierNo", "7", "Projnm", "Tower A", "fromAmount", "100", "toAmount", "900", "SelectionFormula", "{supplier.suppno} EQ 7")
        AssertReport(html, report, "{supplier.suppno} = 7", pairs)
    End Sub

    <Fact>
    Public Sub SupplierTransactionsTakeUsDatesAndZeroForNoAmount()
        ' Without fromAmount in the URL, @fromAmount is 0. These parameters take MM/dd/yyyy dates,
        ' so 2024-01-05 becomes 01/05/2024. Projnm "2" reaches @ProjectId. With no formula in the
        ' URL, an empty formula is expected.
        Dim html As String = GetReport("FileName", "SupplierReport", "GUID", "1", "ReportID", "9", "FromDate", Dates, "ToDate", DatesTo, "Projnm", "2", "toAmount", "900")
        AssertReport(html, "SupplierWiseTransaction.rpt", "", "@fromDate", "01/05/2024", "@ToDate", "02/10/2024", "@fromAmount", "0", "@toAmount", "900", "@ProjectId", "2")
    End Sub

    <Theory>
    <InlineData(1, "ItemWiseSuppWisePoPercentage.rpt", "Fromdate")>
    <InlineData(2, "Po_Delay.rpt", "Fromdate")>
    <InlineData(3, "ConMatRecpt.rpt", Nothing)>
    <InlineData(4, "Material Receipt Summary.rpt", Nothing)>
    Public Sub SupplierPoReports(ByVal reportId As Integer, ByVal report As String, ByVal field As String)
        Dim html As String = GetReport("FileName", "SupplierPoReports", "GUID", "1", "ReportId", reportId.ToString(), "FromDate", Dates, "ToDate", DatesTo, "SelectionFormula", "{PO_Header.Supp_No} EQ 7")
        ' Reports 1 and 2 show the period under the given from-name and ToDate, while 3 and 4 are
        ' checked without pairs.
        AssertReport(html, report, "{PO_Header.Supp_No} = 7", If(field Is Nothing, {}, {field, "'05/01/2024'", "ToDate", "'10/02/2024'"}))
    End Sub

    <Theory>
    <InlineData("3;5", "{Supplier_Category.Category_Code} = 3 OR {Supplier_Category.Category_Code} = 5")>
    <InlineData("", "")>
    Public Sub SupplierListJoinsTheCategories(ByVal categories As String, ByVal formula As String)
        ' "3;5" splits on the semicolon into one condition per category, joined by OR. An empty
        ' list gives an empty formula.
        Dim html As String = GetReport("FileName", "SupplierListReport", "GUID", "1", "Suplist", categories)
        AssertReport(html, "Supplier_List_Category.rpt", formula)
    End Sub

    <Theory>
    <InlineData(1, "Suppliers_Payment_Report.rpt")>
    <InlineData(2, "Suppliers_Payment_Report_Det.rpt")>
    <InlineData(3, "Supp_DateTracking_Report.rpt")>
    Public Sub PaymentDetails(ByVal reportId As Integer, ByVal report As String)
        ' All three reports take the same query and show the same two date pairs.
        Dim html As String = GetReport("FileName", "PaymentDetails", "GUID", "1", "ReportId", reportId.ToString(), "FromDate", Dates, "ToDate", DatesTo, "SelectionFormula", "{Payment.Supp_No} EQ 7")
        AssertReport(html, report, "{Payment.Supp_No} = 7", "Fromdate", "'05/01/2024'", "ToDate", "'10/02/2024'")
    End Sub

    <Theory>
    <InlineData("1", "True", "", "ReqHeader.Rpt", "{Requisition_Header.Project_Id} In [1,2] and {Material_Lib.MCat1_Id} =  3 and {Requisition_Header.Material_Id} =  9 and {Requisition_Header.TaskNo} = 0" &
                " and {Requisition_Header.Requisition_date} >= date(2024,1 ,5)  and {Requisition_Header.Requisition_date} <= date(2024,2 ,11) ")>
    <InlineData("2", "False", "1,2", "ReqHeader_det.Rpt", "{Requisition_Header.Project_Id} In [1,2] and {Requisition_Header.ReqStatus_Id} In [1,2] and {Material_Lib.MCat1_Id} =  3" &
                " and {Requisition_Header.Material_Id} =  9 and {Requisition_Header.TaskNo} = 0 and {Requisition_Header.requirement_date} >= date(2024,1 ,5)  and {Requisition_Header.requirement_date} <= date(2024,2 ,10) ")>
    Public Sub RequisitionBrowse(ByVal printType As String, ByVal requisition As String, ByVal status As String, ByVal report As String, ByVal formula As String)
        ' Projectno "1,2" becomes "In [1,2]". PrintType 1 filters Requisition_date and ends one
        ' day past ToDate, at date(2024,2 ,11). PrintType 2 filters requirement_date up to the
        ' ToDate itself, and adds Status "1,2" as a second In list.
        Dim html As String = GetReport("FileName", "Requisition Browse", "GUID", "1", "Projectno", "1,2", "ProjectName", "Tower A", "FromDate", Dates, "ToDate", DatesTo,
                                       "MatCatNo", "3", "MaterialNo", "9", "Status", status, "ExtraReq", "1", "Requisition", requisition, "PrintType", printType)
        AssertReport(html, report, formula, "FromDate", "'05/01/2024'", "Projnm", "'Tower A'")
    End Sub

    <Theory>
    <InlineData("1", "PurchaseBill Supplierwise.rpt", "{Project.Projno} in[1,2] and {GRN.Mat_no} =  9 and {supplier.suppno} =  7 and {GRN.Bill_id} =  4")>
    <InlineData("2", "Purchase_Bill_Summary.rpt", "{Purchase_Bills.Proj_no} in[1,2] and {supplier.suppno} =  7 and {Purchase_Bills.Bill_Id} =  4")>
    <InlineData("3", "PurchaseBill Materialwise.rpt", "{Project.Projno} in[1,2] and {GRN.Mat_no} =  9 and {supplier.suppno} =  7 and {GRN.Bill_id} =  4")>
    Public Sub MaterialBrowse(ByVal printType As String, ByVal report As String, ByVal formula As String)
        Dim html As String = GetReport("FileName", "Material Browse", "GUID", "1", "Projectno", "1,2", "ProjectName", "Tower A", "FromDate", Dates, "ToDate", DatesTo,
                                       "MaterialName", "Cement", "Materialno", "9", "SuppId", "7", "BillId", "4", "strtreeId", "1", "PrintType", printType)
        ' Every print type ends with the same bill-date period, including the space before each
        ' comma in the dates.
        AssertReport(html, report, formula & " and {Purchase_Bills.Bill_date} >= date(2024,1 ,5)  and {Purchase_Bills.Bill_date} <= date(2024,2 ,10) ")
    End Sub

    ''' <summary>
    ''' Only ChallanNo and SuppWise vary. The other flags and IDs fix the conditions the expected
    ''' formulas check.
    ''' </summary>
    Private Shared Function GrnReport(ByVal challanNo As String, ByVal suppWise As String) As String
        Return GetReport("FileName", "GRN Browse", "GUID", "1", "GRNType", "1", "Challan", "CH-1", "Deleted", "False", "Excluded", "True", "ChallanNo", challanNo,
                         "MatCatNo", "0", "MatCatName", "", "SuppWise", suppWise, "Retained", "False", "Rejected", "True", "Contno", "0", "ContName", "",
                         "SupplierId", "7", "SupplierName", "Acme", "UnBilled", "True", "MaterialName", "", "Materialno", "0", "ReceivingStoreNo", "0",
                         "IssuingStoreNo", "0", "Projectno", "1", "ProjectName", "Tower A", "FromDate", Dates, "ToDate", DatesTo)
    End Function

    <Theory>
    <InlineData("True", "GRNRegister.Rpt")>
    <InlineData("False", "GRNRegisteritemwise.Rpt")>
    Public Sub GrnRegisters(ByVal suppWise As String, ByVal report As String)
        ' ChallanNo 0 picks a register, and SuppWise picks supplier-wise or item-wise. The formula
        ' must match exactly, including spacing and each repeated condition.
        AssertReport(GrnReport("0", suppWise), report, "{GRN.GRN_Date} in date(2024,1 ,5) to date(2024,2 ,10)  and {GRN.SuppOrStoreNo} = 7 and {GRN.GRN_Type}=1" &
                     " and {GRN.GRN_Type} =1 and {GRN.GRN_Status} <>2 and {GRN.Bill_Id} =0 and {GRN.rejected_Qty} <>0 and {GRN.ProjNo} = 1",
                     "FromDate", "'05/01/2024'", "ToDate", "'10/02/2024'")
    End Sub

    <Fact>
    Public Sub GrnSlipSelectsTheChallan()
        ' A nonzero ChallanNo gives the slip. It selects the Challan text 'CH-1' and only
        ' FromDate, as a single date.
        AssertReport(GrnReport("12", "True"), "GRNSlip.Rpt", "{GRN.challan_No}='CH-1'  and {GRN.ProjNo}=1 and {GRN.GRN_Date}= date(2024,1 ,5)" &
                     " and {Grn.grn_status}<>2 and  {GRN.GRN_Type}=1  and  {GRN.SuppOrStoreNo}=7")
    End Sub

    <Fact>
    Public Sub LbtRegisterShowsCompanyWithAmpersand()
        Dim html As String = GetReport("FileName", "LBT_Register", "GUID", "1", "ReportID", "0", "FromDate", Dates, "ToDate", DatesTo, "Company", "Smith | Sons", "SelectionFormula", "{LBT.Amount} GES 10")
        ' The "|" in the Company value comes back as "&". HtmlEncode turns the expected "&" into
        ' &amp; to match the page.
        AssertReport(html, "LBT_Register.rpt", "{LBT.Amount} >= 10", "From_Date", "'05/01/2024'", "To_Date", "'10/02/2024'", "Company", "'Smith & Sons'")
    End Sub

    <Fact>
    Public Sub RaisePoBrowseUsesTheUrlFormula()
        Dim html As String = GetReport("FileName", "RaisePO", "GUID", "1", "ReportID", "0", "FromDate", Dates, "ToDate", DatesTo, "TCurrPO", "Acme Ltd", "SelectionFormula", "{PO_Header.Supp_No} EQ 7")
        ' TCurrPO is shown under Company. The dates carry the names fromdate and To_Date.
        AssertReport(html, "POBrowse.rpt", "{PO_Header.Supp_No} = 7", "fromdate", "'05/01/2024'", "To_Date", "'10/02/2024'", "Company", "'Acme Ltd'")
    End Sub

    <Fact>
    Public Sub PostBackShowsTheReportKeptInSession()
        ' Posted to another formula: a postback shows the kept report, not the URL's.
        Dim url As String = ReportUrl("FileName", "OC_Bill", "GUID", "1", "SelectionFormula", "{OC_Bill.Bill_Id} EQ 12")
        ' The GET with Bill_Id 11 runs first, as the argument. Through the shared session cookie
        ' it keeps that report, and posting its form to the Bill_Id 12 URL still shows 11.
        Dim html As String = PostBack(url, GetReport("FileName", "OC_Bill", "GUID", "1", "SelectionFormula", "{OC_Bill.Bill_Id} EQ 11"))
        AssertReport(html, "OC_Bill.rpt", "{OC_Bill.Bill_Id} = 11")
    End Sub

    <Fact>
    Public Sub MissingReportFileIsNamedInTheMessage()
        Dim file As String = Path.Combine(SiteFolder, "Highrise_Report", "104", "Enquiry.rpt")
        ' Moving the file aside, rather than deleting it, lets the Finally block put it back.
        ' Tests run one after another, so no other test meets the missing file.
        System.IO.File.Move(file, file & ".away")
        Try
            Dim html As String = GetReport("FileName", "EnquiryBrowse", "GUID", "1", "Enquiry_Id", "3", "SelectionFormula", "")
            ' The message names the missing file, and no report markup follows.
            Assert.Matches("<span id=""lblMessage""[^>]*>Enquiry.rpt Not Found</span>", html)
            Assert.DoesNotContain("crystal-report", html)
        Finally
            ' Restoring the file even after a failed assertion keeps later Enquiry tests working.
            System.IO.File.Move(file & ".away", file)
        End Try
    End Sub
End Class
