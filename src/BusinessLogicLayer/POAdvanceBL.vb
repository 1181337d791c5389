Namespace BusinessLogicLayer
    Public Class POAdvanceBL
        ' For an advance voucher and its purchase order: the order's lines, the advance already paid,
        ' the amount received, the order's advance vouchers, and the voucher itself.
        Public Function GetVoucherAmmountsDetail(ByVal pvId As Integer) As DataSet
            Return DBConnectionBL.ExecuteProcedure("SP_GetVoucherAmmountsDetail", New Hashtable From {{"@PV_Id", pvId}})
        End Function
    End Class
End Namespace
