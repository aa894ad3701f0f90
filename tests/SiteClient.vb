Imports System.Net

' The tests share one database and one site: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Requests pages of the example site that the README's start command runs (SITE_URL, default http://127.0.0.1:8080).</summary>
Public Module SiteClient
    Public ReadOnly Property BaseUrl As String
        Get
            Dim url As String = Environment.GetEnvironmentVariable("SITE_URL")
            If String.IsNullOrEmpty(url) Then url = "http://127.0.0.1:8080"
            Return url.TrimEnd("/"c)
        End Get
    End Property

    Public Function Status(path As String) As Integer
        Dim req As HttpWebRequest = CType(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        req.AllowAutoRedirect = False
        Try
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Return CInt(resp.StatusCode)
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CInt(CType(ex.Response, HttpWebResponse).StatusCode)
        End Try
    End Function
End Module
