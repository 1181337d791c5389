Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports iTextSharp.text.pdf

' The export jobs of the page, ReportResult 2 (Excel files offered by its ExportExcel script) and 3 (a PDF shown by
' its ShowPDFViwer script), on rows these tests put in the database.
Public Class ExportTests
    ''' <summary>
    ''' A client of its own used only by Download, so the export file fetches do not go through the
    ''' cookie container of the page client in Site.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient()
    ''' <summary>
    ''' Lazy runs Seed at most once for the whole test run, however many test instances ask for it.
    ''' If Seed throws, the default thread-safe Lazy keeps the exception and throws it again to
    ''' every later constructor.
    ''' </summary>
    Private Shared ReadOnly Seeded As New Lazy(Of Boolean)(AddressOf Seed)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this line makes every test wait until the rows
    ''' exist. Seed only ever returns True, so the assertion just forces the Lazy to run.
    ''' </summary>
    Public Sub New()
        Assert.True(Seeded.Value)
    End Sub

    ' Projects One and Two: orders (910003 cancelled), a part receipt, a bill and its payment, a requisition, a rate, a
    ' quotation comparison. Bulk project: one order of 1001 lines.
    Private Shared Function Seed() As Boolean
        Execute("
REPLACE INTO Project (Projno, Projnm, Company_Id) VALUES (910001, 'Exp Project One', 1), (910002, 'Exp Project Two', 1), (910003, 'Exp Bulk Project', 1);
REPLACE INTO supplier (suppno, suppname) VALUES (910001, 'Exp Supplier A'), (910002, 'Exp Supplier B');
REPLACE INTO Material_Lib (Material_Id, Material_Name, MCat1_Id, MCat2_Id) VALUES (910001, 'Exp Cement', 91, 911), (910002, 'Exp Steel', 92, 0);
REPLACE INTO PO_Header (PO_No, PO_Date, Project_Id, Supp_No) VALUES
    (910001, '2024-03-05', 910001, 910001), (910002, '2024-03-20', 910001, 910002), (910003, '2024-04-10', 910002, 910001), (910009, '2024-05-01', 910003, 910001);
UPDATE PO_Header SET PO_Status = 2 WHERE PO_No = 910003;
REPLACE INTO PO_Detail (PODetail_Id, PO_No, Mat_No, Qty, Net_Rate) VALUES (910001, 910001, 910001, 100, 350), (910002, 910002, 910002, 20, 60000), (910003, 910003, 910001, 50, 340);
UPDATE PO_Detail SET Delivery_Date = '2024-03-10' WHERE PODetail_Id = 910001;
REPLACE INTO PO_Detail (PODetail_Id, PO_No, Mat_No, Qty, Net_Rate) SELECT 9100000 + s.seq, 910009, 910002, 1, 10 FROM seq_1_to_1001 s;
REPLACE INTO GRN (GRN_Id, GRN_Date, ProjNo, Mat_No, SuppOrStoreNo, PO_No, PODetail_Id, Bill_Id, Qty, Rate, rejected_Qty) VALUES
    (910001, '2024-03-15', 910001, 910001, 910001, 910001, 910001, 910001, 60, 350, 6);
REPLACE INTO Purchase_Bill (Bill_Id, Bill_No, Bill_Date, Project_Id, Supp_No, PO_No, Approved_Status, Amount) VALUES
    (910001, 'EXB-1', '2024-03-20', 910001, 910001, 910001, 2, 21000);
REPLACE INTO Supplier_Payment (Payment_Id, Payment_Date, Bill_Id, Amount, Cheque_No) VALUES (910001, '2024-04-01', 910001, 15000, 'CHQ-91');
REPLACE INTO Requisition (Req_Id, Req_No, Req_Date, Project_Id, Status) VALUES (910001, 'EXR-1', '2024-03-01', 910001, 'Approved');
REPLACE INTO Requisition_Detail (ReqDetail_Id, Req_Id, Material_Id, Qty, PO_No) VALUES (910001, 910001, 910001, 100, 910001);
REPLACE INTO Rate_Master (RateMaster_Id, Rate_Date, Material_Id, Supp_No, Rate) VALUES (910001, '2024-03-01', 910001, 910001, 345);
REPLACE INTO Quotation_Comparison (QuotComp_Id, QuotComp_Date, Project_Id) VALUES (910001, '2024-02-25', 910001);
REPLACE INTO Quotation_Comparison_Detail (QuotCompDetail_Id, QuotComp_Id, Material_Id, Supp_No, Rate, Qty) VALUES
    (910001, 910001, 910001, 910001, 345, 100), (910002, 910001, 910001, 910002, 355, 100);")
        ' The value only gives the Lazy(Of Boolean) something to hold.
        Return True
    End Function

    ' The page's HTML for ReportResult and a query string a=1&b=2.
    Private Shared Function Export(ByVal reportResult As Integer, ByVal query As String) As String
        ' Each pair splits at its first "=" only, so a value may itself hold "=". "a=1&b=2"
        ' becomes a, 1, b, 2, the alternating name/value list that GetReport expects. A pair
        ' without "=" gives one element and puts every later name and value out of step.
        Dim pairs = query.Split("&"c).SelectMany(Function(pair) pair.Split({"="c}, 2))
        ' GUID=1 and ReportResult come first, and then the caller's pairs follow. GetReport
        ' escapes every name and value.
        Return GetReport({"GUID", "1", "ReportResult", reportResult.ToString()}.Concat(pairs).ToArray())
    End Function

    ' The JSON that the page hands to its script name(...).
    Private Shared Function Script(ByVal html As String, ByVal name As String) As String
        ' The lazy .*? stops at the first "})" after the opening brace. Because "." does not cross
        ' line breaks, the JSON must sit on one line of the HTML. Group 1 is the object without
        ' its parentheses.
        Dim found As Match = Regex.Match(html, name & "\((\{.*?\})\)")
        Assert.True(found.Success, "The page does not call " & name & "(...)")
        Return found.Groups(1).Value
    End Function

    ' A file that the JSON names as \Highrise_Report\..., downloaded from the site.
    Private Shared Function Download(ByVal jsonPath As String) As Byte()
        Return Http.GetByteArrayAsync(BaseUrl.TrimEnd("/"c) & jsonPath.Replace("\\", "/")).Result
    End Function

    ' Each Excel file offered, as its rows with the cells joined by |; each file also holds the logo.
    Private Shared Function ExcelFiles(ByVal html As String) As List(Of List(Of String))
        Dim json As String = Script(html, "ExportExcel")
        ' Without success the JSON names no file, and the loop below would return an empty list.
        Assert.Contains("""IsSuccess"":true", json)
        Dim files As New List(Of List(Of String))
        ' Files are returned in the order the JSON names them. The thousand-row test relies on
        ' that order to tell the first file from the second.
        For Each found As Match In Regex.Matches(json, """FileName"":""(.*?)""")
            Using document = SpreadsheetDocument.Open(New MemoryStream(Download(found.Groups(1).Value)), False)
                ' Single throws unless the workbook has exactly one worksheet.
                Dim sheet As WorksheetPart = document.WorkbookPart.WorksheetParts.Single()
                ' Exactly one image must be present. A sheet without any drawings part throws here
                ' before the count is checked.
                Assert.Single(sheet.DrawingsPart.ImageParts)
                ' Rows come in document order, and each becomes one string. An empty cell still
                ' adds an empty field between bars.
                files.Add(sheet.Worksheet.Descendants(Of Row)().Select(Function(row) String.Join("|", row.Elements(Of Cell)().Select(Function(cell) cell.InnerText))).ToList())
            End Using
        Next
        Return files
    End Function

    ' The text strings of the PDF shown, joined by |.
    Private Shared Function PdfText(ByVal html As String) As String
        ' The PDF name comes from the ShowPDFViwer JSON, not the ExportExcel one.
        Dim reader As New PdfReader(Download(Regex.Match(Script(html, "ShowPDFViwer"), """PDFFileName"":""(.*?)""").Groups(1).Value))
        Dim text As New List(Of String)
        ' iText numbers pages from 1, so the loop covers 1 to NumberOfPages inclusive.
        For page As Integer = 1 To reader.NumberOfPages
            Dim content As String = System.Text.Encoding.ASCII.GetString(reader.GetPageContent(page))
            ' Only literal strings drawn with the Tj operator are taken. Each drawn string becomes
            ' one field, so every cell and label is checked as its own piece.
            text.AddRange(Regex.Matches(content, "\((.*?)\)\s*Tj").Cast(Of Match)().Select(Function(found) found.Groups(1).Value))
        Next
        Return String.Join("|", text)
    End Function

    ''' <summary>
    ''' Sr No is left out of the row constants, and each test puts its own number in front.
    ''' </summary>
    Private Const OrderHeadings As String = "Sr No|PO No|PO Date|Project|Supplier|Material|Qty|Rate|Amount"
    ''' <summary>
    ''' The seeded date 2024-03-05 is shown as 05-03-2024, and the amount is 100 × 350 = 35000.00.
    ''' </summary>
    Private Const CementOrder As String = "910001|05-03-2024|Exp Project One|Exp Supplier A|Exp Cement|100.000|350.00|35000.00"
    ''' <summary>
    ''' The amount is 20 × 60000 = 1200000.00.
    ''' </summary>
    Private Const SteelOrder As String = "910002|20-03-2024|Exp Project One|Exp Supplier B|Exp Steel|20.000|60000.00|1200000.00"

    <Fact>
    Public Sub ExcelHoldsTheHeadingsAndTheRowsOfTheProject()
        ' Two orders fit in one file, so Single holds. Cement comes before steel, which matches
        ' order numbers and dates.
        Dim rows As List(Of String) = ExcelFiles(Export(2, "FileName=RaisePurchaseOrder&ProjectIdStrig=910001")).Single()
        Assert.Equal({OrderHeadings, "1|" & CementOrder, "2|" & SteelOrder}, rows)
    End Sub

    <Theory>
    <InlineData("SupplierId=910002", SteelOrder)>
    <InlineData("FromDate=2024-03-10&ToDate=2024-03-31", SteelOrder)>
    <InlineData("MaterialNo=910002", SteelOrder)>
    <InlineData("Po_No=910001", CementOrder)>
    Public Sub FiltersInTheUrlChooseTheRows(ByVal filter As String, ByVal row As String)
        ' Projects 910001 and 910002 also bring in order 910003 (cement, supplier A, 10-04-2024).
        ' Each filter leaves exactly one row. Supplier 910002 and material 910002 only match
        ' steel. The 10-03 to 31-03 period takes steel on 20-03 and drops cement on 05-03 and
        ' order 910003 on 10-04. Po_No keeps cement.
        Dim rows As List(Of String) = ExcelFiles(Export(2, "FileName=RaisePurchaseOrder&ProjectIdStrig=910001,910002&" & filter)).Single()
        Assert.Equal({OrderHeadings, "1|" & row}, rows)
    End Sub

    <Fact>
    Public Sub PdfHoldsTheLayoutsTitleHeadingsAndTheRows()
        Dim html As String = Export(3, "FileName=RaisePurchaseOrder&ProjectIdStrig=910001")
        ' The two Project One orders go into one file, which gives both counts.
        Assert.Contains("""TottalFileCount"":1,""TotalRecordCount"":2", Script(html, "ShowPDFViwer"))
        Dim text As String = PdfText(html)
        Assert.Contains("|Purchase Orders|", text)
        ' Headings and rows must appear as one unbroken run of strings, in that order.
        Assert.Contains(OrderHeadings & "|1|" & CementOrder & "|2|" & SteelOrder, text)
        ' The page label is the first string drawn, with the number as a separate string.
        Assert.StartsWith("Page |1|", text)
    End Sub

    <Fact>
    Public Sub NoRowsSaysSoInTheExcelJsonAndForThePdf()
        ' No rows are seeded for project 919999.
        Dim query As String = "FileName=RaisePurchaseOrder&ProjectIdStrig=919999"
        Assert.Contains("""IsSuccess"":false,""ClientMessage"":""No Record""", Script(Export(2, query), "ExportExcel"))
        ' For the PDF job the page reports an empty result in its message label rather than in
        ' script JSON.
        Assert.Matches("<span id=""lblMessage""[^>]*>No Records Found !!", Export(3, query))
    End Sub

    <Fact>
    Public Sub ExcelGivesOneFilePerPageOfAThousandRows()
        ' 1001 lines give two files. The first holds the headings plus 1000 rows, so 1001 strings.
        ' The second holds the headings and the last line, and its Sr No continues at 1001. The
        ' amount is 1 × 10 = 10.00.
        Dim files As List(Of List(Of String)) = ExcelFiles(Export(2, "FileName=RaisePurchaseOrder&ProjectIdStrig=910003"))
        Assert.Equal(2, files.Count)
        Assert.Equal(1001, files(0).Count)
        Assert.Equal({OrderHeadings, "1001|910009|01-05-2024|Exp Bulk Project|Exp Supplier A|Exp Steel|1.000|10.00|10.00"}, files(1))
    End Sub

    ' Each of the page's other export procedures, with the parameters its branch passes, gives its rows.
    <Theory>
    <InlineData("Requisition Browse", "PrintType=1&Projectno=910001&FromDate=2024-01-01&ToDate=2024-12-31&MatCatNo=0&MaterialNo=0&ExtraReq=0&Requisition=true", "1|EXR-1|01-03-2024|Exp Project One|1|100.000|Approved")>
    <InlineData("Requisition Browse", "PrintType=2&Projectno=910001&FromDate=2024-01-01&ToDate=2024-12-31&MatCatNo=91&MaterialNo=0&ExtraReq=0&Requisition=true", "1|EXR-1|01-03-2024|Exp Project One|Exp Cement|100.000|Approved")>
    <InlineData("RequisitionBrowseDetail", "Project_Id=910001&Fromdate=2024-01-01&Todate=2024-12-31&SupplierId=910001", "1|EXR-1|01-03-2024|Exp Project One|Exp Cement|100.000|910001|Exp Supplier A|60.000|Approved")>
    <InlineData("Material Browse", "Projectno=910001&FromDate=2024-01-01&ToDate=2024-12-31", "1|EXB-1|20-03-2024|Exp Project One|Exp Supplier A|Exp Cement|60.000|350.00|21000.00")>
    <InlineData("PurchaseBillBrowse", "SummId=0&Project=910001&FromDate=2024-01-01&ToDate=2024-12-31&Status=2", "1|EXB-1|20-03-2024|Exp Project One|Exp Supplier A|910001|21000.00|Approved")>
    <InlineData("PurchaseBillBrowse", "SummId=1&Project=910001&FromDate=2024-01-01&ToDate=2024-12-31", "1|Exp Supplier A|1|21000.00")>
    <InlineData("SupplierReport", "SupplierReportId=1&Projectno=910001&MatCat1Id=0&MaterialNo=0", "1|910001|05-03-2024|Exp Project One|Exp Supplier A|Exp Cement|100.000|60.000|40.000")>
    <InlineData("SupplierReport", "SupplierReportId=2&Projectno=910001&MatCat1Id=0&MaterialNo=0&IsNonZeroQty=1", "1|EXR-1|01-03-2024|Exp Project One|Exp Supplier A|Exp Cement|100.000|60.000|40.000")>
    <InlineData("SupplierReport", "SupplierReportId=4&Projectno=910001&MatCat1Id=0&MaterialNo=0&SupplierId=910001", "1|Exp Supplier A|1|35000.00|21000.00")>
    <InlineData("SupplierReport", "SupplierReportId=5&Projectno=910001&MatCat1Id=91&MatCat2Id=911&MaterialNo=0", "1|Exp Supplier A|100.000|60.000|6.000|54.00")>
    <InlineData("SupplierReport", "SupplierReportId=6&Projectno=910001,910002&MatCat1Id=0&MaterialNo=0", "1|910003|10-04-2024|Exp Project Two|Exp Supplier A|Exp Cement|50.000|340.00|17000.00")>
    <InlineData("SupplierReport", "SupplierReportId=7&Projectno=910001,910002&MatCat1Id=91&MaterialNo=0", "1|Exp Cement|Exp Supplier A|2|150.000|340.00|350.00|345.00")>
    <InlineData("SupplierReport", "SupplierReportId=8&Projectno=910001&MatCat1Id=0&MaterialNo=0", "1|910001|05-03-2024|Exp Supplier A|Exp Cement|15-03-2024|10")>
    <InlineData("SupplierReport", "SupplierReportId=9&Projectno=910001&MatCat1Id=0&MaterialNo=0&fromAmount=1000000", "1|Exp Supplier B|1|1200000.00|0.00")>
    <InlineData("SupplierReport", "SupplierReportId=9&Projectno=910001,910002&MatCat1Id=0&MaterialNo=0&ToDate=2024-03-31", "1|Exp Supplier A|1|35000.00|21000.00")>
    <InlineData("PaymentDetails", "RadioBtnId=0&Projectno=910001", "1|Exp Supplier A|1|21000.00|15000.00|6000.00")>
    <InlineData("PaymentDetails", "RadioBtnId=1&Projectno=910001&SupplierId=910001", "1|EXB-1|20-03-2024|Exp Supplier A|21000.00|01-04-2024|CHQ-91|15000.00")>
    <InlineData("PaymentDetails", "RadioBtnId=2&Projectno=910001&FromDate=2024-03-01&ToDate=2024-03-31", "1|EXB-1|20-03-2024|Exp Supplier A|21000.00|01-04-2024|12")>
    <InlineData("Ratemaster", "RateMasterId=910001", "1|910001|01-03-2024|Exp Cement|Exp Supplier A|345.00")>
    <InlineData("SupplierPoReports", "ReportId=1&ProjectIds=910001", "2|Exp Supplier B|1|1200000.00|97.17")>
    <InlineData("SupplierPoReports", "ReportId=2&ProjectIds=910001", "1|910001|Exp Supplier A|Exp Cement|10-03-2024|15-03-2024|5")>
    <InlineData("SupplierPoReports", "ReportId=3&ProjectIds=910001&MatCatNo=91", "1|Exp Project One|Exp Cement|1|60.000|21000.00")>
    <InlineData("SelectSupplier", "ProjectIds=910001&QutCompId=910001&MaterialNo=910001", "2|910001|25-02-2024|Exp Project One|Exp Cement|Exp Supplier B|355.00|100.000|35500.00")>
    Public Sub EachExportProcedureGivesTheRowsOfItsFilters(ByVal fileName As String, ByVal filters As String, ByVal row As String)
        ' Single requires one file, and Contains lets the expected row sit among others; rows
        ' starting with 2 are second in their file. Some worked figures come from the seed. 100
        ' ordered minus 60 received is 40. Billed 21000 less 15000 paid is 6000. 05-03 to 15-03 is
        ' 10 days, and 20-03 to 01-04 is 12. Delivery 10-03 to receipt 15-03 is 5 days. 1200000 /
        ' (1200000 + 35000) is 97.17 percent. Cement orders of 100 and 50 sum to 150.000 at rates
        ' 340 and 350.
        Assert.Contains(row, ExcelFiles(Export(2, "FileName=" & fileName & "&" & filters)).Single())
    End Sub
End Class
