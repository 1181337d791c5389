Namespace BusinessLogicLayer
    ' What an export hands to the page's scripts, as JSON.
    Public Class ExportExcelResponse
        Public Property IsSuccess As Boolean
        Public Property ClientMessage As String
        ''' <summary>
        ''' The property shares its name with the ExportExcelFileList class below and holds a list
        ''' of those objects.
        ''' </summary>
        Public Property ExportExcelFileList As List(Of ExportExcelFileList)
        Public Property PDFFileName As String
        ''' <summary>
        ''' The name is misspelt as it stands. The JSON key follows the property name, so the page's
        ''' scripts must spell it the same way.
        ''' </summary>
        Public Property TottalFileCount As Integer
        Public Property TotalRecordCount As Integer
        Public Property CurrentFileIndex As Integer
    End Class

    Public Class ExportExcelFileList
        Public Property FileName As String
    End Class
End Namespace
