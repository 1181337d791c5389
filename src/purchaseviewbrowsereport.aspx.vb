Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Configuration
Imports System.Text
Imports System.Web.Services
Imports BusinessLogicLayer
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class PurchaseviewBrowseReport
    Inherits System.Web.UI.Page

    Private _urlmessage As New URLMessage


    ''' <summary>
    ''' Builds a text record from the session's username and, when given, the extra details, then
    ''' makes lblMessage visible. The whole body sits in a Try whose Catch discards everything. So a
    ''' Nothing strAdditionalInfo, whose Length access throws, or a missing session value just ends
    ''' the call quietly, and the label stays as it was.
    ''' </summary>
    Private Sub ExceptionHandler(ByVal ex As Exception, ByVal strAdditionalInfo As String)
        Try

            Dim sbInfo As New System.Text.StringBuilder()
            sbInfo.Append("User=" & Session("username"))

            ' Length is read directly, so callers must pass a String; an empty string adds no
            ' "Additional Info" segment to the record.
            If strAdditionalInfo.Length > 0 Then
                sbInfo.Append("; Additional Info=" & strAdditionalInfo)
            End If

            lblMessage.Visible = True

        Catch ex2 As Exception
            ' discard

        End Try
    End Sub

    ''' <summary>
    ''' Points a loaded Crystal report at the database named in appSettings and binds it to the
    ''' CRReport viewer. DisplayReport stores each document in session before calling this, and
    ''' Page_Init calls it again on every postback with the stored document. Logon details are
    ''' therefore reapplied on each request rather than carried over from the previous one.
    ''' </summary>
    Private Sub ShowReport(ByVal rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Dim ConInfo As New CrystalDecisions.Shared.ConnectionInfo

        ' All appSettings keys read here must exist. AppSettings returns Nothing for a missing
        ' key, and the ToString call then throws; Page_Init catches that and shows the message in
        ' lblMessage.
        ConInfo.DatabaseName = ConfigurationManager.AppSettings("ReportsInitialCatalog").ToString()
        ConInfo.ServerName = ConfigurationManager.AppSettings("ReportsDatasourceName").ToString()
        ' The setting's text is assigned to a Boolean property, so Visual Basic converts it:
        ' "True" and "False" in any case work, while other text throws InvalidCastException before
        ' any table is touched.
        ConInfo.IntegratedSecurity = ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString()
        ' User and password are applied only when the same setting reads FALSE after trimming and
        ' upper-casing, so " false " also qualifies. With integrated security the two credential
        ' keys are never read and may be absent.
        If "FALSE" = ConfigurationManager.AppSettings("ReportsIntegratedSecurity").ToString().Trim().ToUpper() Then
            ConInfo.UserID = ConfigurationManager.AppSettings("ReportsUserID").ToString()
            ConInfo.Password = ConfigurationManager.AppSettings("ReportsPassword").ToString()
        End If

        ' Each table in the report carries its own design-time logon information. The loop copies
        ' the shared ConnectionInfo into every table's LogOnInfo and applies it, so all tables of
        ' the main report query the server and catalog configured above.
        Dim tables As CrystalDecisions.CrystalReports.Engine.Tables = rptDoc.Database.Tables
        Dim table As CrystalDecisions.CrystalReports.Engine.Table
        Dim tableLogoninfo As TableLogOnInfo
        For Each table In tables
            tableLogoninfo = table.LogOnInfo
            tableLogoninfo.ConnectionInfo = ConInfo
            table.ApplyLogOnInfo(tableLogoninfo)
        Next

        ' Viewer options are set before ReportSource is assigned. DataBind then renders the report
        ' with the connection already applied to its tables.
        CRReport.HasCrystalLogo = False
        CRReport.HasToggleGroupTreeButton = False
        CRReport.ReportSource = rptDoc
        CRReport.DataBind()

        ' The export button is enabled on every call, including the postback re-renders that
        ' Page_Init triggers with the session document.
        CRReport.HasExportButton = True
    End Sub
    ''' <summary>
    ''' Polls the document's HasRecords up to the count given by the ReportDelay appSetting and
    ''' leaves as soon as records are reported. The setting's text is compared with an Integer, so
    ''' Visual Basic converts it numerically; non-numeric text throws InvalidCastException.
    ''' </summary>
    Private Sub ReportDelay(ByVal objReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        Dim iIndex As Integer = 0
        Do While iIndex < ConfigurationManager.AppSettings("ReportDelay")

            If (objReportDocument.HasRecords) Then
                Exit Do
            End If

            iIndex += 1
        Loop
    End Sub
    ''' <summary>
    ''' Runs at Init, which comes before view state and control events, so the viewer has its report
    ''' source before it handles paging or export postbacks. On first load, a ReportResult of 2 or 3
    ''' sends the request to the Excel/PDF export path. Any other value renders in the Crystal
    ''' viewer through DisplayReport. On postbacks the document kept in session is reattached
    ''' instead of being rebuilt. Every exception from these paths ends in the Catch below, which is
    ''' the only place the user sees a failure.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        Try
            ViewState("Querystring") = Request.QueryString

            ' Hidden at the start of each request so text from an earlier failure is not shown
            ' again; the Catch block is what makes it visible when something goes wrong.
            lblMessage.Visible = False
            'For Report Directly Show on PDF or Excel
            Dim urlmessage As New URLMessage()
            Dim reportResult As Integer = 0
            ' Val returns 0 for empty or non-numeric text instead of throwing, so an absent
            ' ReportResult falls through to the viewer branch. "2" means Excel and "3" means PDF,
            ' as the comments below mark.
            reportResult = Val(urlmessage.GetParam("ReportResult", ""))
            ' The module name is passed to DisplayExcelNPdf, which forwards it to GeneratePDF as
            ' the XML root directory name for the PDF renderer.
            Dim moduleName As String = Constants.MODULE_LIST.Purchase.ToString
            ' On first load both connection-string entries are checked up front, even though each
            ' branch uses only one. A site missing either entry fails at once with a clear
            ' "Missing" message in lblMessage.
            If (Not IsPostBack) Then

                '--Check for the Connection string find
                If (IsNothing(ConfigurationManager.ConnectionStrings("HighrisePurchaseWebConnectionString"))) Then
                    Throw New System.Exception("Connection String(HighrisePurchaseWebConnectionString) Missing")
                ElseIf (IsNothing(ConfigurationManager.ConnectionStrings("HighriseReportConnectionString"))) Then
                    Throw New System.Exception("Connection String(HighriseReportConnectionString) Missing")
                End If
                ' The export results (2 = Excel, 3 = PDF) use the report connection string and
                ' hide the viewer. Their output reaches the browser through the startup script
                ' registered in CreateExcel or DisplayExcelNPdf, not through CRReport.
                If (reportResult = 2 Or reportResult = 3) Then
                    ' SetConnectionString is assigned before the export code runs. Any
                    ' business-layer data access made during this request, such as
                    ' ReportExportBL's export query, therefore happens after the connection has
                    ' been chosen.
                    DBConnectionBL.SetConnectionString = ConfigurationManager.ConnectionStrings("HighriseReportConnectionString").ToString()

                    CRReport.Visible = False
                    'Export directly selected PDF or Excel
                    DisplayExcelNPdf(reportResult, 1, moduleName)
                Else


                    ' The viewer path uses the purchase connection string for business-layer calls
                    ' made while building reports, such as QuotationComparisonBL, POBrowseBL and
                    ' POAdvanceBL. The Crystal tables themselves get their connection from
                    ' appSettings in ShowReport.
                    DBConnectionBL.SetConnectionString = ConfigurationManager.ConnectionStrings("HighrisePurchaseWebConnectionString").ToString()

                    DisplayReport()

                End If
            Else
                ' A postback reuses the document DisplayReport stored, so the URL arguments are
                ' not parsed again and the .rpt file is not reloaded. If the session no longer
                ' holds a document, the report is rebuilt from the current arguments.
                If Not IsNothing(Session("HighrisePurchaseReportDocument")) Then
                    Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument
                    ' CType throws InvalidCastException if the session slot holds something other
                    ' than a ReportDocument. DisplayReport only ever stores ReportDocument
                    ' instances under this key.
                    rptDoc = CType(Session("HighrisePurchaseReportDocument"), ReportDocument)
                    ShowReport(rptDoc)


                Else
                    DisplayReport()
                End If
            End If

        Catch ex As Exception
            ' Each failure from the branches above lands here. The full exception text, including
            ' the stack trace from ToString, is written through Logger. lblMessage then gets one
            ' of three texts, chosen by searching ex.Message.
            Dim logger As New Logger()
            logger.WriteToFile("Report Exception : " + ex.ToString())
            ' A message containing "Load report" shows a holding text and calls Recycle on a new
            ' AppPool object. The match is on message wording, so a load error phrased differently
            ' falls to the generic branch.
            If ex.Message.ToString().Trim().Contains("Load report") Then
                lblMessage.Text = "Please wait..."
                lblMessage.Visible = True
                Dim objApps As New AppPool()
                objApps.Recycle()

            ElseIf ex.Message.ToString().Trim().Contains("Invalid index. (Exception from HRESULT:") Then
                ' Messages containing the "Invalid index" HRESULT prefix are replaced by a fixed
                ' text telling the user the report format is not supported, instead of the raw
                ' library message.
                lblMessage.Text = "Incorrect/Unsupported Report Format Found."
                lblMessage.Visible = True

            Else
                ' Everything else shows the raw message. This includes the "... Not Found"
                ' IOExceptions thrown by DisplayReport for missing report files, the
                ' connection-string checks above, and exceptions rethrown from the PDF export.
                lblMessage.Text = ex.Message
                lblMessage.Visible = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Empty on purpose of the page's design: report work is done in Page_Init so it precedes
    ''' view-state processing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Writes a message to a fixed text file on the server. The first call creates the file and
    ''' writes only the message. Later calls append a blank spacer line and a "Logged At:" line with
    ''' the current time, then the message. Shared, so it uses no page state; a missing directory
    ''' makes CreateText throw.
    ''' </summary>
    Protected Shared Sub Logerror(ByVal err As String)
        Dim strPath As String = "C:\Highrise_Documents\rerport.txt"

        If (Not System.IO.File.Exists(strPath)) Then
            ' Create the file.
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(strPath)

            sw.WriteLine(err)
            sw.Flush()

            sw.Close()
        Else

            Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(strPath)
            sw.WriteLine("                                                                                         ")
            sw.WriteLine("Logged At:" & DateTime.Now & "********************************************************************")
            sw.WriteLine(err)

            sw.Flush()
            sw.Close()

        End If
    End Sub

    ''' <summary>
    ''' Runs when the page unloads. It disposes only the viewer control, not the ReportDocument,
    ''' which stays in session for the next postback. DisplayReport closes that document when a new
    ''' report replaces it. GC.Collect then forces a full collection at the end of every request.
    ''' </summary>
    Protected Sub viewBrowseReport_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        CRReport.Dispose()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Builds the Crystal report chosen by the FileName argument and shows it in CRReport. Most
    ''' branches follow the same steps: resolve a .rpt path through Services.ReportCall using the
    ''' module and GUID, throw an IOException naming the file if it is missing, load it, fill
    ''' formula fields and a record selection formula, store the document in session, then call
    ''' ShowReport. Callers send comparison operators as the tokens GES, LES and EQ, which become
    ''' &gt;=, &lt;= and =. A FileName that matches no Case only logs start and end, after the old
    ''' session document has been closed.
    ''' </summary>
    Private Sub DisplayReport()

        Dim reportpath As String
        Dim logger As New Logger()
        logger.WriteToFile("DisplayReport Sub : Start")
        ' Closes and drops any previously stored document first, so each session holds at most one
        ' open ReportDocument. TypeOf also returns False for a missing or non-report session
        ' value, so no cast is attempted then.
        If TypeOf Session("HighrisePurchaseReportDocument") Is ReportDocument Then
            CType(Session("HighrisePurchaseReportDocument"), ReportDocument).Close()
            Session.Remove("HighrisePurchaseReportDocument")
        End If
        ' A new document per request; it is put into session only after a branch has finished
        ' loading and configuring it.
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Dim reportname As String = ""
        Dim SelectionFormula As String = ""

        ' Shared by the branches that pass values as Crystal parameters through
        ' CRReport.ParameterFieldInfo rather than through the document. Those values reach the
        ' report when ShowReport assigns it to the viewer.
        Dim pField As CrystalDecisions.Shared.ParameterField
        Dim pFields As CrystalDecisions.Shared.ParameterFields
        Dim pDiscreteValue As CrystalDecisions.Shared.ParameterDiscreteValue
        ' Matching is exact and case-sensitive. Values such as "Requisition Browse", with a space,
        ' and "RequisitionBrowseDetail" select different branches.
        Select Case _urlmessage.GetParam("FileName", "").ToString()

            Case "Suppliermaster"

                logger.WriteToFile("Case : Suppliermaster : Start")
                Dim SupplierNo As Integer
                ' Convert.ToInt32 throws FormatException for blank or non-numeric text, so a
                ' SupplierNo that cannot be parsed ends in Page_Init's handler with the framework
                ' message.
                If _urlmessage.GetParam("SupplierNo", "").ToString() IsNot Nothing Then
                    SupplierNo = Convert.ToInt32(_urlmessage.GetParam("SupplierNo", ""))
                End If
                logger.WriteToFile("Case : Suppliermaster : Load Start")
                ' Services.ReportCall turns module, report file name and GUID into a file path.
                ' The File.Exists check turns a missing file into a readable "... Not Found"
                ' message before the Crystal engine is asked to load it.
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "vendor_approval.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("vendor_approval.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("vendor_approval.rpt Not Found")
                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                logger.WriteToFile("Case : Suppliermaster : Load End")
                ' The first formula field, picked by position, receives the supplier number as
                ' unquoted text, so the report sees a numeric literal: SupplierNo 42 gives formula
                ' text 42. Reordering formulas in the .rpt changes which field gets it.
                rptDoc.DataDefinition.FormulaFields(0).Text = "" & SupplierNo & ""

                ' The last RecordSelectionFormula assignment is the one the report keeps, which in
                ' this branch is the sbSelectionFormula value set further down.
                rptDoc.RecordSelectionFormula = SelectionFormula
                logger.WriteToFile("Case : Suppliermaster : Formula --->" & SelectionFormula)
                'BEGIN CODING TO PASS VALUES TO CRPARAMETER FIELDS OF THE REPORT

                pField = New CrystalDecisions.Shared.ParameterField()
                pFields = New CrystalDecisions.Shared.ParameterFields()
                pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()

                ' The Supplier_no parameter gets one discrete value. The collection is attached to
                ' the viewer, not the document, so it takes effect when ShowReport assigns the
                ' report source.
                pField.ParameterFieldName = "Supplier_no"
                pDiscreteValue.Value = SupplierNo

                pField.CurrentValues.Add(pDiscreteValue)
                pFields.Add(pField)

                CRReport.ParameterFieldInfo = pFields
                Dim Formula As String = _urlmessage.GetParam("sbSelectionFormula", "").ToString()
                ' Only EQ is translated in this branch, so GES or LES tokens in sbSelectionFormula
                ' reach Crystal unchanged. Example: "{supplier.suppno} EQ 42" becomes
                ' "{supplier.suppno} = 42".
                Formula = Formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = Formula
                logger.WriteToFile("Case : Suppliermaster : ShowReport Start")
                ' Stored before ShowReport, so the session holds the configured document even if
                ' binding throws. A postback then reattaches it through Page_Init.
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : Suppliermaster : ShowReport Complete")
                logger.WriteToFile("Case : Suppliermaster : End")
            Case "RequisitionBrowseDetail"

                logger.WriteToFile("Case : RequisitionBrowseDetail : Start")
                Dim Projno As String = ""
                Dim fromdate As Date
                Dim todate As Date
                ' Project_Id is a comma-separated list used only for the Projnm heading formula;
                ' the rows themselves are filtered by the SelectionFormula argument.
                If _urlmessage.GetParam("Project_Id", "") IsNot Nothing Then
                    Projno = _urlmessage.GetParam("Project_Id", "").ToString()
                End If
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If

                If _urlmessage.GetParam("Fromdate", "") IsNot Nothing Then
                    ' CType from String to DateTime parses with the server's current culture, so
                    ' the caller's date text must suit that culture. Unparseable text throws
                    ' InvalidCastException.
                    fromdate = CType(_urlmessage.GetParam("Fromdate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("Todate", "") IsNot Nothing Then
                    todate = CType(_urlmessage.GetParam("Todate", "").ToString(), DateTime)
                End If

                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "ReqTracking1.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("ReqTracking1.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("ReqTracking1.rpt Not Found")
                End If
                rptDoc.Load(reportpath)

                logger.WriteToFile("Case : RequisitionBrowseDetail : Load End")
                ' The date is formatted dd/MM/yyyy and wrapped in single quotes so the report
                ' receives a Crystal string literal rather than a date value. The report's formula
                ' treats it as display text.
                rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("Todate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"


                ' Each project id overwrites the same Projnm formula, so only the last item
                ' survives: "4,7,9" leaves Projnm as '9'. An empty list splits into one empty
                ' element and gives ''.
                Dim arrProjno() As String = Projno.Split(",")
                Dim str As String
                For Each str In arrProjno
                    rptDoc.DataDefinition.FormulaFields("Projnm").Text = "'" & str & "'"
                Next

                ' Replacements run GES, LES, then EQ. Replace is case-sensitive and changes every
                ' occurrence, so the tokens must not appear inside field names or quoted values.
                ' Example: "{X.Qty} GES 5" becomes "{X.Qty} >= 5".
                Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                formula = formula.Replace("EQ", "=")
                formula = formula.Replace("GES", ">=")
                formula = formula.Replace("LES", "<=")
                rptDoc.RecordSelectionFormula = formula
                logger.WriteToFile("Case : RequisitionBrowseDetail : Formula --->" & formula)
                logger.WriteToFile("Case : RequisitionBrowseDetail : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : RequisitionBrowseDetail : ShowReport Complete")
                logger.WriteToFile("Case : RequisitionBrowseDetail : End")
            ' Enquiry listing: the report is filtered only by the translated SelectionFormula
            ' argument, with no formula fields or parameters set. CInt on Enquiry_Id still throws
            ' for non-numeric text.
            Case "EnquiryBrowse"
                logger.WriteToFile("Case : EnquiryBrowse : Start")
                Dim EnqId As Integer
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                If _urlmessage.GetParam("Enquiry_Id", "") IsNot Nothing Then
                    EnqId = CInt(_urlmessage.GetParam("Enquiry_Id", "").ToString())
                End If


                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Enquiry.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("Enquiry.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("Enquiry.rpt Not Found")
                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                Dim Formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                Formula = Formula.Replace("GES", ">=")
                Formula = Formula.Replace("LES", "<=")
                Formula = Formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = Formula
                logger.WriteToFile("Case : EnquiryBrowse : Formula --->" & Formula)
                logger.WriteToFile("Case : EnquiryBrowse : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : EnquiryBrowse : ShowReport Complete")
                logger.WriteToFile("Case : EnquiryBrowse : End")
            ' This report is fed a DataSet from QuotationComparisonBL instead of querying through
            ' its own tables. It receives no record selection formula from the caller.
            Case "QuoatationComparison"
                logger.WriteToFile("Case : QuoatationComparison : Start")
                Dim QuotCompId As Integer
                If _urlmessage.GetParam("QuotCompID", "") IsNot Nothing Then
                    QuotCompId = CInt(_urlmessage.GetParam("QuotCompID", ""))

                End If



                Dim QuotationComparisonBL As New QuotationComparisonBL()
                Dim QuotationComparison_ds As DataSet

                ' GetQuotCompForPrint returns several tables, and only the third (index 2) is
                ' bound to the report. That table's position and columns must stay in step with
                ' what the .rpt expects.
                QuotationComparison_ds = QuotationComparisonBL.GetQuotCompForPrint(QuotCompId, _urlmessage.GetParam("GUID", "").ToString())

                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "QuotationComparision.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("QuotationComparision.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("QuotationComparision.rpt Not Found")

                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                ' Must follow Load, since the document has no tables to bind data to until a
                ' report file is loaded.
                rptDoc.SetDataSource(QuotationComparison_ds.Tables(2))
                ' ShowReport assigns ReportSource again after applying the connection, so that
                ' later assignment is the one the viewer uses.
                CRReport.ReportSource = (rptDoc)
                logger.WriteToFile("Case : QuoatationComparison : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : QuoatationComparison : ShowReport Complete")
                logger.WriteToFile("Case : QuoatationComparison : End")
            ' Quotation-comparison listing: filtered only by the translated SelectionFormula
            ' argument; no formula fields or parameters are set.
            Case "QuoatationComparisonBrowse"

                logger.WriteToFile("Case : QuoatationComparisonBrowse : Start")

                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If

                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "CompareQuotation.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("CompareQuotation.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("CompareQuotation.rpt Not Found")

                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                Dim Formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                Formula = Formula.Replace("GES", ">=")
                Formula = Formula.Replace("LES", "<=")
                Formula = Formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = Formula
                logger.WriteToFile("Case : QuoatationComparisonBrowse : Formula --->" & Formula)
                logger.WriteToFile("Case : QuoatationComparisonBrowse : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : QuoatationComparisonBrowse : ShowReport Complete")
                logger.WriteToFile("Case : QuoatationComparisonBrowse : End")
            ' The filter comes from the Formula argument, not SelectionFormula. The date range is
            ' printed through the Fromdate and Todate formulas as quoted dd/MM/yyyy text.
            Case "Ratemaster"
                logger.WriteToFile("Case : Ratemaster : Start")
                Dim fromdate As Date
                Dim todate As Date

                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "ratemaster.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("ratemaster.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("ratemaster.rpt Not Found")


                End If
                ' Dates are parsed after the report-file check, so a missing .rpt is reported
                ' before any date-parsing error.
                If _urlmessage.GetParam("Fromdate", "") IsNot Nothing Then
                    fromdate = CType(_urlmessage.GetParam("Fromdate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("Todate", "") IsNot Nothing Then
                    todate = CType(_urlmessage.GetParam("Todate", "").ToString(), DateTime)
                End If

                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("Todate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                If _urlmessage.GetParam("Formula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("Formula", "")
                End If

                Dim formula As String = _urlmessage.GetParam("Formula", "").ToString()

                formula = formula.Replace("GES", ">=")
                formula = formula.Replace("LES", "<=")
                formula = formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = formula
                logger.WriteToFile("Case : Ratemaster : Formula --->" & formula)
                logger.WriteToFile("Case : Ratemaster : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : Ratemaster : ShowReport Complete")
                logger.WriteToFile("Case : Ratemaster : End")
            ' ReportID chooses between the purchase-order browse listing (0) and a single printed
            ' order (1). The formula may contain a ProjectIdSelectionFormula placeholder expanded
            ' from ProjectIdStrig. ReportwithTax, FileNameId and TCurrPO pick among layout
            ' variants, and each becomes 0 when empty.
            Case "RaisePurchaseOrder"

                logger.WriteToFile("Case : RaisePurchaseOrder : Start")
                Dim ReportNo As Integer
                Dim withtaxInt As Integer
                Dim withtax As String
                Dim FileNameId As Integer
                Dim FileName As String = ""
                Dim TCurrencyId As Integer
                Dim TCurrencyStr As String = ""
                Dim Po_No As String
                Dim fromdate As Date
                Dim todate As Date
                Dim SelectionFormula1 As String
                Dim arrProjId() As String
                Dim Project_Id As String
                Dim ProjId As String
                Dim ProjAddress_dt As DataTable
                Dim Tax_ds As DataTable
                Dim POBrowseBL = New POBrowseBL
                If _urlmessage.GetParam("ReportID", "") IsNot Nothing Then
                    ReportNo = CInt(_urlmessage.GetParam("ReportID", ""))
                End If
                If _urlmessage.GetParam("Formula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("Formula", "").ToString()
                End If

                ' Expands a comma list into an OR chain: "4,7" gives " And ({PO_Header.Project_Id}
                ' = 4 or {PO_Header.Project_Id} = 7". The opening parenthesis is written here and
                ' no closing one is added, so the caller's formula must supply ")" right after the
                ' placeholder.
                If _urlmessage.GetParam("ProjectIdStrig", "") IsNot Nothing Then
                    Project_Id = _urlmessage.GetParam("ProjectIdStrig", "").ToString()
                    arrProjId = Project_Id.Split(",")
                    ProjId = ""
                    For Each ProjectId As String In arrProjId
                        If ProjId = "" Then
                            ProjId = " And ({PO_Header.Project_Id} = " + ProjectId
                        Else
                            ProjId = ProjId + " or {PO_Header.Project_Id} = " + ProjectId
                        End If
                    Next

                    ' This expansion happens before GES/LES/EQ translation. The project clause
                    ' already uses a literal "=", which the later EQ replacement does not touch.
                    SelectionFormula = SelectionFormula.Replace("ProjectIdSelectionFormula", ProjId)
                End If
                ' SelectionFormula1 is the working copy that both ReportNo branches translate and
                ' assign; SelectionFormula keeps the untranslated text.
                SelectionFormula1 = SelectionFormula.ToString()

                If _urlmessage.GetParam("ReportwithTax", "") IsNot Nothing Then
                    withtax = _urlmessage.GetParam("ReportwithTax", "").ToString()
                End If
                ' Empty text maps to 0 rather than reaching Convert.ToInt32, which throws on "".
                ' In Visual Basic a Nothing string also equals "", so an unset withtax gives 0 as
                ' well. 0 selects the layout without tax; 1 adds the tax names in ReportNo 1.
                If withtax = "" Then
                    withtaxInt = 0
                Else
                    withtaxInt = Convert.ToInt32(withtax)
                End If
                If _urlmessage.GetParam("FileNameId", "") IsNot Nothing Then
                    FileName = _urlmessage.GetParam("FileNameId", "").ToString()
                End If
                If FileName = "" Then
                    FileNameId = 0
                Else
                    FileNameId = CInt(FileName)
                End If

                If _urlmessage.GetParam("TCurrPO", "") IsNot Nothing Then
                    TCurrencyStr = _urlmessage.GetParam("TCurrPO", "").ToString()
                End If
                If TCurrencyStr = "" Then
                    TCurrencyId = 0
                Else
                    TCurrencyId = CInt(TCurrencyStr)
                End If

                ' Only ReportID 0 (listing) and 1 (single order) configure the document in this
                ' branch.
                Select Case ReportNo
                    Case 0

                        If (withtaxInt = 0) Then
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "POBrowse.rpt", _urlmessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = ("POBrowse.rpt")
                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException("POBrowse.rpt Not Found")

                            End If
                        Else
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "POBrowse_Tax.rpt", _urlmessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = ("POBrowse_Tax.rpt")
                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException("POBrowse_Tax.rpt Not Found")
                            End If
                        End If
                        ' This listing reads FromDate and ToDate only when they are not empty;
                        ' otherwise Date's default value is kept. The assignment relies on Visual
                        ' Basic's implicit String-to-Date conversion in the server culture.
                        If (_urlmessage.GetParam("FromDate", "") <> "") Then
                            fromdate = _urlmessage.GetParam("FromDate", "")
                        End If
                        If (_urlmessage.GetParam("ToDate", "") <> "") Then
                            todate = _urlmessage.GetParam("ToDate", "")
                        End If

                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        ' Formula names here are lower-case fromdate and todate and must match the
                        ' names defined in the loaded .rpt. A missing formula name makes the
                        ' lookup throw.
                        rptDoc.DataDefinition.FormulaFields("fromdate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                        rptDoc.DataDefinition.FormulaFields("todate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                    Case 1
                        ' FileNameId 2 takes precedence over currency. The without-rate layout is
                        ' loaded, filtered, stored and shown here, and the Sub exits. That skips
                        ' the company and tax formulas and the closing log lines below.
                        If (FileNameId = 2) Then
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Purchase_Order_wo_rate.rpt", _urlmessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = ("Purchase_Order_wo_rate.rpt")
                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException("Purchase_Order_wo_rate.rpt Not Found")

                            End If
                            rptDoc.Load(reportpath)
                            lblMessage.Visible = False
                            SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                            SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                            SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                            rptDoc.RecordSelectionFormula = SelectionFormula1
                            Session("HighrisePurchaseReportDocument") = rptDoc
                            ShowReport(rptDoc)
                            Exit Sub
                        ElseIf (TCurrencyId = 1) Then
                            ' Reached for TCurrencyId 1, which selects the foreign-currency order
                            ' layout. Any other value, including 0 from an empty TCurrPO, uses the
                            ' standard layout in the Else.
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "PurchaseForeign_Order.rpt", _urlmessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = ("PurchaseForeign_Order.rpt")
                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException("PurchaseForeign_Order.rpt Not Found")

                            End If
                        Else
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Purchase_Order.rpt", _urlmessage.GetParam("GUID", "").ToString())
                            lblrepotName.Text = ("Purchase_Order.rpt")
                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException("Purchase_Order.rpt Not Found")
                            End If
                        End If

                        logger.WriteToFile("Case : RaisePurchaseOrder : Load Start")
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        logger.WriteToFile("Case : RaisePurchaseOrder : Load End")
                        logger.WriteToFile("Po_No :" & _urlmessage.GetParam("Po_No", ""))
                        If _urlmessage.GetParam("Po_No", "") IsNot Nothing Then
                            logger.WriteToFile("Po_No in if:" & _urlmessage.GetParam("Po_No", ""))
                            Po_No = _urlmessage.GetParam("Po_No", "").ToString()
                            logger.WriteToFile("GetCompanyDetailsPOWise start")
                            ' Convert.ToInt32 on the Po_No text throws for blank or non-numeric
                            ' values. Company and project details come from the first row only, so
                            ' an empty result table makes Rows(0) throw.
                            ProjAddress_dt = POBrowseBL.GetCompanyDetailsPOWise(Convert.ToInt32(Po_No))
                            logger.WriteToFile("GetCompanyDetailsPOWise End")
                            ' Values are trimmed and wrapped in single quotes to become Crystal
                            ' string literals, so they must not themselves contain a single quote.
                            rptDoc.DataDefinition.FormulaFields("compname").Text = "'" & ProjAddress_dt.Rows(0)("CName").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("compaddr").Text = "'" & ProjAddress_dt.Rows(0)("CAddress").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("projName").Text = "'" & ProjAddress_dt.Rows(0)("Projnm").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("projaddr").Text = "'" & ProjAddress_dt.Rows(0)("Address").ToString().Trim() & "'"
                        End If
                        ' Tax headings are loaded only for the tax layout (withtaxInt 1).
                        ' GetTaxHeaderDetails is keyed by the trimmed Po_No text and the GUID, and
                        ' its first row supplies the eight tax names.
                        If (withtaxInt = 1) Then

                            Tax_ds = POBrowseBL.GetTaxHeaderDetails(_urlmessage.GetParam("Po_No", "").ToString().Trim(), _urlmessage.GetParam("GUID", "").ToString())
                            rptDoc.DataDefinition.FormulaFields("Tname1").Text = "'" & Tax_ds.Rows(0)("tax_name1").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("Tname2").Text = "'" & Tax_ds.Rows(0)("tax_name2").ToString().Trim() & "'"
                            ' Tname3, Tname4, Tname7 and Tname8 get the text without quotes. The
                            ' report therefore parses these as formula expressions, such as a
                            ' number, rather than as string literals.
                            rptDoc.DataDefinition.FormulaFields("Tname3").Text = "" & Tax_ds.Rows(0)("tax_name3").ToString().Trim() & ""
                            rptDoc.DataDefinition.FormulaFields("Tname4").Text = "" & Tax_ds.Rows(0)("tax_name4").ToString().Trim() & ""
                            rptDoc.DataDefinition.FormulaFields("Tname5").Text = "'" & Tax_ds.Rows(0)("tax_name5").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("Tname6").Text = "'" & Tax_ds.Rows(0)("tax_name6").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("Tname7").Text = "" & Tax_ds.Rows(0)("tax_name7").ToString().Trim() & ""
                            rptDoc.DataDefinition.FormulaFields("Tname8").Text = "" & Tax_ds.Rows(0)("tax_name8").ToString().Trim() & ""
                        End If
                        logger.WriteToFile("UrlString:" & SelectionFormula1)
                        ' The log lines around the replacements record the formula before and
                        ' after translation, so the caller's token text can be compared with what
                        ' Crystal receives.
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        logger.WriteToFile("GES Replaced")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        logger.WriteToFile("LES Replaced")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        logger.WriteToFile("selection formula:" + SelectionFormula1)
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                End Select

                ' Reached for every ReportID except the FileNameId 2 early exit, which stores and
                ' shows its own document.
                logger.WriteToFile("Case : RaisePurchaseOrder : Formula --->" & SelectionFormula1)
                logger.WriteToFile("Case : RaisePurchaseOrder : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : RaisePurchaseOrder : ShowReport Complete")
                logger.WriteToFile("Case : RaisePurchaseOrder : End")
            ' ReportType chooses which builder replaces rptDoc: PrintBrowse gives the advance
            ' browse listing, and PrintVoucher gives the single advance note.
            Case "AdvanceVoucher"
                logger.WriteToFile("Case : AdvanceVoucher : Start")
                If (_urlmessage.GetParam("ReportType", "") IsNot Nothing) Then
                    Dim reportType1 As String = _urlmessage.GetParam("ReportType", "")
                    If (reportType1 = "PrintBrowse") Then
                        rptDoc = PrepareAdvanceBrowseReport()
                    End If
                    If (reportType1 = "PrintVoucher") Then
                        rptDoc = PrepareVoucherReport()
                    End If

                End If
                logger.WriteToFile("Case : AdvanceVoucher : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : AdvanceVoucher : ShowReport Complete")
                logger.WriteToFile("Case : AdvanceVoucher : End")
            ' ReportID selects one of four bill layouts. Layouts 1 and 2 also receive display
            ' values (project, supplier, status, PO number, period, view type and summary id) as
            ' quoted formula text.
            Case "PurchaseBillBrowse"
                logger.WriteToFile("Case : PurchaseBillBrowse : Start")
                Dim ReportNo As Integer
                Dim SelectionFormula1 As String = ""
                If _urlmessage.GetParam("ReportID", "") IsNot Nothing Then
                    ReportNo = CInt(_urlmessage.GetParam("ReportID", ""))
                End If
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                Select Case ReportNo
                    Case 1
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Purchase_Bill_Browse.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Purchase_Bill_Browse.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Purchase_Bill_Browse.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                        ' These values come straight from the arguments and are only wrapped in
                        ' quotes. They label the output and do not filter it; filtering comes from
                        ' SelectionFormula1.
                        rptDoc.DataDefinition.FormulaFields("Project").Text = "'" & _urlmessage.GetParam("Project", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Supplier").Text = "'" & _urlmessage.GetParam("Supplier", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Status").Text = "'" & _urlmessage.GetParam("Status", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("PONO").Text = "'" & _urlmessage.GetParam("PONO", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Dateperiod").Text = "'" & _urlmessage.GetParam("Dateperiod", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("viewType").Text = "'" & _urlmessage.GetParam("viewType", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("SummId").Text = "'" & _urlmessage.GetParam("SummId", "").ToString() & "'"
                    Case 2
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Purchase_Bill_Summary.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Purchase_Bill_Summary.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Purchase_Bill_Summary.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                        rptDoc.DataDefinition.FormulaFields("Project").Text = "'" & _urlmessage.GetParam("Project", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Supplier").Text = "'" & _urlmessage.GetParam("Supplier", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Status").Text = "'" & _urlmessage.GetParam("Status", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("PONO").Text = "'" & _urlmessage.GetParam("PONO", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("Dateperiod").Text = "'" & _urlmessage.GetParam("Dateperiod", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("viewType").Text = "'" & _urlmessage.GetParam("viewType", "").ToString() & "'"
                        rptDoc.DataDefinition.FormulaFields("SummId").Text = "'" & _urlmessage.GetParam("SummId", "").ToString() & "'"
                    Case 3
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "PurchaseBill1.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("PurchaseBill1.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("PurchaseBill1.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                        rptDoc.DataDefinition.FormulaFields("Projnm").Text = "'" & _urlmessage.GetParam("Project", "").ToString() & "'"
                    Case 4
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "PB_OC_Bill.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("PB_OC_Bill.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("PB_OC_Bill.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        SelectionFormula1 = SelectionFormula1.Replace("GES", ">=")
                        SelectionFormula1 = SelectionFormula1.Replace("LES", "<=")
                        SelectionFormula1 = SelectionFormula1.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = SelectionFormula1
                End Select
                logger.WriteToFile("Case : PurchaseBillBrowse : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : PurchaseBillBrowse : ShowReport Complete")
                logger.WriteToFile("Case : PurchaseBillBrowse : End")
            ' The project name goes into the Projnm heading formula. The log records the
            ' untranslated SelectionFormula, while the report receives the translated Formula.
            Case "PurchaseBillApprove"
                logger.WriteToFile("Case : PurchaseBillApprove : Start")
                Dim Projname As String = String.Empty
                If _urlmessage.GetParam("ProjectName", "") IsNot Nothing Then
                    Projname = _urlmessage.GetParam("ProjectName", "")
                End If

                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                logger.WriteToFile("Case : PurchaseBillApprove : Load Start")
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Purchasebill.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("Purchasebill.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("Purchasebill.rpt Not Found")

                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                logger.WriteToFile("Case : PurchaseBillApprove : Load End")
                Dim Formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                Formula = Formula.Replace("GES", ">=")
                Formula = Formula.Replace("LES", "<=")
                Formula = Formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = Formula
                rptDoc.DataDefinition.FormulaFields("Projnm").Text = "'" & Projname + "'"
                logger.WriteToFile("Case : PurchaseBillApprove : Formula --->" & SelectionFormula)
                logger.WriteToFile("Case : PurchaseBillApprove : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : PurchaseBillApprove : ShowReport Complete")
                logger.WriteToFile("Case : PurchaseBillApprove : End")
            ' All optional arguments are read first, then ReportID picks one of several supplier,
            ' short-supply and PO-analysis layouts. Cases 0 to 5 pass dates as quoted dd/MM/yyyy
            ' formula text. Cases 6, 8 and 9 pass them as Crystal parameters in yyyy/MM/dd or
            ' MM/dd/yyyy form.
            Case "SupplierReport"
                logger.WriteToFile("Case : SupplierReport : Start")
                Dim ProjNo As String = ""
                Dim fromAmount As String = ""
                Dim toAmount As String = ""
                Dim ReportNo As Integer
                Dim WithoutZero As Integer
                Dim SupplierNo As Integer
                Dim fromdate As Date
                Dim todate As Date
                If _urlmessage.GetParam("ReportID", "") IsNot Nothing Then
                    ReportNo = CInt(_urlmessage.GetParam("ReportID", ""))
                End If
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                If _urlmessage.GetParam("FromDate", "") IsNot Nothing Then
                    fromdate = CType(_urlmessage.GetParam("FromDate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") IsNot Nothing Then
                    todate = CType(_urlmessage.GetParam("ToDate", "").ToString(), DateTime)
                End If
                ' Guarded against both Nothing and "", so CInt only sees non-empty text. And is
                ' not short-circuiting, so GetParam is called for both sides of each check.
                If Not _urlmessage.GetParam("WithoutZero", "") Is Nothing And Not _urlmessage.GetParam("WithoutZero", "") = "" Then
                    WithoutZero = CInt(_urlmessage.GetParam("WithoutZero", "").ToString())
                End If
                If Not _urlmessage.GetParam("SupplierNo", "") Is Nothing And Not _urlmessage.GetParam("SupplierNo", "") = "" Then
                    SupplierNo = CInt(_urlmessage.GetParam("SupplierNo", "").ToString())
                End If
                If Not _urlmessage.GetParam("Projnm", "") Is Nothing And Not _urlmessage.GetParam("Projnm", "") = "" Then
                    ProjNo = _urlmessage.GetParam("Projnm", "").ToString()
                End If
                If Not _urlmessage.GetParam("fromAmount", "") Is Nothing And Not _urlmessage.GetParam("fromAmount", "") = "" Then
                    fromAmount = _urlmessage.GetParam("fromAmount", "").ToString()
                End If
                If Not _urlmessage.GetParam("toAmount", "") Is Nothing And Not _urlmessage.GetParam("toAmount", "") = "" Then
                    toAmount = _urlmessage.GetParam("toAmount", "").ToString()
                End If

                Select Case ReportNo
                    Case 0
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Short_Supply.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Short_Supply.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Short_Supply.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False

                        rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 0 : SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 0: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 0: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 0: SupplierReport : End")
                    Case 1
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Req Wise Short Supply.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Req Wise Short Supply.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Req Wise Short Supply.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("From").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("To").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                        ' WithoutZero is passed without quotes, so the report receives a number;
                        ' it stays 0 when the argument is missing or empty.
                        rptDoc.DataDefinition.FormulaFields("WithoutZero").Text = "" & WithoutZero & ""

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 1: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 1: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 1: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 1: SupplierReport : End")
                    Case 2
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "SupplierSummary.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("SupplierSummary.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("SupplierSummary.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 2: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 2: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 2: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 2: SupplierReport : End")
                    Case 3
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "rptsupplierQualification.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("rptsupplierQualification.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("rptsupplierQualification.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 3: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 3: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 3: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 3: SupplierReport : End")
                    Case 4
                        'Requisition_Summary
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Requisition_Summary.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Requisition_Summary.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Requisition_Summary.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("Todate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                        rptDoc.DataDefinition.FormulaFields("Projnm").Text = "'" & ProjNo + "'"

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 4: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 4: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 4: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 4: SupplierReport : End")
                    Case 5
                        ' Purchase_Order_Cancelled
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "POCancelled.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("POCancelled.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("POCancelled.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        logger.WriteToFile("Case 5: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 5: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 5: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 5: SupplierReport : End")
                    Case 6
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "PORateAnalysis.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("PORateAnalysis.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("PORateAnalysis.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        Dim Formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        Formula = Formula.Replace("GES", ">=")
                        Formula = Formula.Replace("LES", "<=")
                        Formula = Formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = Formula
                        pFields = New CrystalDecisions.Shared.ParameterFields
                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()

                        ' Dates are sent twice: as Crystal parameters through the viewer's
                        ' ParameterFieldInfo, and as same-named formula fields on the document
                        ' below. Both use yyyy/MM/dd.
                        pField.ParameterFieldName = "FromDate"
                        pDiscreteValue.Value = Format(fromdate, "yyyy/MM/dd")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "ToDate"
                        pDiscreteValue.Value = Format(todate, "yyyy/MM/dd")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)
                        rptDoc.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(fromdate, "yyyy/MM/dd") & "'"
                        rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(todate, "yyyy/MM/dd") & "'"

                        CRReport.ParameterFieldInfo = pFields
                        logger.WriteToFile("Case 6: SupplierReport : Formula --->" & Formula)
                        logger.WriteToFile("Case 6: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 6: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 6: SupplierReport : End")
                    Case 8
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "POLeadTimeAnalysis.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("POLeadTimeAnalysis.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("POLeadTimeAnalysis.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False

                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()

                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        pFields = New CrystalDecisions.Shared.ParameterFields
                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()

                        pField.ParameterFieldName = "FromDate"
                        pDiscreteValue.Value = Format(fromdate, "yyyy/MM/dd")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "ToDate"
                        pDiscreteValue.Value = Format(todate, "yyyy/MM/dd")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        CRReport.ParameterFieldInfo = pFields
                        logger.WriteToFile("Case 8: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 8: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 8: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 8: SupplierReport : End")
                    Case 9
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "SupplierWiseTransaction.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("SupplierWiseTransaction.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("SupplierWiseTransaction.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        Dim formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                        formula = formula.Replace("GES", ">=")
                        formula = formula.Replace("LES", "<=")
                        formula = formula.Replace("EQ", "=")
                        rptDoc.RecordSelectionFormula = formula
                        pFields = New CrystalDecisions.Shared.ParameterFields
                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()

                        ' Parameter names here start with @ and must match the names defined in
                        ' the report. Dates use MM/dd/yyyy, unlike the yyyy/MM/dd used by cases 6
                        ' and 8.
                        pField.ParameterFieldName = "@fromDate"
                        pDiscreteValue.Value = Format(fromdate, "MM/dd/yyyy")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "@ToDate"
                        pDiscreteValue.Value = Format(todate, "MM/dd/yyyy")
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "@fromAmount"
                        ' An empty fromAmount or toAmount becomes 0. Otherwise Convert.ToDecimal
                        ' parses the text in the current culture, so "1500.50" gives 1500.50 where
                        ' the period is the decimal separator.
                        pDiscreteValue.Value = If(fromAmount = "", 0, Convert.ToDecimal(fromAmount))
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "@toAmount"
                        pDiscreteValue.Value = If(toAmount = "", 0, Convert.ToDecimal(toAmount))
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        pField = New CrystalDecisions.Shared.ParameterField
                        pDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue()
                        pField.ParameterFieldName = "@ProjectId"
                        ' ProjNo is the raw Projnm argument, passed unchanged, or "" when that
                        ' argument is empty.
                        pDiscreteValue.Value = ProjNo
                        pField.CurrentValues.Add(pDiscreteValue)
                        pFields.Add(pField)

                        CRReport.ParameterFieldInfo = pFields
                        logger.WriteToFile("Case 9: SupplierReport : Formula --->" & formula)
                        logger.WriteToFile("Case 9: SupplierReport : ShowReport Start")
                        Session("HighrisePurchaseReportDocument") = rptDoc
                        ShowReport(rptDoc)
                        logger.WriteToFile("Case 9: SupplierReport : ShowReport Complete")
                        logger.WriteToFile("Case 9: SupplierReport : End")
                End Select
            ' The ReportId argument is converted with Convert.ToInt32, which throws on empty text.
            ' Dates are parsed only when present. After the Select, one translated
            ' SelectionFormula is applied to whichever layout was loaded.
            Case "SupplierPoReports"

                logger.WriteToFile("Case : SupplierPoReports : Start")
                Dim FromDate As Date
                Dim ToDate As Date
                Dim ReportNo As Integer = Convert.ToInt32(_urlmessage.GetParam("ReportId", ""))
                If _urlmessage.GetParam("FromDate", "") <> "" Then
                    FromDate = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") <> "" Then
                    ToDate = CType(_urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                Select Case ReportNo
                    Case 1
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "ItemWiseSuppWisePoPercentage.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("ItemWiseSuppWisePoPercentage.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("ItemWiseSuppWisePoPercentage.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(FromDate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(ToDate, "dd/MM/yyyy") & "'"
                    Case 2
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Po_Delay.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Po_Delay.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Po_Delay.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(FromDate, "dd/MM/yyyy") & "'"

                        rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(ToDate, "dd/MM/yyyy") & "'"
                    Case 3
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "ConMatRecpt.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("ConMatRecpt.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("ConMatRecpt.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                    Case 4
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Material Receipt Summary.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Material Receipt Summary.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Material Receipt Summary.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                End Select
                ' Applied after the Select so every layout gets the same filter. Layouts 3 and 4
                ' receive no date formulas.
                Dim CRFormula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                CRFormula = CRFormula.Replace("GES", ">=")
                CRFormula = CRFormula.Replace("LES", "<=")
                CRFormula = CRFormula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = CRFormula
                logger.WriteToFile("Case : SupplierPoReports : Formula --->" & SelectionFormula)
                logger.WriteToFile("Case : SupplierPoReports : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : SupplierPoReports : ShowReport Complete")
                logger.WriteToFile("Case : SupplierPoReports : End")

            ' Supplier list by category. Suplist holds category codes separated by semicolons, and
            ' they become an OR chain in the selection formula.
            Case "SupplierListReport"
                logger.WriteToFile("Case : SupplierListReport : Start")
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Supplier_List_Category.rpt", _urlmessage.GetParam("GUID", "").ToString())

                lblrepotName.Text = ("Supplier_List_Category.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("Supplier_List_Category.rpt Not Found")

                End If

                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                Dim CRFormula As New StringBuilder()
                Dim arr() As String = {}
                ' Example: "3;5" builds "{Supplier_Category.Category_Code} = 3 OR
                ' {Supplier_Category.Category_Code} = 5". An empty Suplist leaves the array empty
                ' and the formula "", so the report's own selection applies.
                If _urlmessage.GetParam("Suplist", "") <> "" Then
                    arr = _urlmessage.GetParam("Suplist", "").ToString().Split(";")
                End If
                Dim i As Integer = 0
                For i = 0 To arr.Count - 1
                    If CRFormula.ToString() = "" Then
                        CRFormula.Append("{Supplier_Category.Category_Code} = " & arr(i) & "")
                    Else
                        CRFormula.Append(" OR {Supplier_Category.Category_Code} = " & arr(i) & "")
                    End If
                Next
                rptDoc.RecordSelectionFormula = CRFormula.ToString()
                logger.WriteToFile("Case : SupplierListReport : Formula --->" & CRFormula.ToString())
                logger.WriteToFile("Case : SupplierListReport : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : SupplierListReport : ShowReport Complete")
                logger.WriteToFile("Case : SupplierListReport : End")
            ' ReportId 1, 2 or 3 chooses the layout. The date formulas and translated filter are
            ' set after the Select, so each of these layouts must define Fromdate and ToDate
            ' formulas.
            Case "PaymentDetails"
                logger.WriteToFile("Case : PaymentDetails : Start")
                Dim FromDate As Date
                Dim ToDate As Date
                Dim ReportNo As Integer = Convert.ToInt32(_urlmessage.GetParam("ReportId", ""))

                If _urlmessage.GetParam("FromDate", "") <> "" Then
                    FromDate = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") <> "" Then
                    ToDate = CType(_urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                Select Case ReportNo
                    Case 1
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Suppliers_Payment_Report.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Suppliers_Payment_Report.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Suppliers_Payment_Report.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                    Case 2
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Suppliers_Payment_Report_Det.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Suppliers_Payment_Report_Det.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Suppliers_Payment_Report_Det.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                    Case 3
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "Supp_DateTracking_Report.rpt", _urlmessage.GetParam("GUID", "").ToString())
                        lblrepotName.Text = ("Supp_DateTracking_Report.rpt")
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException("Supp_DateTracking_Report.rpt Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                End Select
                rptDoc.DataDefinition.FormulaFields("Fromdate").Text = "'" & Format(FromDate, "dd/MM/yyyy") & "'"

                rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(ToDate, "dd/MM/yyyy") & "'"
                Dim CRFormula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                CRFormula = CRFormula.Replace("GES", ">=")
                CRFormula = CRFormula.Replace("LES", "<=")
                CRFormula = CRFormula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = CRFormula
                logger.WriteToFile("Case : PaymentDetails : Formula --->" & SelectionFormula)
                logger.WriteToFile("Case : PaymentDetails : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : PaymentDetails : ShowReport Complete")
                logger.WriteToFile("Case : PaymentDetails : End")
            ' Here the record selection formula is built from separate arguments instead of being
            ' received as text. PrintType 1 gives the header layout and any other value the
            ' detailed one.
            Case "Requisition Browse"
                logger.WriteToFile("Case : Requisition Browse : Start")
                Dim ProjectnoStr As String = ""
                Dim ProjectName As String = ""
                ' Assigning Nothing to value types gives their defaults: 0, False and Date's
                ' minimum. The formula below treats a zero material category, material or ExtraReq
                ' as "no filter".
                Dim fromDate As Date = Nothing
                Dim ToDate As Date = Nothing
                Dim MatCatNo As Integer = Nothing
                Dim MatCatName As String = ""
                Dim MaterialName As String = ""
                Dim Materialno As Integer = Nothing
                Dim Status As String = ""
                Dim ExtraReq As Integer = Nothing
                Dim Requisition As Boolean = Nothing
                Dim PrintTyp As Integer = Nothing
                Dim RpName As String = ""
                Dim CRFormula As StringBuilder = New StringBuilder()
                If _urlmessage.GetParam("Projectno", "") IsNot Nothing Then
                    ProjectnoStr = _urlmessage.GetParam("Projectno", "")
                End If
                If _urlmessage.GetParam("ProjectName", "") IsNot Nothing Then
                    ProjectName = _urlmessage.GetParam("ProjectName", "")
                End If
                If _urlmessage.GetParam("FromDate", "") IsNot Nothing Then
                    fromDate = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") IsNot Nothing Then
                    ToDate = CType(_urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("MatCatNo", "") IsNot Nothing Then
                    MatCatNo = CInt(_urlmessage.GetParam("MatCatNo", ""))
                End If

                If _urlmessage.GetParam("MatCatName", "") IsNot Nothing Then
                    MatCatName = _urlmessage.GetParam("MatCatName", "")
                End If

                If _urlmessage.GetParam("MaterialName", "") IsNot Nothing Then
                    MaterialName = _urlmessage.GetParam("MaterialName", "")
                End If
                If _urlmessage.GetParam("MaterialNo", "") IsNot Nothing Then
                    Materialno = CInt(_urlmessage.GetParam("Materialno", ""))
                End If
                If _urlmessage.GetParam("Status", "") IsNot Nothing Then
                    Status = _urlmessage.GetParam("Status", "")
                End If
                If _urlmessage.GetParam("ExtraReq", "") IsNot Nothing Then
                    ExtraReq = CInt(_urlmessage.GetParam("ExtraReq", ""))
                End If
                If _urlmessage.GetParam("Requisition", "") IsNot Nothing Then
                    Requisition = CType(_urlmessage.GetParam("Requisition", ""), Boolean)
                End If
                If _urlmessage.GetParam("PrintType", "") IsNot Nothing Then
                    PrintTyp = CInt(_urlmessage.GetParam("PrintType", ""))
                End If
                If PrintTyp = 1 Then
                    RpName = "ReqHeader.Rpt"
                    lblrepotName.Text = ("ReqHeader.rpt")
                Else
                    RpName = "ReqHeader_det.Rpt"
                    lblrepotName.Text = ("ReqHeader_det.rpt")
                End If
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException(RpName & " Not Found")

                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                ' Projectno must be a comma-separated id list so it forms a Crystal array: "4,7"
                ' gives {Requisition_Header.Project_Id} In [4,7]. An empty value gives In [].
                CRFormula.Append("{Requisition_Header.Project_Id} In [" & ProjectnoStr & "]")
                ' Status is also a comma-separated list placed inside [ ]. When it is empty, no
                ' status clause is added and lblMessage's text explains that all statuses are
                ' included.
                If Status <> String.Empty Then
                    CRFormula.Append(" and {Requisition_Header.ReqStatus_Id} In [" & Status & "]")
                Else
                    lblMessage.Text = "No Status Selected! Report will be generated for all status"
                End If
                ' Zero material category and material leave out their clauses; ExtraReq 1
                ' restricts rows to TaskNo 0.
                If MatCatNo <> 0 Then
                    CRFormula.Append(" and {Material_Lib.MCat1_Id} =  " & MatCatNo & "")
                End If
                If Materialno <> 0 Then
                    CRFormula.Append(" and {Requisition_Header.Material_Id} =  " & Materialno & "")
                End If
                If ExtraReq = 1 Then
                    CRFormula.Append(" and {Requisition_Header.TaskNo} = 0")
                End If
                ' Requisition True filters on requisition date, otherwise on requirement date.
                ' Only the requisition-date upper bound uses ToDate plus one day, so rows on the
                ' following day are included. AddDays rolls over, so the last day of a month
                ' yields the first day of the next month, and of the next year at year end.
                If Requisition = True Then
                    CRFormula.Append(" and {Requisition_Header.Requisition_date} >= date(" & fromDate.Year & "," & fromDate.Month & " ," & fromDate.Day & ") ")
                    CRFormula.Append(" and {Requisition_Header.Requisition_date} <= date(" & ToDate.AddDays(1).Year & "," & ToDate.AddDays(1).Month & " ," & ToDate.AddDays(1).Day & ") ")
                Else
                    CRFormula.Append(" and {Requisition_Header.requirement_date} >= date(" & fromDate.Year & "," & fromDate.Month & " ," & fromDate.Day & ") ")
                    CRFormula.Append(" and {Requisition_Header.requirement_date} <= date(" & ToDate.Year & "," & ToDate.Month & " ," & ToDate.Day & ") ")
                End If
                ' These formula fields only label the output; they do not change which rows are
                ' selected.
                rptDoc.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(fromDate, "dd/MM/yyyy") & "'"

                rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(ToDate, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("Projnm").Text = "'" & ProjectName & "'"
                rptDoc.RecordSelectionFormula = CRFormula.ToString()
                logger.WriteToFile("Case : Requisition Browse : Formula --->" & CRFormula.ToString())
                logger.WriteToFile("Case : Requisition Browse : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : Requisition Browse : ShowReport Complete")
                logger.WriteToFile("Case : Requisition Browse : End")
            ' PrintType 1 gives the supplier-wise bill layout, 2 the bill summary, and anything
            ' else the material-wise layout. Each branch builds its own formula from the project
            ' list, material, supplier and bill ids, and an inclusive bill-date range.
            Case "Material Browse"
                logger.WriteToFile("Case : Material Browse : Start")
                Dim ProjectnoStr As String = ""
                Dim ProjectName As String = ""
                Dim MaterialName As String = ""
                Dim strtreeId As String = ""
                Dim RpName As String = ""
                Dim fromdate As Date
                Dim todate As Date
                Dim CRFormula As StringBuilder = New StringBuilder()
                If _urlmessage.GetParam("Projectno", "") IsNot Nothing Then
                    ProjectnoStr = _urlmessage.GetParam("Projectno", "")
                End If
                If _urlmessage.GetParam("ProjectName", "") IsNot Nothing Then
                    ProjectName = _urlmessage.GetParam("ProjectName", "")
                End If
                If _urlmessage.GetParam("FromDate", "") IsNot Nothing Then
                    fromdate = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") IsNot Nothing Then
                    todate = CType(_urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("MaterialName", "") IsNot Nothing Then
                    MaterialName = _urlmessage.GetParam("MaterialName", "")
                End If
                Dim Materialno As Integer = Nothing
                If _urlmessage.GetParam("Materialno", "") IsNot Nothing Then
                    Materialno = CInt(_urlmessage.GetParam("Materialno", ""))
                End If
                Dim SuppId As Integer = Nothing
                If _urlmessage.GetParam("SuppId", "") IsNot Nothing Then
                    SuppId = CInt(_urlmessage.GetParam("SuppId", ""))
                End If
                Dim BillId As Integer = Nothing
                If _urlmessage.GetParam("BillId", "") IsNot Nothing Then
                    BillId = CInt(_urlmessage.GetParam("BillId", ""))
                End If
                If _urlmessage.GetParam("strtreeId", "") IsNot Nothing Then
                    strtreeId = _urlmessage.GetParam("strtreeId", "")
                End If
                Dim PrintTyp As Integer = Nothing
                If _urlmessage.GetParam("PrintType", "") IsNot Nothing Then
                    PrintTyp = CInt(_urlmessage.GetParam("PrintType", ""))
                End If
                If PrintTyp = 1 Then
                    RpName = "PurchaseBill Supplierwise.rpt"
                    lblrepotName.Text = ("PurchaseBill Supplierwise.rpt")
                    reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                    If (Not System.IO.File.Exists(reportpath)) Then
                        Throw New System.IO.IOException(RpName & " Not Found")

                    End If
                    rptDoc.Load(reportpath)
                    lblMessage.Visible = False
                    CRFormula.Append("{Project.Projno} in[" & ProjectnoStr & "]")
                    ' Materialno, SuppId and BillId default to 0 when absent, and 0 omits their
                    ' clause.
                    If Materialno <> 0 Then
                        CRFormula.Append(" and {GRN.Mat_no} =  " & Materialno & "")
                    End If
                    If SuppId <> 0 Then
                        CRFormula.Append(" and {supplier.suppno} =  " & SuppId & "")
                    End If
                    If BillId <> 0 Then
                        CRFormula.Append(" and {GRN.Bill_id} =  " & BillId & "")
                    End If
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} >= date(" & fromdate.Year & "," & fromdate.Month & " ," & fromdate.Day & ") ")
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} <= date(" & todate.Year & "," & todate.Month & " ," & todate.Day & ") ")
                    rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                    rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                ElseIf PrintTyp = 2 Then
                    RpName = "Purchase_Bill_Summary.rpt"
                    lblrepotName.Text = ("Purchase_Bill_Summary.rpt")
                    reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                    If (Not System.IO.File.Exists(reportpath)) Then
                        Throw New System.IO.IOException(RpName & " Not Found")

                    End If
                    rptDoc.Load(reportpath)
                    lblMessage.Visible = False
                    ' The summary layout filters on Purchase_Bills.Proj_no and
                    ' Purchase_Bills.Bill_Id instead of the Project and GRN fields used by the
                    ' other two layouts. It sets no From_Date or To_Date formulas.
                    CRFormula.Append("{Purchase_Bills.Proj_no} in[" & ProjectnoStr & "]")
                    If SuppId <> 0 Then
                        CRFormula.Append(" and {supplier.suppno} =  " & SuppId & "")
                    End If
                    If BillId <> 0 Then
                        CRFormula.Append(" and {Purchase_Bills.Bill_Id} =  " & BillId & "")
                    End If
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} >= date(" & fromdate.Year & "," & fromdate.Month & " ," & fromdate.Day & ") ")
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} <= date(" & todate.Year & "," & todate.Month & " ," & todate.Day & ") ")
                Else
                    RpName = "PurchaseBill Materialwise.rpt"
                    lblrepotName.Text = ("PurchaseBill Materialwise.rpt")
                    reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                    If (Not System.IO.File.Exists(reportpath)) Then
                        Throw New System.IO.IOException(RpName & " Not Found")
                    End If
                    rptDoc.Load(reportpath)
                    lblMessage.Visible = False
                    CRFormula.Append("{Project.Projno} in[" & ProjectnoStr & "]")
                    If Materialno <> 0 Then
                        CRFormula.Append(" and {GRN.Mat_no} =  " & Materialno & "")
                    End If
                    If SuppId <> 0 Then
                        CRFormula.Append(" and {supplier.suppno} =  " & SuppId & "")
                    End If
                    If BillId <> 0 Then
                        CRFormula.Append(" and {GRN.Bill_id} =  " & BillId & "")
                    End If
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} >= date(" & fromdate.Year & "," & fromdate.Month & " ," & fromdate.Day & ") ")
                    CRFormula.Append(" and {Purchase_Bills.Bill_date} <= date(" & todate.Year & "," & todate.Month & " ," & todate.Day & ") ")
                    rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"

                    rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                End If
                rptDoc.RecordSelectionFormula = CRFormula.ToString()
                logger.WriteToFile("Case : Material Browse : Formula --->" & CRFormula.ToString())
                logger.WriteToFile("Case : Material Browse : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : Material Browse : ShowReport Complete")
                logger.WriteToFile("Case : Material Browse : End")

            ' When ChallanNo is 0, one of two register layouts lists GRNs in a date range with
            ' optional filters. Otherwise the slip layout selects the GRNs of one challan.
            Case "GRN Browse"
                logger.WriteToFile("Case : GRN Browse : Start")
                Dim challan As String = ""
                Dim RpName As String = ""
                Dim fromdate As Date
                Dim todate As Date
                Dim CRFormula As StringBuilder = New StringBuilder()
                ' Each argument below goes through CInt or CType, so each must be convertible.
                ' Boolean flags accept text such as "True", "False" or numeric text.
                Dim Grntype As Integer = Nothing
                If _urlmessage.GetParam("GRNType", "") IsNot Nothing Then
                    Grntype = CInt(_urlmessage.GetParam("GRNType", ""))
                End If
                If _urlmessage.GetParam("Challan", "") IsNot Nothing Then
                    challan = _urlmessage.GetParam("Challan", "")
                End If
                Dim Deleted As Boolean = Nothing
                If _urlmessage.GetParam("Deleted", "") IsNot Nothing Then
                    Deleted = CType(_urlmessage.GetParam("Deleted", ""), Boolean)
                End If

                Dim Excluded As Boolean = Nothing
                If _urlmessage.GetParam("Excluded", "") IsNot Nothing Then
                    Excluded = CType(_urlmessage.GetParam("Excluded", ""), Boolean)
                End If
                Dim challanNo As Integer = Nothing
                If _urlmessage.GetParam("ChallanNo", "") IsNot Nothing Then
                    challanNo = CInt(_urlmessage.GetParam("ChallanNo", ""))
                End If
                Dim MatCatNo As Integer = Nothing
                If _urlmessage.GetParam("MatCatNo", "") IsNot Nothing Then
                    MatCatNo = CInt(_urlmessage.GetParam("MatCatNo", ""))
                End If
                Dim MatCatName As String = ""
                If _urlmessage.GetParam("MatCatName", "") IsNot Nothing Then
                    MatCatName = _urlmessage.GetParam("MatCatName", "")
                End If

                Dim SuppWise As Boolean = Nothing
                If _urlmessage.GetParam("SuppWise", "") IsNot Nothing Then
                    SuppWise = CType(_urlmessage.GetParam("SuppWise", ""), Boolean)
                End If
                Dim Retained As Boolean = Nothing
                If _urlmessage.GetParam("Retained", "") IsNot Nothing Then
                    Retained = CType(_urlmessage.GetParam("Retained", ""), Boolean)
                End If
                Dim Rejected As Boolean = Nothing
                If _urlmessage.GetParam("Rejected", "") IsNot Nothing Then
                    Rejected = CType(_urlmessage.GetParam("Rejected", ""), Boolean)
                End If
                Dim Contno As Integer = Nothing
                If _urlmessage.GetParam("Contno", "") IsNot Nothing Then
                    Contno = CInt(_urlmessage.GetParam("Contno", ""))
                End If
                Dim ContName As String = ""
                If _urlmessage.GetParam("ContName", "") IsNot Nothing Then
                    ContName = _urlmessage.GetParam("ContName", "")
                End If
                Dim SupplierId As Integer = Nothing
                If _urlmessage.GetParam("SupplierId", "") IsNot Nothing Then
                    SupplierId = CInt(_urlmessage.GetParam("SupplierId", ""))
                End If
                Dim SupplierName As String = ""
                If _urlmessage.GetParam("SupplierName", "") IsNot Nothing Then
                    SupplierName = _urlmessage.GetParam("SupplierName", "")
                End If
                Dim Unbilled As Boolean = Nothing
                If _urlmessage.GetParam("UnBilled", "") IsNot Nothing Then
                    Unbilled = CType(_urlmessage.GetParam("UnBilled", ""), Boolean)
                End If
                Dim MaterialName As String = ""
                If _urlmessage.GetParam("MaterialName", "") IsNot Nothing Then
                    MaterialName = _urlmessage.GetParam("MaterialName", "")
                End If
                Dim Materialno As Integer = Nothing
                If _urlmessage.GetParam("Materialno", "") IsNot Nothing Then
                    Materialno = CInt(_urlmessage.GetParam("Materialno", ""))
                End If
                Dim ReceivingStoreId As Integer = Nothing
                If _urlmessage.GetParam("ReceivingStoreNo", "") IsNot Nothing Then
                    ReceivingStoreId = CInt(_urlmessage.GetParam("ReceivingStoreNo", ""))
                End If
                Dim IssuingStoreId As Integer = Nothing
                If _urlmessage.GetParam("IssuingStoreNo", "") IsNot Nothing Then
                    IssuingStoreId = CInt(_urlmessage.GetParam("IssuingStoreNo", ""))
                End If
                Dim Projectnoint As Integer = Nothing
                If _urlmessage.GetParam("Projectno", "") IsNot Nothing Then
                    Projectnoint = CInt(_urlmessage.GetParam("Projectno", ""))
                End If
                Dim ProjectName As String = ""
                If _urlmessage.GetParam("ProjectName", "") IsNot Nothing Then
                    ProjectName = _urlmessage.GetParam("ProjectName", "")
                End If
                If _urlmessage.GetParam("FromDate", "") IsNot Nothing Then
                    fromdate = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") IsNot Nothing Then
                    todate = CType(_urlmessage.GetParam("ToDate", ""), DateTime)
                End If


                If challanNo = 0 Then
                    If SuppWise Then
                        RpName = "GRNRegister.Rpt"
                        lblrepotName.Text = ("GRNRegister.rpt")
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())

                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException(RpName & " Not Found")
                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                    Else
                        RpName = "GRNRegisteritemwise.Rpt"
                        lblrepotName.Text = ("GRNRegisteritemwise.rpt")
                        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException(RpName & " Not Found")
                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                    End If

                    ' "in date(...) to date(...)" is an inclusive Crystal range. Contno,
                    ' SupplierId and IssuingStoreId each pair SuppOrStoreNo with a GRN_Type (4, 1
                    ' and 2). Setting more than one of them yields conditions that no single row
                    ' meets.
                    CRFormula.Append("{GRN.GRN_Date} in date(" & fromdate.Year & "," & fromdate.Month & " ," & fromdate.Day & ") to date(" & todate.Year & "," & todate.Month & " ," & todate.Day & ")")
                    If Contno <> 0 Then
                        CRFormula.Append(" and {GRN.SuppOrStoreNo} = " & Contno & " and {GRN.GRN_Type}=4")
                    End If
                    If ReceivingStoreId <> 0 Then
                        CRFormula.Append(" and {GRN.Receiving_Store} = " & ReceivingStoreId & "")
                    End If
                    If SupplierId <> 0 Then
                        CRFormula.Append("  and {GRN.SuppOrStoreNo} = " & SupplierId & " and {GRN.GRN_Type}=1")
                    End If
                    If Materialno <> 0 Then
                        CRFormula.Append("  and {GRN.Mat_No} =" & Materialno & "")
                    End If
                    ' GRNType 3 is mapped to GRN_Type 1 rows whose PODetail_Id is 0. Any other
                    ' positive value filters GRN_Type directly.
                    If Grntype > 0 Then
                        If (Grntype) = 3 Then
                            CRFormula.Append("   and {GRN.PODetail_Id} = 0 and {GRN.GRN_Type} =1")
                        Else
                            CRFormula.Append(" and {GRN.GRN_Type} =" & Grntype & "")
                        End If

                    End If
                    ' Deleted keeps only GRN_Status 2 and Excluded keeps every other status; with
                    ' both flags set, no rows match.
                    If Deleted Then
                        CRFormula.Append(" and {GRN.GRN_Status} =2")
                    End If
                    If Excluded Then
                        CRFormula.Append(" and {GRN.GRN_Status} <>2")
                    End If
                    If Unbilled Then
                        CRFormula.Append(" and {GRN.Bill_Id} =0")
                    End If
                    If IssuingStoreId > 0 Then
                        CRFormula.Append(" and {GRN.SuppOrStoreNo} =" & IssuingStoreId & " and {GRN.GRN_Type}=2")

                    End If

                    ' With both flags set, either quantity being non-zero is enough. Each flag
                    ' alone requires its own quantity to be non-zero.
                    If Rejected And Retained Then
                        CRFormula.Append("  and  ( {GRN.rejected_Qty} <>0 or {GRN.retained_Qty} <>0 )")
                    ElseIf Retained Then
                        CRFormula.Append(" and {GRN.retained_Qty} <>0")
                    ElseIf Rejected Then
                        CRFormula.Append(" and {GRN.rejected_Qty} <>0")
                    End If
                    ' The project clause is always added, so a missing Projectno (0) limits the
                    ' register to ProjNo 0.
                    CRFormula.Append(" and {GRN.ProjNo} = " & Projectnoint & "")
                    If MatCatNo <> 0 Then
                        CRFormula.Append(" and {Material_Lib.MCat1_Id} =" & MatCatNo & "")
                    End If
                    rptDoc.DataDefinition.FormulaFields("FromDate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                    rptDoc.DataDefinition.FormulaFields("ToDate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                Else
                    RpName = "GRNSlip.Rpt"
                    lblrepotName.Text = ("GRNSlip.rpt")
                    reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, RpName, _urlmessage.GetParam("GUID", "").ToString())
                    If (Not System.IO.File.Exists(reportpath)) Then
                        Throw New System.IO.IOException(RpName & " Not Found")
                    End If
                    rptDoc.Load(reportpath)
                    lblMessage.Visible = False
                    ' The slip matches the challan text exactly, as a quoted string, on FromDate
                    ' only. Status 2 rows are excluded, and GRNType and SupplierId are always
                    ' included, even when 0.
                    CRFormula.Append("{GRN.challan_No}='" & challan & "' ")
                    CRFormula.Append(" and {GRN.ProjNo}=" & Projectnoint & "")
                    CRFormula.Append(" and {GRN.GRN_Date}= date(" & fromdate.Year & "," & fromdate.Month & " ," & fromdate.Day & ")")
                    CRFormula.Append(" and {Grn.grn_status}<>2")
                    CRFormula.Append(" and  {GRN.GRN_Type}=" & Grntype & " ")
                    CRFormula.Append(" and  {GRN.SuppOrStoreNo}=" & SupplierId & "")
                    ' In this branch the formula is logged before it is assigned below.
                    logger.WriteToFile("Case : GRN Browse : Formula --->" & CRFormula.ToString())
                    logger.WriteToFile("Case : GRN Browse : End")

                End If
                ' Assigned after both branches, so either the register or the slip layout receives
                ' the built formula.
                rptDoc.RecordSelectionFormula = CRFormula.ToString()
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
            ' Reuses ratemaster.rpt with the Formula argument and lower-case fromdate/todate
            ' formula names. The Ratemaster branch uses Fromdate and Todate on the same file.
            Case "Rate Master GST"

                logger.WriteToFile("Case : Rate Master GST : Start")
                Dim Formula As String = ""


                If _urlmessage.GetParam("Formula", "") IsNot Nothing Then
                    Formula = _urlmessage.GetParam("Formula", "").ToString()
                End If
                Dim fromdate1 As Date
                Dim todate1 As Date
                If _urlmessage.GetParam("Fromdate", "") IsNot Nothing Then
                    fromdate1 = CType(_urlmessage.GetParam("Fromdate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("Todate", "") IsNot Nothing Then
                    todate1 = CType(_urlmessage.GetParam("Todate", "").ToString(), DateTime)
                End If
                Dim CRFormulas As String = Formula
                CRFormulas = CRFormulas.Replace("GES", ">=")
                CRFormulas = CRFormulas.Replace("LES", "<=")
                CRFormulas = CRFormulas.Replace("EQ", "=")
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "ratemaster.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("ratemaster.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("ratemaster.rpt Not Found")

                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                rptDoc.RecordSelectionFormula = CRFormulas
                rptDoc.DataDefinition.FormulaFields("fromdate").Text = "'" & Format(fromdate1, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("todate").Text = "'" & Format(todate1, "dd/MM/yyyy") & "'"

                logger.WriteToFile("Case : Rate Master GST : Formula --->" & CRFormulas)
                logger.WriteToFile("Case : Rate Master GST : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : Rate Master GST : ShowReport Complete")
                logger.WriteToFile("Case : Rate Master GST : End")
            ' LBT register: a single layout filtered by the translated SelectionFormula, with
            ' dates and the company name as quoted heading text.
            Case "LBT_Register"

                logger.WriteToFile("Case : LBT_Register : Start")
                Dim Company As String = ""
                Dim SelectionFormula1 As String = ""
                Dim ReportNo As Integer = Nothing
                Dim FromDate1 As Date
                Dim ToDate1 As Date
                If _urlmessage.GetParam("ReportID", "") IsNot Nothing Then
                    ReportNo = CInt(_urlmessage.GetParam("ReportID", "").ToString())
                End If
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                If _urlmessage.GetParam("FromDate", "") IsNot Nothing Then
                    FromDate1 = CType(_urlmessage.GetParam("FromDate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") IsNot Nothing Then
                    ToDate1 = CType(_urlmessage.GetParam("ToDate", "").ToString(), DateTime)
                End If
                ' The caller passes & in the company name as |, and it is restored here before
                ' being quoted into the Company formula: "A|B" becomes 'A&B'.
                If _urlmessage.GetParam("Company", "") IsNot Nothing Then
                    Company = _urlmessage.GetParam("Company", "").ToString()
                    Company = Company.Replace("|", "&")
                End If
                Dim CrFormula As String = SelectionFormula1
                CrFormula = CrFormula.Replace("GES", ">=")
                CrFormula = CrFormula.Replace("LES", "<=")
                CrFormula = CrFormula.Replace("EQ", "=")
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "LBT_Register.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("LBT_Register.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("LBT_Register.rpt Not Found")

                End If

                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                rptDoc.RecordSelectionFormula = CrFormula
                rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(FromDate1, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(ToDate1, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("Company").Text = "'" & Company & "'"

                logger.WriteToFile("Case : LBT_Register : Formula --->" & CrFormula)
                logger.WriteToFile("Case : LBT_Register : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : LBT_Register : ShowReport Complete")
                logger.WriteToFile("Case : LBT_Register : End")
            ' Similar to RaisePurchaseOrder, but the filter comes from SelectionFormula and the
            ' Company heading shows the TCurrPO text. withtaxInt and TCurrencyId start at 0 in
            ' this branch, so Case 0 takes the POBrowse.rpt path and Case 1 the Purchase_Order.rpt
            ' path.
            Case "RaisePO"
                logger.WriteToFile("Case : RaisePO : Start")
                Dim fromdate As Date = Nothing
                Dim todate As Date = Nothing
                Dim Company As String = ""
                Dim ReportNo As Integer
                Dim TCurrencyId As Integer = Nothing
                Dim withtaxInt As Integer = Nothing
                ' Visual Basic names are case-insensitive, so this is the reportname declared at
                ' the top of DisplayReport.
                reportName = ""
                Dim SelectionFormula1 As String = ""
                Dim POBrowseBL = New POBrowseBL
                If _urlmessage.GetParam("ReportID", "") IsNot Nothing Then
                    ReportNo = CInt(_urlmessage.GetParam("ReportID", "").ToString())
                End If
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula1 = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                If _urlmessage.GetParam("FromDate", "") <> "" Then
                    fromdate = CType(_urlmessage.GetParam("FromDate", "").ToString(), DateTime)
                End If
                If _urlmessage.GetParam("ToDate", "") <> "" Then
                    todate = CType(_urlmessage.GetParam("ToDate", "").ToString(), DateTime)
                End If

                If _urlmessage.GetParam("TCurrPO", "") IsNot Nothing Then
                    Company = _urlmessage.GetParam("TCurrPO", "").ToString()
                End If
                Dim CrFormula As String = SelectionFormula1
                CrFormula = CrFormula.Replace("GES", ">=")
                CrFormula = CrFormula.Replace("LES", "<=")
                CrFormula = CrFormula.Replace("EQ", "=")
                ' Set before Load, then assigned again after each case loads its file; the value
                ' assigned after Load is the one the loaded report keeps.
                rptDoc.RecordSelectionFormula = CrFormula

                Select Case ReportNo
                    Case 0
                        If (withtaxInt = 0) Then

                            reportName = "POBrowse.rpt"
                            lblrepotName.Text = ("POBrowse.rpt")
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, reportName, _urlmessage.GetParam("GUID", "").ToString())

                        Else
                            reportName = "POBrowse_Tax.rpt"
                            lblrepotName.Text = ("POBrowse_Tax.rpt")
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, reportName, _urlmessage.GetParam("GUID", "").ToString())

                        End If
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException(reportName & " Not Found")

                        End If
                        ' In Case 0 the dates are read a second time from Request.QueryString
                        ' directly. They replace the earlier values whenever the raw query string
                        ' carries FromDate or ToDate.
                        If (Request.QueryString("FromDate") <> "") Then
                            fromdate = Request.QueryString("FromDate")
                        End If
                        If (Request.QueryString("ToDate") <> "") Then
                            todate = Request.QueryString("ToDate")
                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        rptDoc.DataDefinition.FormulaFields("fromdate").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                        rptDoc.DataDefinition.FormulaFields("todate").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                        rptDoc.RecordSelectionFormula = CrFormula
                    Case 1

                        If (withtaxInt = 2) Then
                            reportName = "Purchase_Order_wo_rate.rpt"
                            lblrepotName.Text = ("Purchase_Order_wo_rate.rpt")
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, reportName, _urlmessage.GetParam("GUID", "").ToString())

                            If (Not System.IO.File.Exists(reportpath)) Then
                                Throw New System.IO.IOException(reportName & " Not Found")

                            End If
                            rptDoc.Load(reportpath)
                            lblMessage.Visible = False
                            rptDoc.RecordSelectionFormula = CrFormula
                            Session("HighrisePurchaseReportDocument") = rptDoc
                            ShowReport(rptDoc)
                            Exit Sub


                        ElseIf (TCurrencyId = 1) Then
                            reportName = "PurchaseForeign_Order.rpt"
                            lblrepotName.Text = ("PurchaseForeign_Order.rpt")
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, reportName, _urlmessage.GetParam("GUID", "").ToString())

                        Else
                            reportName = "Purchase_Order.rpt"
                            lblrepotName.Text = ("Purchase_Order.rpt")
                            reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, reportName, _urlmessage.GetParam("GUID", "").ToString())

                        End If
                        If (Not System.IO.File.Exists(reportpath)) Then
                            Throw New System.IO.IOException(reportName & " Not Found")

                        End If
                        rptDoc.Load(reportpath)
                        lblMessage.Visible = False
                        ' Po_No is read from the raw query string, trimmed and converted with
                        ' CInt. The company and project headings come from the first row of the
                        ' result.
                        If (Request.QueryString("Po_No") IsNot Nothing) Then
                            Dim ProjAddress_dt As DataTable

                            ProjAddress_dt = POBrowseBL.GetCompanyDetailsPOWise(CInt(Request.QueryString("Po_No").ToString().Trim()))
                            rptDoc.DataDefinition.FormulaFields("compname").Text = "'" & ProjAddress_dt.Rows(0)("CName").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("compaddr").Text = "'" & ProjAddress_dt.Rows(0)("CAddress").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("projName").Text = "'" & ProjAddress_dt.Rows(0)("Projnm").ToString().Trim() & "'"
                            rptDoc.DataDefinition.FormulaFields("projaddr").Text = "'" & ProjAddress_dt.Rows(0)("Address").ToString().Trim() & "'"

                        End If
                        rptDoc.RecordSelectionFormula = CrFormula

                End Select
                lblMessage.Visible = False
                ' These formulas are set after the Select whatever ReportID was given, so the
                ' loaded layout must define From_Date, To_Date and Company.
                rptDoc.DataDefinition.FormulaFields("From_Date").Text = "'" & Format(fromdate, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("To_Date").Text = "'" & Format(todate, "dd/MM/yyyy") & "'"
                rptDoc.DataDefinition.FormulaFields("Company").Text = "'" & Company & "'"

                logger.WriteToFile("Case : RaisePO : Formula --->" & SelectionFormula)
                logger.WriteToFile("Case : RaisePO : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : RaisePO : ShowReport Complete")
                logger.WriteToFile("Case : RaisePO : End")
            ' OC bill: a single layout filtered only by the translated SelectionFormula argument.
            Case "OC_Bill"
                logger.WriteToFile("Case : OC_Bill : Start")
                If _urlmessage.GetParam("SelectionFormula", "") IsNot Nothing Then
                    SelectionFormula = _urlmessage.GetParam("SelectionFormula", "").ToString()
                End If
                reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "OC_Bill.rpt", _urlmessage.GetParam("GUID", "").ToString())
                lblrepotName.Text = ("OC_Bill.rpt")
                If (Not System.IO.File.Exists(reportpath)) Then
                    Throw New System.IO.IOException("OC_Bill.rpt Not Found")
                End If
                rptDoc.Load(reportpath)
                lblMessage.Visible = False
                Dim Formula As String = _urlmessage.GetParam("SelectionFormula", "").ToString()
                Formula = Formula.Replace("GES", ">=")
                Formula = Formula.Replace("LES", "<=")
                Formula = Formula.Replace("EQ", "=")
                rptDoc.RecordSelectionFormula = Formula
                logger.WriteToFile("Case : OC_Bill : Formula --->" & Formula)
                logger.WriteToFile("Case : OC_Bill : ShowReport Start")
                Session("HighrisePurchaseReportDocument") = rptDoc
                ShowReport(rptDoc)
                logger.WriteToFile("Case : OC_Bill : ShowReport Complete")
                logger.WriteToFile("Case : OC_Bill : End")
        End Select
        logger.WriteToFile("DisplayReport Sub : End")
    End Sub
    ''' <summary>
    ''' Builds the advance-voucher browse report. It reads the project, supplier, PO, date range and
    ''' status/type flags, then assembles a selection formula. The formula is a PV_Date range plus
    ''' optional project, supplier and PO equality clauses, an OR group of voucher types, and AND-ed
    ''' status clauses. Project, supplier and PO values also fill heading formulas, and an empty
    ''' value clears its heading.
    ''' </summary>
    Private Function PrepareAdvanceBrowseReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim AdvanceBrowseReportViewer As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
        Dim reportpath As String
        Dim fromdate1 As DateTime
        Dim todate1 As DateTime
        Dim proid As Integer
        Dim SupplierId As Integer
        Dim POID As Integer
        Dim svaluePending As Integer
        Dim svalueApprove As Integer
        Dim svalueNormal As Integer
        Dim strFormula As String = ""
        POID = 0
        Dim strProjName As String = String.Empty
        Dim strSuppName As String = String.Empty
        svalueNormal = 0
        svalueApprove = 0
        svaluePending = 0
        Dim svalueAdvance As Integer = 0
        Dim svalueRecovery As Integer = 0
        Dim svalueProv As Integer = 0

        AdvanceBrowseReportViewer = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "AdvanceBrowse.rpt", _urlmessage.GetParam("GUID", "").ToString())
        lblrepotName.Text = ("AdvanceBrowse.rpt")
        ' AdvanceBrowse.rpt is loaded here and again after the arguments are parsed. There is no
        ' File.Exists check here, so a missing file surfaces as whatever the Crystal load raises,
        ' which Page_Init handles.
        AdvanceBrowseReportViewer.Load(reportpath)
        lblMessage.Visible = False

        If (_urlmessage.GetParam("ProjID", "") IsNot Nothing) Then
            ' CType to Integer throws on empty or non-numeric text; these guards only test for
            ' Nothing.
            proid = CType(_urlmessage.GetParam("ProjID", ""), Integer)
        End If
        If (_urlmessage.GetParam("ProjNm", "") IsNot Nothing) Then
            strProjName = _urlmessage.GetParam("ProjNm", "").Trim()
        End If
        If (_urlmessage.GetParam("SupplierID", "") IsNot Nothing) Then
            SupplierId = CType(_urlmessage.GetParam("SupplierID", ""), Integer)
        End If
        If (_urlmessage.GetParam("POID", "") IsNot Nothing) Then
            POID = CType(_urlmessage.GetParam("POID", ""), Integer)
        End If
        If (_urlmessage.GetParam("FromDate", "") IsNot Nothing) Then
            fromdate1 = CType(_urlmessage.GetParam("FromDate", ""), DateTime)
        End If
        If (_urlmessage.GetParam("Todate", "") IsNot Nothing) Then
            todate1 = CType(_urlmessage.GetParam("Todate", ""), DateTime)
        End If
        If (_urlmessage.GetParam("SuppName", "") IsNot Nothing) Then
            strSuppName = _urlmessage.GetParam("SuppName", "").Trim()
        End If
        If (_urlmessage.GetParam("Pending", "") IsNot Nothing) Then
            svaluePending = CType(_urlmessage.GetParam("Pending", "").Trim(), Integer)
        End If
        If (_urlmessage.GetParam("Approve", "") IsNot Nothing) Then
            svalueApprove = CType(_urlmessage.GetParam("Approve", "").Trim(), Integer)
        End If
        If (_urlmessage.GetParam("Normal", "") IsNot Nothing) Then
            svalueNormal = CType(_urlmessage.GetParam("Normal", "").Trim(), Integer)
        End If
        If (_urlmessage.GetParam("AdvToSuppStatus", "") IsNot Nothing) Then
            svalueAdvance = CType(_urlmessage.GetParam("AdvToSuppStatus", "").Trim(), Integer)
        End If
        If (_urlmessage.GetParam("AdvRecToSuppStatus", "") IsNot Nothing) Then
            svalueRecovery = CType(_urlmessage.GetParam("AdvRecToSuppStatus", "").Trim(), Integer)
        End If
        If (_urlmessage.GetParam("AdvToTransStatus", "") IsNot Nothing) Then
            svalueProv = CType(_urlmessage.GetParam("AdvToTransStatus", "").Trim(), Integer)
        End If

        '---to select the bills of the interval based on  inv_dt
        strFormula = "{Purchase_Voucher.PV_Date}  >=  date(" & fromdate1.Year & "," & fromdate1.Month & "," & fromdate1.Day & _
                ") and {Purchase_Voucher.PV_Date}  <= date(" & _
                todate1.Year & "," & todate1.Month & "," & todate1.Day & ")"

        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "AdvanceBrowse.rpt", _urlmessage.GetParam("GUID", "").ToString())
        lblrepotName.Text = ("AdvanceBrowse.rpt")

        AdvanceBrowseReportViewer.Load(reportpath)
        lblMessage.Visible = False
        ' A project id of 0 or less adds no project clause.
        If (proid > 0) Then
            strFormula = strFormula + " and {PO_Header.Project_Id} = " & proid
        End If

        ' Normal = 1 adds PV_Status = 0 here. The later check adds PV_Status <> 1 for any positive
        ' Normal, and both clauses are AND-ed.
        If (svalueNormal = 1) Then
            strFormula = strFormula + " and {Purchase_Voucher.PV_Status}= 0  "
        End If

        ' Non-empty names are quoted as string literals; an empty formula text clears the heading.
        If (strProjName <> String.Empty) Then
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("ProjNm").Text = "'" & strProjName & "'"
        Else
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("ProjNm").Text = ""
        End If

        If (SupplierId > 0) Then
            strFormula = strFormula + " and {supplier.suppno} = " & SupplierId
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("Suppnm").Text = "'" & strSuppName & "'"
        Else
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("Suppnm").Text = ""
        End If
        If (POID > 0) Then
            strFormula = strFormula + " and {PO_Header.PO_No} = " & POID
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("PONO").Text = "'" & POID & "'"
        Else
            AdvanceBrowseReportViewer.DataDefinition.FormulaFields("PONO").Text = ""
        End If
        ' Each selected type adds " OR {Purchase_Voucher.PV_Type} = n ". Remove(0, 4) strips the
        ' leading " OR " and the rest is AND-ed in parentheses. Example: advance and provision
        ' selected give " And ({Purchase_Voucher.PV_Type} = 0  OR {Purchase_Voucher.PV_Type} = 2
        ' )". With no type selected the string stays empty and no type clause is added.
        Dim strAdvToSuppOptSelected As String = ""
        If (svalueAdvance > 0) Then
            strAdvToSuppOptSelected = strAdvToSuppOptSelected & " OR " & "{Purchase_Voucher.PV_Type} = 0 "
        End If
        If (svalueRecovery > 0) Then
            strAdvToSuppOptSelected = strAdvToSuppOptSelected & " OR " & "{Purchase_Voucher.PV_Type} = 1 "
        End If
        If (svalueProv > 0) Then
            strAdvToSuppOptSelected = strAdvToSuppOptSelected & " OR " & "{Purchase_Voucher.PV_Type} = 2 "
        End If
        If (strAdvToSuppOptSelected.Length > 3) Then
            strFormula = strFormula & " And (" & strAdvToSuppOptSelected.Remove(0, 4) & ")"
        End If

        If (svalueNormal > 0) Then
            strFormula = strFormula + " and {Purchase_Voucher.PV_Status} <> 1 "
        End If
        ' Pending needs is_Approved 0 and Approve needs is_Approved 1. Both are AND-ed, so
        ' selecting both matches no voucher; each also excludes PV_Status 1.
        If (svaluePending > 0) Then
            strFormula = strFormula + " and {Purchase_Voucher.is_Approved} = 0 and {Purchase_Voucher.PV_Status} <> 1"
        End If
        If (svalueApprove > 0) Then

            strFormula = strFormula + " and {Purchase_Voucher.is_Approved} = 1 and {Purchase_Voucher.PV_Status} <> 1"
        End If
        ' The dates are joined using Visual Basic's default Date-to-String conversion, which
        ' follows the server culture, not the dd/MM/yyyy format used in DisplayReport.
        AdvanceBrowseReportViewer.DataDefinition.FormulaFields("From").Text = "'" & fromdate1 & "'"
        AdvanceBrowseReportViewer.DataDefinition.FormulaFields("To").Text = "'" & todate1 & "'"
        AdvanceBrowseReportViewer.RecordSelectionFormula = strFormula

        Return AdvanceBrowseReportViewer
    End Function
    ''' <summary>
    ''' Builds the advance note for one voucher. It selects the PO given by PONO and fills eight
    ''' formula fields from GetVoucherAmmountsDetail, reading the returned list by position.
    ''' </summary>
    Private Function PrepareVoucherReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim amounts As ArrayList = Nothing
        Dim VoucherReportViewer As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
        Dim reportpath As String
        Dim strFormula As String = ""
        Dim POId As Integer
        Dim PVID As Integer
        VoucherReportViewer = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        If (_urlmessage.GetParam("PONO", "") IsNot Nothing) Then
            POId = CType(_urlmessage.GetParam("PONO", ""), Integer)
        End If

        If (_urlmessage.GetParam("PVID", "") IsNot Nothing) Then
            PVID = CInt(_urlmessage.GetParam("PVID", "").ToString())
        End If

        ' Amounts are fetched before the report path is resolved, so a data failure is raised
        ' before any report file is touched.
        amounts = GetVoucherAmmountsDetail(PVID)
        reportpath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "AdvanceNote.rpt", _urlmessage.GetParam("GUID", "").ToString())

        lblrepotName.Text = ("AdvanceNote.rpt")
        VoucherReportViewer.Load(reportpath)
        lblMessage.Visible = False
        ' Rows are selected by PO number only; the voucher id is used only to compute the amounts.
        VoucherReportViewer.RecordSelectionFormula = "{PO_Header.PO_No} =" & POId
        ' Positions map as follows: 0 PO value, 1 advance, 2 rounded PO value, 3 PO value less
        ' advance, 4 GRN amount, 5 transport total, 6 voucher amount, 7 voucher number. ToString
        ' gives plain text, so these formulas receive unquoted numbers. Changing the Add order in
        ' GetVoucherAmmountsDetail changes what each field shows.
        VoucherReportViewer.DataDefinition.FormulaFields("PAMT").Text = amounts(0).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("ADV").Text = amounts(1).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("Max_Adv").Text = amounts(2).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("Bal_Adv").Text = amounts(3).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("GAMT").Text = amounts(4).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("PBAMT").Text = amounts(5).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("Amount").Text = amounts(6).ToString()
        VoucherReportViewer.DataDefinition.FormulaFields("PV_No").Text = amounts(7).ToString()

        Return (VoucherReportViewer)
    End Function
    ''' <summary>
    ''' Computes voucher amounts from the five tables returned by
    ''' POAdvanceBL.GetVoucherAmmountsDetail and returns them in the fixed order
    ''' PrepareVoucherReport reads. Several values take the last row of their table rather than a
    ''' sum. The Format calls round to two decimals because their string results are converted back
    ''' to Double.
    ''' </summary>
    Private Function GetVoucherAmmountsDetail(ByVal PVID As Integer) As ArrayList
        Dim Advance As Double
        Dim res As ArrayList = New ArrayList()
        Dim ds As DataSet
        Dim GRNAmount As Double
        Dim Podt As DataTable
        Dim PBAmountt As DataTable
        Dim Advancet As DataTable
        Dim GRNAmountt As DataTable
        Dim PBAmount As Double
        Dim Amt As DataTable
        Dim POAdvanceBL = New POAdvanceBL
        Dim PV_No As Integer
        ds = POAdvanceBL.GetVoucherAmmountsDetail(PVID)

        Dim paramount As Double = 0

        ' The dataset must contain at least five tables; Tables(n) throws when fewer come back.
        Podt = ds.Tables(0)
        If Podt.Rows.Count > 0 Then
            For Each dr2 As DataRow In Podt.Rows
                ' The PO value is the sum of Qty × Net_Rate ÷ CF for each line: Qty 10, Net_Rate
                ' 50 and CF 2 add 250. CF must be non-zero for a finite result.
                paramount += dr2("Qty") * dr2("Net_Rate") / dr2("CF")
            Next
        End If

        PBAmountt = ds.Tables(1)
        Advance = 0
        GRNAmount = 0
        PBAmount = 0
        If PBAmountt.Rows.Count > 0 Then
            For Each dr3 As DataRow In PBAmountt.Rows
                ' Each row overwrites Advance, so only the last row's ADVANCE counts. Format
                ' returns text such as "100.00", which is converted back to Double on assignment.
                Advance = Format(dr3("ADVANCE"), "0.00")
            Next
        End If
        ' Multiplying by 100 and dividing by 100 leaves the value as it is. Format then rounds it
        ' to two decimals, so 250.456 becomes 250.46.
        PBAmount = Format((paramount * 100) / 100, "0.00 ")
        ' Val parses each number's text form: 250.00 less 100.00 gives 150, the PO value minus the
        ' advance.
        GRNAmount = Val(PBAmount) - Val(Advance)
        GRNAmount = Format(GRNAmount, "0.00")

        GRNAmountt = ds.Tables(2)
        Dim Amount As Double = 0
        If GRNAmountt.Rows.Count > 0 Then
            For Each dr3 As DataRow In GRNAmountt.Rows
                ' As with the advance, only the last row's GRNAMT is kept.
                Amount = Format(dr3("GRNAMT"), "0.00")
            Next
        End If

        Advancet = ds.Tables(3)
        Dim transport As Double = 0
        If Advancet.Rows.Count > 0 Then
            For Each dr4 As DataRow In Advancet.Rows
                ' Transport_Included 0 adds only Amount; any other value adds Amount plus
                ' Transport. Example: rows (100, flag 0) and (200 with Transport 20, flag 1) total
                ' 320.
                If dr4("Transport_Included") = 0 Then
                    transport += dr4("Amount")
                Else
                    transport = transport + dr4("Amount") + dr4("Transport")
                End If
            Next
        End If
        transport = Format(transport, "0.00")
        Amt = ds.Tables(4)

        Dim totalTamount As Double = 0
        If Amt.Rows.Count > 0 Then
            For Each dr5 As DataRow In Amt.Rows
                ' The last row supplies both the voucher amount and its number; an empty table
                ' leaves both at 0.
                totalTamount = dr5("Amount")
                PV_No = dr5("PV_No")

            Next
        End If


        ' The order of these Add calls is the contract with PrepareVoucherReport's indexes 0 to 7.
        ' Index 0 is the unrounded PO value, while index 2 is the rounded one.
        res.Add(paramount)
        res.Add(Advance)
        res.Add(PBAmount)
        res.Add(GRNAmount)
        res.Add(Amount)
        res.Add(transport)
        res.Add(totalTamount)
        res.Add(PV_No)
        Return res
    End Function

    ''' <summary>
    ''' Handles export requests: 2 for Excel, 3 for PDF. The FileName argument selects a stored
    ''' procedure, kept under the key SPName, and its parameters, keyed by their @ names, in a
    ''' ListDictionary. It also selects repurl, the XML layout used for PDF. The dictionary goes to
    ''' CreateExcel or, with the layout, to GeneratePDF. The result reaches the browser as JSON
    ''' through a registered startup script, and PDF failures are rethrown to Page_Init.
    ''' </summary>
    Private Sub DisplayExcelNPdf(ByVal reportResult As Integer, ByVal pageIndex As Integer, ByVal xmlrootdirectoryname As String)
        Dim urlmessage As New URLMessage()
        Dim SqlCommandtext As String = ""
        Dim GUID As String = ""

        'requistion
        Dim strProjectno As String = ""
        Dim ProjectName As String = ""
        Dim FromDate As Date
        Dim Todate As Date
        Dim MatCatno As Integer
        Dim MatCatName As String = ""
        Dim MaterialName As String = ""
        Dim Materialno As Integer
        Dim Status As String = ""
        Dim ExtraReq As Integer
        Dim Requisition As Boolean
        Dim PrintTyp As Integer
        Dim RoleId As String = ""
        Dim TreeId As String = ""

        Dim repurl As String = ""
        Dim pono As String = ""
        Dim suppid As String = ""
        Dim ParamsDictionary As New Collections.Specialized.ListDictionary


        Dim reportFileName As String = ""

        reportFileName = urlmessage.GetParam("FileName", "").ToString()
        GUID = urlmessage.GetParam("GUID", "").ToString()
        ' @PageIndex is added first with 1, and CreateExcel later overwrites this entry for each
        ' page. ListDictionary.Add throws ArgumentException on a duplicate key, so no case may add
        ' the same key twice.
        ParamsDictionary.Add("@PageIndex", 1)
        Dim rptPath As String
        Select Case reportFileName
            Case "Requisition Browse"
                If (urlmessage.GetParam("Projectno", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Projectno", "")
                End If
                If (urlmessage.GetParam("ProjectName", "") IsNot Nothing) Then
                    ProjectName = urlmessage.GetParam("ProjectName", "")
                End If
                If (urlmessage.GetParam("FromDate", "") IsNot Nothing) Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") IsNot Nothing) Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("MatCatNo", "") IsNot Nothing) Then
                    MatCatno = CInt(urlmessage.GetParam("MatCatNo", ""))
                End If

                If (urlmessage.GetParam("MatCatName", "") IsNot Nothing) Then
                    MatCatName = urlmessage.GetParam("MatCatName", "")
                End If

                If (urlmessage.GetParam("MaterialName", "") IsNot Nothing) Then
                    MaterialName = urlmessage.GetParam("MaterialName", "")
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = CInt(urlmessage.GetParam("MaterialNo", ""))
                End If
                If (urlmessage.GetParam("Status", "") IsNot Nothing) Then
                    Status = urlmessage.GetParam("Status", "")
                End If
                If (urlmessage.GetParam("ExtraReq", "") IsNot Nothing) Then
                    ExtraReq = CInt(urlmessage.GetParam("ExtraReq", ""))
                End If
                If (urlmessage.GetParam("Requisition", "") IsNot Nothing) Then
                    Requisition = CType(urlmessage.GetParam("Requisition", ""), Boolean)
                End If
                If (urlmessage.GetParam("PrintType", "") IsNot Nothing) Then
                    PrintTyp = CInt(urlmessage.GetParam("PrintType", ""))
                End If
                If (urlmessage.GetParam("RoleId", "") IsNot Nothing) Then
                    RoleId = urlmessage.GetParam("RoleId", "")
                End If
                If (urlmessage.GetParam("TreeId", "") IsNot Nothing) Then
                    TreeId = urlmessage.GetParam("TreeId", "")

                End If
                Dim printType As Integer
                If (urlmessage.GetParam("printType", "") IsNot Nothing) Then
                    printType = urlmessage.GetParam("printType", 0)

                End If
                ' printType 1 selects the summary procedure and 2 the detail one. Any other value
                ' adds no SPName and leaves repurl empty.
                If printType = 1 Then
                    ' The procedure name is prefixed with the reports catalog and "..", so SQL
                    ' Server resolves it in that database's default schema.
                    ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_ReqBrowseSumm")
                    repurl = "XML_PUR_ExpRpt_ReqBrowseSumm.xml"

                ElseIf printType = 2 Then
                    ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_ReqBrowseDetail")
                    repurl = "XML_PUR_ExpRpt_ReqBrowseDetail.xml"
                End If

                ParamsDictionary.Add("@ProjNoList", strProjectno)
                ParamsDictionary.Add("@MatCatId", MatCatno)
                ParamsDictionary.Add("@MatId", Materialno)
                ParamsDictionary.Add("@Status", Status)
                ParamsDictionary.Add("@ExtraRequisition", ExtraReq)
                ParamsDictionary.Add("@IsRequisitionORRequirement", Requisition)
                ParamsDictionary.Add("@FromReqnDate", FromDate)
                ParamsDictionary.Add("@ToReqnDate", Todate)
                ParamsDictionary.Add("@TreeId", TreeId)
                ParamsDictionary.Add("@RoleId", RoleId)
                ' UserId is always sent as an empty string from this export.
                ParamsDictionary.Add("@UserId", "")

            Case "RequisitionBrowseDetail"
                If (urlmessage.GetParam("Project_Id", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Project_Id", "").ToString()
                End If
                If (urlmessage.GetParam("SelectionFormula", "") IsNot Nothing) Then
                    SqlCommandtext = urlmessage.GetParam("SelectionFormula", "").ToString()
                End If

                If (urlmessage.GetParam("Fromdate", "") IsNot Nothing) Then
                    FromDate = CType(urlmessage.GetParam("Fromdate", "").ToString(), DateTime)
                End If
                If (urlmessage.GetParam("Todate", "") IsNot Nothing) Then
                    Todate = CType(urlmessage.GetParam("Todate", "").ToString(), DateTime)
                End If
                If (urlmessage.GetParam("Status", "") IsNot Nothing) Then
                    Status = urlmessage.GetParam("Status", "")
                End If
                ' In this case the numeric arguments are read with a default of 0 and assigned
                ' through Visual Basic's implicit conversion.
                If (urlmessage.GetParam("MatCatNo", "") IsNot Nothing) Then
                    MatCatno = urlmessage.GetParam("MatCatNo", 0)
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = urlmessage.GetParam("MaterialNo", 0)
                End If
                If (urlmessage.GetParam("ExtraReq", "") IsNot Nothing) Then
                    ExtraReq = urlmessage.GetParam("ExtraReq", 0)
                End If
                If (urlmessage.GetParam("Requisition", "") IsNot Nothing) Then
                    Requisition = urlmessage.GetParam("Requisition", True)
                End If
                If (urlmessage.GetParam("SupplierId", "") IsNot Nothing) Then
                    ' CType to String turns whatever GetParam returns into text, so @SuppId
                    ' receives the supplier id as a string.
                    suppid = CType(urlmessage.GetParam("SupplierId", 0), String)
                End If
                If (urlmessage.GetParam("Po_No", "") IsNot Nothing) Then
                    pono = CType(urlmessage.GetParam("Po_No", 0), String)
                End If
                ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_ReqDetailBrowse")
                ParamsDictionary.Add("@ProjNoList", strProjectno)
                ParamsDictionary.Add("@MatCatId", MatCatno)
                ParamsDictionary.Add("@MatId", Materialno)
                ParamsDictionary.Add("@PONo", pono)
                ParamsDictionary.Add("@SuppId", suppid)
                ParamsDictionary.Add("@Status", Status)
                ParamsDictionary.Add("@ExtraRequisition", ExtraReq)
                ParamsDictionary.Add("@FromReqnDate", FromDate)
                ParamsDictionary.Add("@ToReqnDate", Todate)
                ParamsDictionary.Add("@IsRequisitionORRequirement", Requisition)
                repurl = "XML_PUR_ExpRpt_ReqDetailBrowse.xml"

            ' Material-wise bill export: the project list, date range, supplier, material, bill
            ' and tree id go to one procedure, whichever PrintType the viewer path would use.
            Case "Material Browse"
                If (urlmessage.GetParam("Projectno", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Projectno", "").ToString()
                End If

                If (urlmessage.GetParam("FromDate", "") IsNot Nothing) Then
                    FromDate = CType(urlmessage.GetParam("FromDate", "").ToString(), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") IsNot Nothing) Then
                    Todate = CType(urlmessage.GetParam("ToDate", "").ToString(), DateTime)
                End If
                If (urlmessage.GetParam("SuppId", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("SuppId", 0), String)
                End If

                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = urlmessage.GetParam("MaterialNo", 0)
                End If

                Dim BillId As Integer
                If (urlmessage.GetParam("BillId", "") IsNot Nothing) Then
                    BillId = urlmessage.GetParam("BillId", 0)
                End If

                If (urlmessage.GetParam("strtreeId", "") IsNot Nothing) Then
                    TreeId = urlmessage.GetParam("strtreeId", "")
                End If


                ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_MatBillBrowse")
                repurl = "XML_PUR_ExpRpt_MatBillBrowse.xml"

                ParamsDictionary.Add("@ProjNos", strProjectno)
                ParamsDictionary.Add("@FromDate", FromDate)
                ParamsDictionary.Add("@ToDate", Todate)
                ParamsDictionary.Add("@Supp_Id", suppid)
                ParamsDictionary.Add("@Mat_No", Materialno)
                ParamsDictionary.Add("@BillId", BillId)
                ParamsDictionary.Add("@Tree_Id", TreeId)

            ' Bill export: the PurchaseBillNo, BillType, Status, PONO, viewType, SummId and
            ' optType arguments are read here with a default of 0.
            Case "PurchaseBillBrowse"

                If (urlmessage.GetParam("Project", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Project", "").ToString()
                End If

                If (urlmessage.GetParam("FromDate", "") IsNot Nothing) Then
                    FromDate = CType(urlmessage.GetParam("FromDate", "").ToString(), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") IsNot Nothing) Then
                    Todate = CType(urlmessage.GetParam("ToDate", "").ToString(), DateTime)
                End If

                If (urlmessage.GetParam("Supplier", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("Supplier", 0), String)
                End If
                Dim BillId As Integer
                If (urlmessage.GetParam("PurchaseBillNo", "") IsNot Nothing) Then
                    BillId = urlmessage.GetParam("PurchaseBillNo", 0)
                End If

                Dim BillType As Integer
                If (urlmessage.GetParam("BillType", "") IsNot Nothing) Then
                    BillType = urlmessage.GetParam("BillType", 0)
                End If

                Dim ApprovalStatus As Integer
                If (urlmessage.GetParam("Status", "") IsNot Nothing) Then
                    ApprovalStatus = urlmessage.GetParam("Status", 0)
                End If
                Dim PoNoInt As Integer
                If (urlmessage.GetParam("PONO", "") IsNot Nothing) Then
                    PoNoInt = urlmessage.GetParam("PONO", 0)
                End If
                Dim viewType As Integer
                If (urlmessage.GetParam("viewType", "") IsNot Nothing) Then
                    viewType = urlmessage.GetParam("viewType", 0)
                End If
                Dim RadioBtnSummaryId As Integer
                If (urlmessage.GetParam("SummId", "") IsNot Nothing) Then
                    RadioBtnSummaryId = urlmessage.GetParam("SummId", 0)
                End If
                Dim optType As Integer
                If (urlmessage.GetParam("optType", "") IsNot Nothing) Then
                    optType = urlmessage.GetParam("optType", 0)
                End If
                ' SummId 0 uses the bill browse procedure and any other value the summary one.
                ' Only the browse procedure receives @OptType, so the two procedures take
                ' different parameter sets.
                If RadioBtnSummaryId = 0 Then
                    ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_PBillBrowse")
                    repurl = "XML_PUR_ExpRpt_PBillBrowse.xml"
                Else
                    ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_PBillBrowseSumm")
                    repurl = "XML_PUR_ExpRpt_PBillBrowseSumm.xml"
                End If


                ParamsDictionary.Add("@ProjNo", strProjectno)
                ParamsDictionary.Add("@BillType", BillType)
                ' @FormC is always 0 for this export.
                ParamsDictionary.Add("@FormC", 0)
                ParamsDictionary.Add("@SuppNo", suppid)
                ParamsDictionary.Add("@ApprovedStatus", ApprovalStatus)
                ParamsDictionary.Add("@PurchaseBillId", BillId)
                ParamsDictionary.Add("@PO_No", PoNoInt)
                If RadioBtnSummaryId = 0 Then
                    ParamsDictionary.Add("@OptType", optType)
                End If

                ParamsDictionary.Add("@FromDate", FromDate)
                ParamsDictionary.Add("@ToDate", Todate)
            Case "SupplierReport"
                Dim suppCode As String = ""
                Dim suppName As String = ""
                Dim LibNo As Integer
                If (urlmessage.GetParam("LibNo", "") IsNot Nothing) Then
                    LibNo = urlmessage.GetParam("LibNo", 0)
                End If
                If (urlmessage.GetParam("Projectno", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Projectno", "")
                End If
                If (urlmessage.GetParam("SupplierId", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("SupplierId", 0), String)
                End If
                If (urlmessage.GetParam("MatCat1Id", "") IsNot Nothing) Then
                    MatCatno = CInt(urlmessage.GetParam("MatCat1Id", ""))
                End If
                Dim CatId2 As Integer
                If (urlmessage.GetParam("MatCat2Id", "") IsNot Nothing) Then
                    CatId2 = urlmessage.GetParam("MatCat2Id", 0)
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = CType(urlmessage.GetParam("MaterialNo", ""), Integer)
                End If

                Dim IsNonZeroQty As Integer
                If (urlmessage.GetParam("IsNonZeroQty", "") IsNot Nothing) Then
                    IsNonZeroQty = urlmessage.GetParam("IsNonZeroQty", 0)
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                Dim PRNO As Integer
                If (urlmessage.GetParam("SupplierReportId", "") IsNot Nothing) Then
                    PRNO = urlmessage.GetParam("SupplierReportId", 0)
                End If
                Dim fromAmount As Integer
                If (urlmessage.GetParam("fromAmount", "") IsNot Nothing) Then
                    fromAmount = urlmessage.GetParam("fromAmount", 0)
                End If
                Dim toAmount As Integer
                If (urlmessage.GetParam("toAmount", "") IsNot Nothing) Then
                    toAmount = urlmessage.GetParam("toAmount", 0)
                End If
                ' SupplierReportId selects the procedure. Case 3, and any value not listed, adds
                ' no procedure name or parameters.
                Select Case PRNO
                    Case 1
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_ShortSuppPOWise")
                        repurl = "XML_PUR_ExpRpt_ShortSuppPOWise.xml"
                        ParamsDictionary.Add("@GUID", GUID)
                        ' The @UserName and @HostName slots receive suppCode and suppName, which
                        ' stay empty strings in this method.
                        ParamsDictionary.Add("@UserName", suppCode)
                        ParamsDictionary.Add("@HostName", suppName)
                        ParamsDictionary.Add("@Supplier_No", suppid)
                        ParamsDictionary.Add("@MCat1_id", MatCatno)
                        ParamsDictionary.Add("@MCat2_id", CatId2)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@ProjectNo", strProjectno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 2
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_ShortSuppReqWise")
                        repurl = "XML_PUR_ExpRpt_ShortSuppReqWise.xml"
                        ParamsDictionary.Add("@GUID", GUID)
                        ParamsDictionary.Add("@UserName", suppCode)
                        ParamsDictionary.Add("@HostName", suppName)
                        ParamsDictionary.Add("@Supplier_No", suppid)
                        ParamsDictionary.Add("@MCat1_id", MatCatno)
                        ParamsDictionary.Add("@MCat2_id", CatId2)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@ProjectNo", strProjectno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                        ParamsDictionary.Add("@Nqty", IsNonZeroQty)

                    Case 3

                    Case 4
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SuppSumm")
                        repurl = "XML_PUR_ExpRpt_SuppSumm.xml"
                        ParamsDictionary.Add("@GUID", GUID)
                        ParamsDictionary.Add("@UserName", suppCode)
                        ParamsDictionary.Add("@HostName", suppName)
                        ParamsDictionary.Add("@Supplier_No", suppid)
                        ParamsDictionary.Add("@MCat1_id", MatCatno)
                        ParamsDictionary.Add("@MCat2_id", CatId2)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@ProjectNo", strProjectno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 5
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SuppRating")
                        repurl = "XML_PUR_ExpRpt_SuppRating.xml"
                        ParamsDictionary.Add("@GUID", GUID)
                        ParamsDictionary.Add("@UserName", suppCode)
                        ParamsDictionary.Add("@HostName", suppName)
                        ParamsDictionary.Add("@Supplier_No", suppid)
                        ParamsDictionary.Add("@MCat1_id", MatCatno)
                        ParamsDictionary.Add("@MCat2_id", CatId2)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@ProjectNo", strProjectno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 6
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_POACancelled")
                        repurl = "XML_PUR_ExpRpt_POACancelled.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@SuppNo", suppid)
                        ' The cancelled-PO export always sends @Status 2. For this procedure and
                        ' case 8, the start date is sent under the key @FormDate.
                        ParamsDictionary.Add("@Status", 2)
                        ParamsDictionary.Add("@FormDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 7
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_POARateAnalysis")
                        repurl = "XML_PUR_ExpRpt_POARateAnalysis.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@MCat1_Id", MatCatno)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@SuppNo", suppid)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 8
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_POALTAnalysis")
                        repurl = "XML_PUR_ExpRpt_POALTAnalysis.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@Material_No", Materialno)
                        ParamsDictionary.Add("@SuppNo", suppid)
                        ParamsDictionary.Add("@FormDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 9
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SupplierWiseTransactionReport")
                        repurl = "XML_PUR_ExpRpt_SupplierWiseTransactionReport.xml"
                        ParamsDictionary.Add("@ProjectId", strProjectno)
                        ' Amounts were read as Integer and widened to Int64. suppid is converted
                        ' with Convert.ToInt32, which throws on empty or non-numeric text.
                        ParamsDictionary.Add("@FromAmount", Convert.ToInt64(fromAmount))
                        ParamsDictionary.Add("@ToAmount", Convert.ToInt64(toAmount))
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                        ParamsDictionary.Add("@SupplierId", Convert.ToInt32(suppid))

                End Select

            ' Payment details: the same four parameters go to whichever procedure RadioBtnId
            ' selects.
            Case "PaymentDetails"

                If (urlmessage.GetParam("Projectno", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("Projectno", "")
                End If
                If (urlmessage.GetParam("SupplierId", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("SupplierId", 0), String)
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If

                Dim RadioBtnID As Integer
                If (urlmessage.GetParam("RadioBtnId", "") IsNot Nothing) Then
                    RadioBtnID = urlmessage.GetParam("RadioBtnId", 0)
                End If

                ' RadioBtnId 0 selects the summary, 1 the detail and 2 date tracking. Other values
                ' add no SPName, but the common parameters below are still added.
                Select Case RadioBtnID
                    Case 0
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_PayDetailsSumm")
                        repurl = "XML_PUR_ExpRpt_PayDetailsSumm.xml"

                    Case 1
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_PayDetailsDet")
                        repurl = "XML_PUR_ExpRpt_PayDetailsDet.xml"
                    Case 2
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_DateTracking")
                        repurl = "XML_PUR_ExpRpt_DateTracking.xml"
                End Select


                ParamsDictionary.Add("@ProjNos", strProjectno)
                ParamsDictionary.Add("@SuppNo", suppid)
                ParamsDictionary.Add("@FromDate", FromDate)
                ParamsDictionary.Add("@ToDate", Todate)

            ' Rate master export: RateMasterId and the GUID are passed alongside the date range,
            ' which is parsed only when non-empty.
            Case "Ratemaster"
                Dim RateMasterId As Integer
                If (urlmessage.GetParam("RateMasterId", "") IsNot Nothing) Then
                    RateMasterId = urlmessage.GetParam("RateMasterId", 0)
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If

                ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_RateMaster")
                repurl = "XML_PUR_ExpRpt_RateMaster.xml"
                ParamsDictionary.Add("@RateMasterId", RateMasterId)
                ParamsDictionary.Add("@FromDate", FromDate)
                ParamsDictionary.Add("@ToDate", Todate)
                ParamsDictionary.Add("@Guid", GUID)

            Case "SupplierPoReports"
                Dim UserName As String = ""
                Dim Compname As String = ""
                ' Convert.ToInt32 throws on an empty ReportId. Case 3 sends @IsSummary True with
                ' the user and host names instead of supplier and dates.
                Dim ReportId As Integer = Convert.ToInt32(urlmessage.GetParam("ReportId", ""))
                If (urlmessage.GetParam("ProjectIds", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("ProjectIds", "").ToString()
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("MatCatNo", "") IsNot Nothing) Then
                    MatCatno = urlmessage.GetParam("MatCatNo", 0)
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = urlmessage.GetParam("MaterialNo", 0)
                End If
                If (urlmessage.GetParam("SupplierId", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("SupplierId", 0), String)
                End If
                If (urlmessage.GetParam("UserName", "") IsNot Nothing) Then
                    UserName = urlmessage.GetParam("UserName", "")
                End If
                If (urlmessage.GetParam("CompName", "") IsNot Nothing) Then
                    Compname = urlmessage.GetParam("CompName", "")
                End If
                Select Case ReportId
                    Case 1
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SuppwisePOPlacePer")
                        repurl = "XML_PUR_ExpRpt_SuppwisePOPlacePer.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@Supp_Id", suppid)
                        ParamsDictionary.Add("@MatCatId", MatCatno)
                        ParamsDictionary.Add("@MatId", Materialno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 2
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SuppDelay")
                        repurl = "XML_PUR_ExpRpt_SuppDelay.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@Supp_Id", suppid)
                        ParamsDictionary.Add("@MatCatId", MatCatno)
                        ParamsDictionary.Add("@MatId", Materialno)
                        ParamsDictionary.Add("@FromDate", FromDate)
                        ParamsDictionary.Add("@ToDate", Todate)
                    Case 3
                        ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_MatReceipt")
                        repurl = "XML_PUR_ExpRpt_MatReceipt.xml"
                        ParamsDictionary.Add("@ProjNos", strProjectno)
                        ParamsDictionary.Add("@MatCatId", MatCatno)
                        ParamsDictionary.Add("@MatId", Materialno)
                        ParamsDictionary.Add("@User_Name", UserName)
                        ParamsDictionary.Add("@Host_Name", Compname)
                        ParamsDictionary.Add("@IsSummary", True)

                End Select
            ' SelectSupplier is handled only on this export path; DisplayReport has no branch for
            ' it.
            Case "SelectSupplier"
                If (urlmessage.GetParam("ProjectIds", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("ProjectIds", "").ToString()
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = urlmessage.GetParam("MaterialNo", 0)
                End If
                Dim QuotCompId As Integer
                If (urlmessage.GetParam("QutCompId", "") IsNot Nothing) Then
                    QuotCompId = urlmessage.GetParam("QutCompId", 0)
                End If
                If (urlmessage.GetParam("TreeId", "") IsNot Nothing) Then
                    TreeId = CType(urlmessage.GetParam("TreeId", 0), String)
                End If
                ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_SelectSupplier")
                repurl = "XML_PUR_ExpRpt_SelectSupplier.xml"
                ParamsDictionary.Add("@Material_Id", Materialno)
                ParamsDictionary.Add("@Requisition_Date_From", FromDate)
                ParamsDictionary.Add("@Requisition_Date_To", Todate)
                ParamsDictionary.Add("@Project_Id", strProjectno)
                ParamsDictionary.Add("@TreeId", TreeId)
                ParamsDictionary.Add("@QuotCompId", QuotCompId)
            ' The export passes the raw ProjectIdStrig list to @Project_Id, whereas DisplayReport
            ' expands the same argument into a Crystal OR chain.
            Case "RaisePurchaseOrder"
                If (urlmessage.GetParam("ProjectIdStrig", "") IsNot Nothing) Then
                    strProjectno = urlmessage.GetParam("ProjectIdStrig", "").ToString()
                End If
                If (urlmessage.GetParam("SupplierId", "") IsNot Nothing) Then
                    suppid = CType(urlmessage.GetParam("SupplierId", 0), String)
                End If
                If (urlmessage.GetParam("Po_No", "") IsNot Nothing) Then
                    pono = CType(urlmessage.GetParam("Po_No", 0), String)
                End If
                If (urlmessage.GetParam("FromDate", "") <> "") Then
                    FromDate = CType(urlmessage.GetParam("FromDate", ""), DateTime)
                End If
                If (urlmessage.GetParam("ToDate", "") <> "") Then
                    Todate = CType(urlmessage.GetParam("ToDate", ""), DateTime)
                End If
                Dim PoType As Integer
                If (urlmessage.GetParam("PoType", "") IsNot Nothing) Then
                    PoType = urlmessage.GetParam("PoType", 0)
                End If
                If (urlmessage.GetParam("MatCatNo", "") IsNot Nothing) Then
                    MatCatno = urlmessage.GetParam("MatCatNo", 0)
                End If
                If (urlmessage.GetParam("MaterialNo", "") IsNot Nothing) Then
                    Materialno = urlmessage.GetParam("MaterialNo", 0)
                End If
                Dim Form_C As Integer
                If (urlmessage.GetParam("Form_C", "") IsNot Nothing) Then
                    Form_C = urlmessage.GetParam("Form_C", 0)
                End If
                Dim PoDetailStatus As Integer
                If (urlmessage.GetParam("PoDetailStatus", "") IsNot Nothing) Then
                    PoDetailStatus = urlmessage.GetParam("PoDetailStatus", 0)
                End If
                If (urlmessage.GetParam("TreeId", "") IsNot Nothing) Then
                    TreeId = CType(urlmessage.GetParam("TreeId", 0), String)
                End If

                ParamsDictionary.Add("SPName", Catalog.HighriseReports & "..SP_PUR_ExpRpt_POBrowse")
                repurl = "XML_PUR_ExpRpt_POBrowse.xml"
                ParamsDictionary.Add("@Project_Id", strProjectno)
                ParamsDictionary.Add("@Supplier_Id", suppid)
                ParamsDictionary.Add("@PO_No", pono)
                ParamsDictionary.Add("@Po_DateFrom", FromDate)
                ParamsDictionary.Add("@Po_DateTo", Todate)
                ParamsDictionary.Add("@POType_Id", PoType)
                ParamsDictionary.Add("@MCat_Id1", MatCatno)
                ParamsDictionary.Add("@Mat_No", Materialno)
                ParamsDictionary.Add("@Form_C", Form_C)
                ParamsDictionary.Add("@podetail_status", PoDetailStatus)
                ParamsDictionary.Add("@Tree_Id", TreeId)
        End Select

        ' 2 writes Excel workbooks and 3 renders a PDF page. CreateExcel declares GUID as Integer,
        ' so Visual Basic converts the GUID text on the call, and non-numeric text throws.
        If reportResult = 2 Then
            'Excell
            CreateExcel(ParamsDictionary, GUID)
        ElseIf reportResult = 3 Then
            'PDF
            Dim responsePDF As New ExportExcelResponse()
            ' Failures in resolving files or rendering are caught here and turned into a failed
            ' response, so the layout name can be appended to the message.
            Try

                ' repurl is the XML layout chosen in the Select. It is resolved through
                ' Services.ReportCall like the .rpt files and must exist.
                rptPath = Services.ReportCall(Constants.MODULE_LIST.Purchase, repurl, GUID)
                If (Not System.IO.File.Exists(rptPath)) Then
                    Throw New System.IO.IOException(repurl + " Not Found")

                End If
                ' When login-logo.PNG is not found for this module and GUID, the logo falls back
                ' to a fixed external image address.
                Dim ClientLogoPath As String = Services.ReportCall(Constants.MODULE_LIST.Purchase, "login-logo.PNG", urlmessage.GetParam("GUID", "").ToString())
                If (Not System.IO.File.Exists(ClientLogoPath)) Then
                    ClientLogoPath = "http://www.vendor.example/images/vendor-logo.jpg"

                End If
                responsePDF = GeneratePDF(ParamsDictionary, rptPath, pageIndex, xmlrootdirectoryname, ClientLogoPath)
                ' A failed response becomes an exception so the Catch can append the layout name:
                ' "No Records Found !! --- > XML_PUR_ExpRpt_RateMaster.xml".
                If (responsePDF.IsSuccess = False) Then
                    Throw New Exception(responsePDF.ClientMessage)
                End If
            Catch ex As Exception
                responsePDF.IsSuccess = False
                responsePDF.ClientMessage = ex.Message + " --- > " + repurl

            End Try
            ' On success the response object is serialized with Json.NET and passed to the client
            ' function ShowPDFViwer. Otherwise its message is rethrown, and Page_Init shows it in
            ' lblMessage.
            If (responsePDF.IsSuccess = True) Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ajax", "ShowPDFViwer(" + JsonConvert.SerializeObject(responsePDF) + ");", True)
            Else
                Throw New Exception(responsePDF.ClientMessage)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs the export procedure, writes one workbook per page through CustomSpreadsheetService,
    ''' and sends the generated file names to the client function ExportExcel as JSON. Row 0 of the
    ''' first table supplies Total_Pages, LogoFilePath and ReportFileName, and the third table holds
    ''' the data rows. When the third table has no rows, a "No Record" response is sent instead.
    ''' </summary>
    Private Sub CreateExcel(ByVal paramsDictionary As Collections.Specialized.ListDictionary, ByVal GUID As Integer)
        Dim exportResp As New ExportExcelResponse

        Dim exportExcels As New List(Of ExportExcelFileList)
        Dim ds As DataSet
        Dim PageIndex As Integer = 1
        Dim isSuccess As Boolean = False
        Dim ClientLogoPath As String


        Dim _ReportExportBL = New ReportExportBL()
        ds = _ReportExportBL.ExportExcelReport(paramsDictionary)
        ' The third table decides whether there is data. A dataset with fewer than three tables
        ' makes Tables(2) throw rather than return Nothing.
        If (ds.Tables(2) IsNot Nothing AndAlso ds.Tables(2).Rows.Count > 0) Then
            ' Total_Pages is turned into text and then into an Integer by implicit conversion.
            Dim TotalPages As Integer = ds.Tables(0).Rows(0)("Total_Pages").ToString()
            Dim exportExcel As ExportExcelFileList = New ExportExcelFileList()
            Dim results As ArrayList
            ' One tick stamp is shared by every page so their file names group together, for
            ' example ReportFileName + ticks + "_00001", then "_00002".
            Dim strTicks As String = DateTime.Now.Ticks.ToString()

            ClientLogoPath = ""


            ' The logo is the path from the data when it exists on disk. Otherwise, and when the
            ' path is empty, login-logo.PNG is resolved for the module.
            If ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim() = "" Then
                ClientLogoPath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "login-logo.PNG", GUID)
            Else
                If Not IO.File.Exists(ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()) Then
                    ClientLogoPath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "login-logo.PNG", GUID)
                Else
                    ClientLogoPath = ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()
                End If
            End If

            ' A single-page export uses the dataset already fetched. results(0) is the success
            ' flag and results(1) the file name, stored under the module's ExcelTemp folder as a
            ' site-relative path.
            If (TotalPages = 1) Then

                results = CustomSpreadsheetService.CreateExcelDocument(ds, ds.Tables(0).Rows(0)("ReportFileName").ToString() + strTicks & "_" & PageIndex.ToString("D5"), ClientLogoPath, Constants.MODULE_LIST.Purchase)
                If (results(0) = True) Then
                    isSuccess = True
                    exportExcel.FileName = "\Highrise_Report\" & Constants.MODULE_LIST.Purchase & "\ExcelTemp\" & results(1)

                    exportExcels.Add(exportExcel)
                Else
                    isSuccess = False
                End If
            Else
                ' Multi-page exports run the procedure again for each page with @PageIndex 1 to
                ' TotalPages, including page 1 already fetched. The key already exists from
                ' DisplayExcelNPdf, so the indexer assignment replaces it.
                For PageIndex = 0 To TotalPages - 1
                    exportExcel = New ExportExcelFileList()

                    paramsDictionary("@PageIndex") = PageIndex + 1
                    ds = _ReportExportBL.ExportExcelReport(paramsDictionary)
                    If ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim() = "" Then
                        ClientLogoPath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "login-logo.PNG", GUID)
                    Else
                        If Not IO.File.Exists(ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()) Then
                            ClientLogoPath = Services.ReportCall(Constants.MODULE_LIST.Purchase, "login-logo.PNG", GUID)

                        Else
                            ClientLogoPath = ds.Tables(0).Rows(0)("LogoFilePath").ToString().Trim()
                        End If
                    End If
                    results = CustomSpreadsheetService.CreateExcelDocument(ds, ds.Tables(0).Rows(0)("ReportFileName").ToString() + strTicks & "_" & (PageIndex + 1).ToString("D5"), ClientLogoPath, Constants.MODULE_LIST.Purchase)

                    ' A page whose third table is empty is skipped and leaves isSuccess unchanged.
                    ' The first failed workbook ends the loop with isSuccess False.
                    If (ds.Tables(2) IsNot Nothing) Then
                        If (ds.Tables(2).Rows.Count > 0) Then
                            If (results(0) = True) Then
                                isSuccess = True
                                exportExcel.FileName = "\Highrise_Report\" & Constants.MODULE_LIST.Purchase & "\ExcelTemp\" & results(1)

                                exportExcels.Add(exportExcel)

                            Else
                                isSuccess = False
                                Exit For

                            End If
                        End If
                    End If

                Next

            End If
            ' isSuccess holds the outcome of the last page processed; the collected file list is
            ' sent only when it is True.
            If (isSuccess) Then
                exportResp.IsSuccess = True
                exportResp.ExportExcelFileList = exportExcels
            Else
                exportResp.IsSuccess = False
            End If

        Else
            exportResp.ClientMessage = "No Record"
            exportResp.IsSuccess = False
        End If
        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ajax", "ExportExcel(" + JsonConvert.SerializeObject(exportResp) + ");", True)

    End Sub

    ''' <summary>
    ''' Renders one page of an export as a PDF file. It reads layout settings from the XML file,
    ''' runs the export procedure, and has PDFDevelopment build the document. It then writes the
    ''' bytes under the module's PdfTemp folder and returns the site-relative file name with the
    ''' page and row totals. Rendering and writing errors become a failed response; reading the XML
    ''' and running the query happen outside the Try.
    ''' </summary>
    Private Shared Function GeneratePDF(ByVal paramsDictionary As Collections.Specialized.ListDictionary, ByVal XMLFilePath As String, ByVal PageIndex As Integer, ByVal xmlrootdirectoryname As String, ByVal ClientLogoPath As String) As ExportExcelResponse


        Dim response As New ExportExcelResponse
        If Not (System.IO.File.Exists(XMLFilePath)) Then
            response.IsSuccess = False
            response.ClientMessage = "XML Not Configured !!"
        End If

        Dim Pdffilename As String = ""

        Dim ds As DataSet

        ' The layout is read before the query, so a malformed XML file fails before any database
        ' work is done.
        Dim xMLReportProperties As XMLReportProperties = XMLReportHeading(XMLFilePath)
        Dim exportpdf As New ReportExportBL()
        ds = exportpdf.ExportExcelReport(paramsDictionary)

        ' A PDF is produced only when the third table has rows; otherwise the response reports
        ' that no records were found.
        If (ds.Tables(2) IsNot Nothing AndAlso ds.Tables(2).Rows.Count > 0) Then

            Dim fil As FileStream
            Dim pdfdoc As PDFDevelopment

            Try
                ' The renderer is built from the XML layout values and the requested page index.
                ' The browsing render call then lays out the dataset using the heading level,
                ' column widths, headings, root directory name and logo path, and DocumentBytes is
                ' read afterwards.
                pdfdoc = New PDFDevelopment(xMLReportProperties.LeftMargin, _
                                            xMLReportProperties.RightMargin, _
                                                xMLReportProperties.PageSize, _
                                                xMLReportProperties.ReportTitle, _
                                                PageIndex, _
                                                xMLReportProperties.Font, _
                                                xMLReportProperties.HeadingFontSize, _
                                                xMLReportProperties.HeadingFontWeight, _
                                                xMLReportProperties.FooterFontSize, _
                                                xMLReportProperties.FooterFontWeight, _
                                                xMLReportProperties.Orientation)

                pdfdoc.HighrisePDFReports_Browsing(ds, _
                                                    XMLFilePath, _
                                                    xMLReportProperties.HeadingLevel, _
                                                    xMLReportProperties.strColumnWidthsarray, _
                                                    xMLReportProperties.strColumnHeadingsarray, _
                                                    xmlrootdirectoryname, _
                                                    ClientLogoPath)


                'Write a pdf file and send respons
                Pdffilename = xMLReportProperties.ReportTitle & "_" & System.Web.HttpContext.Current.Session("BrowserFingerPrintKey") & "_" & DateTime.Now.Ticks.ToString() & "_" & PageIndex & ".pdf"
                ' The file name joins ReportTitle, the session's BrowserFingerPrintKey, the
                ' current ticks and the page index, as in Title_key_ticks_1.pdf, keeping files
                ' from different sessions and requests apart. The PdfTemp folder must already
                ' exist, and FileMode.Create overwrites a file of the same name.
                Dim filepath As String = Web.Hosting.HostingEnvironment.ApplicationPhysicalPath & "Highrise_Report\" & Constants.MODULE_LIST.Purchase & "\PdfTemp\" & Pdffilename

                fil = New FileStream(filepath, FileMode.Create)
                fil.Write(pdfdoc.DocumentBytes, 0, pdfdoc.DocumentBytes.Length)
                fil.Close()

                response.IsSuccess = True
                response.PDFFileName = "\Highrise_Report\" & Constants.MODULE_LIST.Purchase & "\PdfTemp\" & Pdffilename
                ' Totals come from row 0 of the first table: Total_Pages gives the file count and
                ' TotalRows the record count. Convert.ToInt32 throws if either is missing or
                ' non-numeric.
                response.TottalFileCount = Convert.ToInt32(ds.Tables(0).Rows(0)("Total_Pages").ToString())
                response.TotalRecordCount = Convert.ToInt32(ds.Tables(0).Rows(0)("TotalRows").ToString())
                response.CurrentFileIndex = PageIndex

            Catch ex As Exception
                response.IsSuccess = False
                response.ClientMessage = ex.Message.ToString()
            End Try
        Else
            response.IsSuccess = False
            response.ClientMessage = "No Records Found !!"
        End If
        Return response
    End Function

    ''' <summary>
    ''' Reads page and column layout from an export XML file. Settings come from the element named
    ''' document with id 'document' and the TableHeadings element with id 'TableHeadings'. If either
    ''' element is missing, a default XMLReportProperties is returned unchanged.
    ''' </summary>
    Private Shared Function XMLReportHeading(ByVal xmlfilepath As String) As XMLReportProperties
        Dim xMLReportProperties As New XMLReportProperties()
        Dim doc As New Xml.XmlDocument()
        Dim table As System.Xml.XmlElement
        Dim TableHeader As System.Xml.XmlElement
        ' With XmlResolver set to Nothing, loading does not fetch external DTDs or entities
        ' referenced by the file.
        doc.XmlResolver = Nothing
        doc.Load(xmlfilepath)
        table = TryCast(doc.SelectSingleNode("//document[@id='document']"), Xml.XmlElement)
        TableHeader = TryCast(doc.SelectSingleNode("//TableHeadings[@id='TableHeadings']"), Xml.XmlElement)

        If (table IsNot Nothing AndAlso TableHeader IsNot Nothing) Then
            ' Numeric attributes go through Convert.ToInt32 or CType. GetAttribute returns "" for
            ' an absent attribute, and both conversions throw on "".
            xMLReportProperties.LeftMargin = Convert.ToInt32(table.GetAttribute("LeftMargin"))
            xMLReportProperties.RightMargin = Convert.ToInt32(table.GetAttribute("RightMargin"))
            xMLReportProperties.PageSize = table.GetAttribute("PageSize")
            xMLReportProperties.ReportTitle = table.GetAttribute("ReportTitle")
            ' Headings and widths are comma-separated lists taken from different elements,
            ' document and TableHeadings; "20,30,50" gives three entries.
            xMLReportProperties.strColumnHeadingsarray = table.GetAttribute("HeadingArray").ToString().Split(",")
            xMLReportProperties.strColumnWidthsarray = TableHeader.GetAttribute("ColumnWidths").ToString().Split(",")
            xMLReportProperties.HeadingLevel = Convert.ToInt32(TableHeader.GetAttribute("HeadingLevel"))
            xMLReportProperties.HeadingFontSize = CType(table.GetAttribute("HeadingFontSize"), Integer)
            xMLReportProperties.HeadingFontWeight = CType(table.GetAttribute("HeadingFontWeight"), Integer)
            xMLReportProperties.Font = table.GetAttribute("Font")
            xMLReportProperties.FooterFontSize = CType(table.GetAttribute("FooterFontSize"), Integer)
            xMLReportProperties.FooterFontWeight = CType(table.GetAttribute("FooterFontWeight"), Integer)
            xMLReportProperties.Orientation = Convert.ToInt32(table.GetAttribute("Orientation"))
        End If
        Return xMLReportProperties
    End Function
End Class
