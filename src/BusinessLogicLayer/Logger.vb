Imports System.IO

Namespace BusinessLogicLayer
    ' Appends time-stamped lines to the site's log file, Logs/HighriseReport.log.
    Public Class Logger
        ''' <summary>
        ''' The lock is shared, so appends from all Logger instances in one process never
        ''' interleave.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object()

        Public Sub WriteToFile(ByVal text As String)
            Dim folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Logs")
            SyncLock _lock
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, "HighriseReport.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & text & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
