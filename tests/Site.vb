Imports System.Net
Imports System.Net.Http
Imports MySqlConnector

' One site, one session and one database for all tests: they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The running site and its database, as the tests reach them.
Public Module Site
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")

    ' The site's folder, src/ of this checkout.
    Public ReadOnly SiteFolder As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src"))

    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})

    ' The page's HTML for a query string given as name/value pairs.
    Public Function GetReport(ParamArray parameters As String()) As String
        Return Client.GetStringAsync(ReportUrl(parameters)).Result
    End Function

    Public Function ReportUrl(ParamArray parameters As String()) As String
        Dim query As New List(Of String)
        For index As Integer = 0 To parameters.Length - 1 Step 2
            query.Add(Uri.EscapeDataString(parameters(index)) & "=" & Uri.EscapeDataString(parameters(index + 1)))
        Next
        Return BaseUrl & "purchaseviewbrowsereport.aspx?" & String.Join("&", query)
    End Function

    ' Posts the page's form back, as a browser does.
    Public Function PostBack(ByVal url As String, ByVal html As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each name As String In {"__VIEWSTATE", "__EVENTVALIDATION", "__VIEWSTATEGENERATOR"}
            Dim found = Text.RegularExpressions.Regex.Match(html, "id=""" & name & """ value=""([^""]*)""")
            If found.Success Then fields(name) = found.Groups(1).Value
        Next
        Return Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    ' Runs SQL on the purchase database, with @p0, @p1, ... taken from values.
    Public Sub Execute(ByVal sql As String, ParamArray values As Object())
        Using connection As New MySqlConnection("Server=127.0.0.1;Database=HighrisePurchase;User ID=highrise;Password=highrise;SslMode=None"),
              command As New MySqlCommand(sql, connection)
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & index, values(index))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub
End Module
