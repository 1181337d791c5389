Namespace BusinessLogicLayer
    ' The layout of a PDF export, read from its XML_PUR_ExpRpt_....xml file.
    Public Class XMLReportProperties
        Public Property LeftMargin As Integer
        Public Property RightMargin As Integer
        Public Property PageSize As String
        Public Property ReportTitle As String
        ''' <summary>
        ''' This array runs parallel to strColumnWidthsarray. PDFDevelopment applies the widths only
        ''' when both arrays have the same length, and parses them as invariant-culture numbers.
        ''' </summary>
        Public Property strColumnHeadingsarray As String()
        Public Property strColumnWidthsarray As String()
        ''' <summary>
        ''' In PDFDevelopment, 0 prints the headings once and anything above 0 repeats them on every
        ''' page.
        ''' </summary>
        Public Property HeadingLevel As Integer
        Public Property HeadingFontSize As Integer
        Public Property HeadingFontWeight As Integer
        Public Property Font As String
        Public Property FooterFontSize As Integer
        Public Property FooterFontWeight As Integer
        ''' <summary>
        ''' 0 is portrait and 1 is landscape.
        ''' </summary>
        Public Property Orientation As Integer
    End Class
End Namespace
