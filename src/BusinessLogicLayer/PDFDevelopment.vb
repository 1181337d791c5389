Namespace BusinessLogicLayer
    Public Class PDFDevelopment
        Public ReadOnly Property DocumentBytes As Byte()

        Public Sub New(ByVal leftMargin As Integer, ByVal rightMargin As Integer, ByVal pageSize As String, ByVal reportTitle As String, ByVal pageIndex As Integer, ByVal font As String, ByVal headingFontSize As Integer, ByVal headingFontWeight As Integer, ByVal footerFontSize As Integer, ByVal footerFontWeight As Integer, ByVal orientation As Integer)
        End Sub

        Public Sub HighrisePDFReports_Browsing(ByVal ds As DataSet, ByVal xmlFilePath As String, ByVal headingLevel As Integer, ByVal columnWidths As String(), ByVal columnHeadings As String(), ByVal xmlRootDirectoryName As String, ByVal logoPath As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
