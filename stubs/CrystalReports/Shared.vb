' Stand-in for CrystalDecisions.Shared: the connection and parameter values that the page hands to a
' report, kept as they are given (see Engine.vb).
Namespace CrystalDecisions.Shared

    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property IntegratedSecurity As Boolean
        Public Property UserID As String
        Public Property Password As String
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo()
    End Class

    Public Class ParameterDiscreteValue
        Public Property Value As Object
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterDiscreteValue)
    End Class

    Public Class ParameterField
        Public Property ParameterFieldName As String
        Public ReadOnly Property CurrentValues As New ParameterValues()
    End Class

    Public Class ParameterFields
        Inherits List(Of ParameterField)
    End Class
End Namespace
