Namespace BusinessLogicLayer
    ' Restarts the web application, as the page asks when a report engine failed to load a report.
    Public Class AppPool
        Public Function Recycle() As String
            HttpRuntime.UnloadAppDomain()
            Return "Application restarted"
        End Function
    End Class
End Namespace
