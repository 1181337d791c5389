' Stand-in for the Crystal Reports web viewer (CrystalDecisions.Web): instead of a rendered report it
' shows, as plain HTML, what the page set: the report file, its record selection formula, its formula
' fields, the parameters and the rows of the table given to SetDataSource.
Imports System.Web
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.Web

    Public Class CrystalReportViewer
        Inherits System.Web.UI.WebControls.WebControl

        ''' <summary>
        ''' These flags are stored but never read in this stub. In the real viewer they show or hide
        ''' its logo, group-tree button and export button.
        ''' </summary>
        Public Property HasCrystalLogo As Boolean = True
        Public Property HasToggleGroupTreeButton As Boolean = True
        Public Property HasExportButton As Boolean = True
        Public Property ReportSource As Object
        Public Property ParameterFieldInfo As ParameterFields

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim report As ReportDocument = TryCast(ReportSource, ReportDocument)
            If report Is Nothing Then
                Return
            End If
            writer.Write("<div id=""" & ClientID & """ class=""crystal-report"">")
            writer.Write("<h2 class=""report-file"">" & HttpUtility.HtmlEncode(IO.Path.GetFileName(report.FileName)) & "</h2>")
            writer.Write("<p>Record selection formula: <code class=""selection-formula"">" & HttpUtility.HtmlEncode(report.RecordSelectionFormula) & "</code></p>")
            Dim pairs As New List(Of String())
            For Each field As FormulaFieldDefinition In report.DataDefinition.FormulaFields
                pairs.Add({field.Name, field.Text})
            Next
            WriteTable(writer, "formula-fields", {"Formula field", "Text"}, pairs)
            pairs = New List(Of String())
            If ParameterFieldInfo IsNot Nothing Then
                For Each field As ParameterField In ParameterFieldInfo
                    For Each value As ParameterDiscreteValue In field.CurrentValues
                        pairs.Add({field.ParameterFieldName, Convert.ToString(value.Value)})
                    Next
                Next
            End If
            WriteTable(writer, "parameters", {"Parameter", "Value"}, pairs)
            If report.DataSource IsNot Nothing Then
                Dim headings As New List(Of String)
                For Each column As DataColumn In report.DataSource.Columns
                    headings.Add(column.ColumnName)
                Next
                Dim rows As New List(Of String())
                For Each row As DataRow In report.DataSource.Rows
                    rows.Add(Array.ConvertAll(row.ItemArray, Function(value) Convert.ToString(value)))
                Next
                WriteTable(writer, "rows", headings.ToArray(), rows)
            End If
            writer.Write("</div>")
        End Sub

        Private Shared Sub WriteTable(ByVal writer As HtmlTextWriter, ByVal cssClass As String, ByVal headings As String(), ByVal rows As List(Of String()))
            writer.Write("<table class=""" & cssClass & """><tr>")
            For Each heading As String In headings
                writer.Write("<th>" & HttpUtility.HtmlEncode(heading) & "</th>")
            Next
            writer.Write("</tr>")
            For Each cells As String() In rows
                writer.Write("<tr>")
                For Each cell As String In cells
                    writer.Write("<td>" & HttpUtility.HtmlEncode(cell) & "</td>")
                Next
                writer.Write("</tr>")
            Next
            writer.Write("</table>")
        End Sub
    End Class
End Namespace
