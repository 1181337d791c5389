Namespace BusinessLogicLayer
    Public Class QuotationComparisonBL
        ' The quotation comparison to print: its header, the suppliers compared, and the compared rates.
        Public Function GetQuotCompForPrint(ByVal quotCompId As Integer, ByVal guid As String) As DataSet
            Return DBConnectionBL.ExecuteProcedure("SP_GetQuotCompForPrint", New Hashtable From {{"@QuotComp_Id", quotCompId}})
        End Function
    End Class
End Namespace
