Namespace BusinessLogicLayer
    Public Class CustomSpreadsheetService
        Public Shared Function CreateExcelDocument(ByVal ds As DataSet, ByVal fileName As String, ByVal logoPath As String, ByVal moduleId As Integer) As ArrayList
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
