Namespace BusinessLogicLayer
    ' Names of the databases that stored procedures are called in.
    Public Class Catalog
        Public Const HighriseReports As String = "HighriseReports"
    End Class
End Namespace
