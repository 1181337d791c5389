Imports System.IO

Namespace BusinessLogicLayer
    Public Class Services
        ' The physical path of a report, layout or image file of a module, in the site's Highrise_Report/<moduleId>/ folder.
        Public Shared Function ReportCall(ByVal moduleId As Integer, ByVal fileName As String, ByVal guid As String) As String
            Return Path.Combine(HttpRuntime.AppDomainAppPath, "Highrise_Report", moduleId.ToString(), fileName)
        End Function
    End Class
End Namespace
