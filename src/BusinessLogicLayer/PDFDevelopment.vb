Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace BusinessLogicLayer
    ' Builds the PDF of one page of an export (result set 2 of its procedure) in memory, laid out as its XML file says.
    Public Class PDFDevelopment
        ' Top and bottom margins, in points.
        Private Const VerticalMargin As Single = 36
        ' Weights from this one on (CSS-like, 400 normal, 700 bold) print bold.
        Private Const BoldWeight As Integer = 700

        Private ReadOnly _leftMargin As Integer
        Private ReadOnly _rightMargin As Integer
        Private ReadOnly _pageSize As String
        Private ReadOnly _reportTitle As String
        Private ReadOnly _fontName As String
        Private ReadOnly _headingFontSize As Integer
        Private ReadOnly _headingFontWeight As Integer
        Private ReadOnly _footerFontSize As Integer
        Private ReadOnly _footerFontWeight As Integer
        Private ReadOnly _orientation As Integer
        Private _documentBytes As Byte()

        ' pageSize: a name such as A4 or LETTER; orientation: 0 portrait, 1 landscape. The table's rows print in the
        ' heading size at normal weight. pageIndex is not printed: the footer numbers the PDF's own pages.
        Public Sub New(ByVal leftMargin As Integer, ByVal rightMargin As Integer, ByVal pageSize As String, ByVal reportTitle As String, ByVal pageIndex As Integer, ByVal font As String, ByVal headingFontSize As Integer, ByVal headingFontWeight As Integer, ByVal footerFontSize As Integer, ByVal footerFontWeight As Integer, ByVal orientation As Integer)
            _leftMargin = leftMargin
            _rightMargin = rightMargin
            _pageSize = pageSize
            _reportTitle = reportTitle
            _fontName = font
            _headingFontSize = headingFontSize
            _headingFontWeight = headingFontWeight
            _footerFontSize = footerFontSize
            _footerFontWeight = footerFontWeight
            _orientation = orientation
        End Sub

        Public ReadOnly Property DocumentBytes As Byte()
            Get
                Return _documentBytes
            End Get
        End Property

        ' Title, logo (when the file exists), then a table of the rows under the headings; headingLevel 0 prints the
        ' headings once, 1 on every page. A page number is printed at the foot of each page. xmlFilePath and
        ' xmlRootDirectoryName are not needed: the page has read the layout into the other arguments.
        Public Sub HighrisePDFReports_Browsing(ByVal ds As DataSet, ByVal xmlFilePath As String, ByVal headingLevel As Integer, ByVal columnWidths As String(), ByVal columnHeadings As String(), ByVal xmlRootDirectoryName As String, ByVal logoPath As String)
            Dim size As Rectangle = iTextSharp.text.PageSize.GetRectangle(_pageSize)
            If _orientation = 1 Then
                size = size.Rotate()
            End If
            Dim headingFont As Font = NewFont(_headingFontSize, _headingFontWeight)
            Dim bodyFont As Font = NewFont(_headingFontSize, 400)
            Dim document As New Document(size, _leftMargin, _rightMargin, VerticalMargin, VerticalMargin)
            Using stream As New MemoryStream()
                PdfWriter.GetInstance(document, stream)
                document.Footer = New HeaderFooter(New Phrase("Page ", NewFont(_footerFontSize, _footerFontWeight)), True) With {.Border = Rectangle.NO_BORDER, .Alignment = Element.ALIGN_CENTER}
                document.Open()
                If File.Exists(logoPath) Then
                    Dim logo As Image = Image.GetInstance(File.ReadAllBytes(logoPath))
                    logo.ScaleToFit(120, 40)
                    document.Add(logo)
                End If
                document.Add(New Paragraph(_reportTitle, headingFont) With {.Alignment = Element.ALIGN_CENTER, .SpacingAfter = 10})

                Dim table As New PdfPTable(columnHeadings.Length) With {.WidthPercentage = 100, .HeaderRows = If(headingLevel > 0, 1, 0)}
                If columnWidths.Length = columnHeadings.Length Then
                    table.SetWidths(columnWidths.Select(Function(width) Single.Parse(width, Globalization.CultureInfo.InvariantCulture)).ToArray())
                End If
                For Each heading As String In columnHeadings
                    table.AddCell(New PdfPCell(New Phrase(heading.Trim(), headingFont)) With {.GrayFill = 0.9F})
                Next
                For Each row As DataRow In ds.Tables(2).Rows
                    For index As Integer = 0 To columnHeadings.Length - 1
                        Dim value As Object = If(index < row.ItemArray.Length, row(index), "")
                        Dim text As String = If(TypeOf value Is DateTime, CDate(value).ToString("dd-MM-yyyy"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        table.AddCell(New Phrase(text, bodyFont))
                    Next
                Next
                document.Add(table)
                document.Close()
                _documentBytes = stream.ToArray()
            End Using
        End Sub

        ' One of the PDF's built-in fonts (Helvetica, Times-Roman, Courier...); bold from BoldWeight on.
        Private Function NewFont(ByVal size As Integer, ByVal weight As Integer) As Font
            Return FontFactory.GetFont(_fontName, size, If(weight >= BoldWeight, Font.BOLD, Font.NORMAL))
        End Function
    End Class
End Namespace
