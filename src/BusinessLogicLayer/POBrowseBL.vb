Namespace BusinessLogicLayer
    Public Class POBrowseBL
        ' The company (CName, CAddress) and project (Projnm, Address) of a purchase order.
        Public Function GetCompanyDetailsPOWise(ByVal poNo As Integer) As DataTable
            Return DBConnectionBL.ExecuteProcedure("SP_GetCompanyDetailsPOWise", New Hashtable From {{"@PO_No", poNo}}).Tables(0)
        End Function

        ' The tax headings, tax_name1 to tax_name8, of a purchase order.
        Public Function GetTaxHeaderDetails(ByVal poNo As String, ByVal guid As String) As DataTable
            Return DBConnectionBL.ExecuteProcedure("SP_GetTaxHeaderDetails", New Hashtable From {{"@PO_No", CInt(poNo)}}).Tables(0)
        End Function
    End Class
End Namespace
