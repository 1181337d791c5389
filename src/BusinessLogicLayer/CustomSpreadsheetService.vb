Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports A = DocumentFormat.OpenXml.Drawing
Imports Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet

Namespace BusinessLogicLayer
    ' Writes one page of an export (result set 2 of its procedure) to an .xlsx file in Highrise_Report/<module>/ExcelTemp/.
    Public Class CustomSpreadsheetService
        ' Rows above the table that the logo takes.
        Private Const LogoRows As Integer = 4
        ' The logo's height in EMU (0.6 inch); its width follows the image's proportions.
        Private Const LogoHeight As Long = 548640

        ' Returns {True, file name} or {False, message}.
        Public Shared Function CreateExcelDocument(ByVal ds As DataSet, ByVal fileName As String, ByVal logoPath As String, ByVal moduleId As Integer) As ArrayList
            ' Any exception ends here as {False, message}, including a DataSet with fewer than
            ' three tables (Tables(2) throws) and a bad logo file.
            Try
                ' For example, moduleId 104 gives <site root>/Highrise_Report/104/ExcelTemp.
                Dim folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Highrise_Report", moduleId.ToString(), "ExcelTemp")
                Directory.CreateDirectory(folder)
                Dim name As String = fileName & ".xlsx"
                ' Create overwrites a file of the same name. The package is saved when the Using
                ' block ends, so the file is complete before the name is returned.
                Using document As SpreadsheetDocument = SpreadsheetDocument.Create(Path.Combine(folder, name), SpreadsheetDocumentType.Workbook)
                    Dim workbookPart As WorkbookPart = document.AddWorkbookPart()
                    Dim sheetPart As WorksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                    Dim sheetData As New SheetData()
                    Dim rows As DataTable = ds.Tables(2)
                    ' The heading row is row 5 (LogoRows + 1), which leaves rows 1 to 4 free for
                    ' the logo.
                    sheetData.Append(NewRow(LogoRows + 1, rows.Columns.Cast(Of DataColumn)().Select(Function(column) CObj(column.ColumnName))))
                    For index As Integer = 0 To rows.Rows.Count - 1
                        ' Data follows the headings. For example, index 2 lands on row 4 + 2 + 2 =
                        ' 8.
                        sheetData.Append(NewRow(LogoRows + 2 + index, rows.Rows(index).ItemArray))
                    Next
                    ' The worksheet must exist before AddLogo, which appends its Drawing element
                    ' to it.
                    sheetPart.Worksheet = New Worksheet(sheetData)
                    If File.Exists(logoPath) Then
                        AddLogo(sheetPart, logoPath)
                    End If
                    workbookPart.Workbook = New Workbook(New Sheets(New Sheet With {.Id = workbookPart.GetIdOfPart(sheetPart), .SheetId = 1UI, .Name = "Report"}))
                End Using
                Return New ArrayList From {True, name}
            Catch ex As Exception
                Return New ArrayList From {False, ex.Message}
            End Try
        End Function

        ' Numbers as numbers, dates as dd-MM-yyyy, anything else as text.
        Private Shared Function NewRow(ByVal rowIndex As Integer, ByVal values As IEnumerable(Of Object)) As Row
            ' Cells carry no cell reference, so each cell's column follows its order in the row,
            ' starting at A.
            Dim row As New Row With {.RowIndex = CUInt(rowIndex)}
            For Each value As Object In values
                ' Only these types become number cells. Any other value, such as an unsigned
                ' integer, falls to text, and DBNull gives an empty text cell.
                If TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte Then
                    ' The invariant culture keeps a point as the decimal separator, so 3505.5
                    ' never becomes "3505,5" under another server culture.
                    row.Append(New Cell With {.DataType = CellValues.Number, .CellValue = New CellValue(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))})
                Else
                    ' Dates are stored as text and not as Excel date serials. For example, 5
                    ' January 2024 is written as "05-01-2024".
                    Dim text As String = If(TypeOf value Is DateTime, CDate(value).ToString("dd-MM-yyyy"), Convert.ToString(value))
                    row.Append(New Cell With {.DataType = CellValues.InlineString, .InlineString = New InlineString(New Text(text))})
                End If
            Next
            Return row
        End Function

        ' Puts the PNG at the top left of the sheet.
        Private Shared Sub AddLogo(ByVal sheetPart As WorksheetPart, ByVal logoPath As String)
            ' A file shorter than 24 bytes throws on the reads below, and CreateExcelDocument
            ' returns that as {False, message}.
            Dim bytes As Byte() = File.ReadAllBytes(logoPath)
            ' A PNG's width and height are big-endian at bytes 16 and 20.
            Dim pixelWidth As Long = (CLng(bytes(16)) << 24) Or (CLng(bytes(17)) << 16) Or (CLng(bytes(18)) << 8) Or bytes(19)
            Dim pixelHeight As Long = (CLng(bytes(20)) << 24) Or (CLng(bytes(21)) << 16) Or (CLng(bytes(22)) << 8) Or bytes(23)
            ' For example, a 300×100-pixel logo gives 548640 × 300 \ 100 = 1645920 EMU (1.8 inch).
            ' Max(…, 1) keeps a zero size from dividing by zero.
            Dim width As Long = LogoHeight * System.Math.Max(pixelWidth, 1) \ System.Math.Max(pixelHeight, 1)

            Dim drawingsPart As DrawingsPart = sheetPart.AddNewPart(Of DrawingsPart)()
            Dim imagePart As ImagePart = drawingsPart.AddImagePart(ImagePartType.Png)
            Using stream As New MemoryStream(bytes)
                imagePart.FeedData(stream)
            End Using
            ' A one-cell anchor at column 0, row 0 fixes the picture's size, so row heights and
            ' column widths don't stretch it. The same extent is repeated in Transform2D.
            drawingsPart.WorksheetDrawing = New Xdr.WorksheetDrawing(
                New Xdr.OneCellAnchor(
                    New Xdr.FromMarker(New Xdr.ColumnId("0"), New Xdr.ColumnOffset("0"), New Xdr.RowId("0"), New Xdr.RowOffset("0")),
                    New Xdr.Extent With {.Cx = width, .Cy = LogoHeight},
                    New Xdr.Picture(
                        New Xdr.NonVisualPictureProperties(New Xdr.NonVisualDrawingProperties With {.Id = 2UI, .Name = "Logo"}, New Xdr.NonVisualPictureDrawingProperties()),
                        New Xdr.BlipFill(New A.Blip With {.Embed = drawingsPart.GetIdOfPart(imagePart)}, New A.Stretch(New A.FillRectangle())),
                        New Xdr.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = width, .Cy = LogoHeight}),
                                                New A.PresetGeometry(New A.AdjustValueList()) With {.Preset = A.ShapeTypeValues.Rectangle})),
                    New Xdr.ClientData()))
            ' This element links the sheet to its drawings part. Appended after SheetData, it
            ' keeps the schema's order.
            sheetPart.Worksheet.Append(New DocumentFormat.OpenXml.Spreadsheet.Drawing With {.Id = sheetPart.GetIdOfPart(drawingsPart)})
        End Sub
    End Class
End Namespace
