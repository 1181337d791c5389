Imports Microsoft.VisualBasic.CompilerServices

Namespace BusinessLogicLayer
    ' Reads the parameters of the current request's URL.
    Public Class URLMessage
        ' The query-string value of name, typed like defaultValue; defaultValue when the URL lacks it.
        Public Function GetParam(Of T)(ByVal name As String, ByVal defaultValue As T) As T
            Dim value As String = HttpContext.Current.Request.QueryString(name)
            If value Is Nothing Then
                Return defaultValue
            End If
            Return CType(Conversions.ChangeType(value, GetType(T)), T)
        End Function
    End Class
End Namespace
