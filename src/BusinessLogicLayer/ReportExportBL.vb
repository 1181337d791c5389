Namespace BusinessLogicLayer
    ' Runs the stored procedures of the browse-report exports on the report database.
    Public Class ReportExportBL
        ' Runs the procedure named by the "SPName" entry with every other entry as a parameter.
        Public Function ExportExcelReport(ByVal paramsDictionary As IDictionary) As DataSet
            Dim parameters As New Specialized.ListDictionary()
            For Each entry As DictionaryEntry In paramsDictionary
                If CStr(entry.Key) <> "SPName" Then
                    parameters.Add(entry.Key, entry.Value)
                End If
            Next
            ' The page names procedures as SQL Server does, database..procedure.
            Return DBConnectionBL.ExecuteProcedure(CStr(paramsDictionary("SPName")).Replace("..", "."), parameters)
        End Function
    End Class
End Namespace
