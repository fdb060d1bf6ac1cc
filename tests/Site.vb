Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets

''' <summary>
''' Serves a copy of tests/Site, with the example's web.config and the built assemblies in its
''' bin/, through serve.sh on free loopback ports for the tests of one class.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The repository root is the first folder above the test output that holds serve.sh.
    ''' </summary>
    Public ReadOnly Root As String
    Public ReadOnly BaseUrl As String
    ''' <summary>
    ''' Each fixture gets its own temp folder (a GUID in N format, without hyphens), which Dispose
    ''' deletes.
    ''' </summary>
    Private ReadOnly siteDir As String
    Private ReadOnly server As Process

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "serve.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        siteDir = Path.Combine(Path.GetTempPath(), "evlenex-site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(siteDir, "bin"))
        ' Only the top-level files of tests/Site are copied; subfolders are not.
        For Each f As String In Directory.GetFiles(Path.Combine(Root, "tests", "Site"))
            File.Copy(f, Path.Combine(siteDir, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(Root, "example", "web.config"), Path.Combine(siteDir, "web.config"))
        ' The test assembly goes into bin as well, because it holds the site's page code, such as
        ' CanvasPage.
        For Each name As String In {"EvleNex.dll", "Microsoft.Web.Preview.dll", "EvleNex.Tests.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(siteDir, "bin", name))
        Next
        ' The two FreePort calls give the site's port and a second port, which serve.sh gets as
        ' its last argument.
        Dim port As Integer = FreePort()
        BaseUrl = "http://127.0.0.1:" & port & "/"
        ' Paths are quoted so that folders with spaces reach serve.sh as single arguments.
        server = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" {2} {3}", Path.Combine(Root, "serve.sh"), siteDir, port, FreePort())) With {.UseShellExecute = False})
        Dim client As New HttpClient()
        ' Polls LeftMenu.aspx up to 120 times, 500 ms apart, giving the site about a minute to
        ' start; refused connections surface as AggregateException from Result and just count as a
        ' failed attempt.
        For attempt As Integer = 1 To 120
            Try
                If client.GetAsync(BaseUrl & "LeftMenu.aspx").Result.IsSuccessStatusCode Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        ' On a timeout the constructor never hands back the object, so it has to stop the server
        ' and delete the folder itself.
        Dispose()
        Throw New TimeoutException("The test site did not answer at " & BaseUrl)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port; the listener is stopped at once, so the
        ' port is only free, not reserved, when serve.sh binds it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM to the bash process and waits for kill itself, then gives the server up to
        ' 10 seconds to exit before its folder is removed.
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(10000)
        Directory.Delete(siteDir, True)
    End Sub

End Class

''' <summary>
''' Makes a browser's requests to the test site: keeps its cookies (the session and the "job"
''' that tells Canvas.aspx what to do) and posts back as the page's script does.
''' </summary>
Public Class Browser

    ''' <summary>
    ''' Each Browser has one client and cookie container, so its session cookie carries across its
    ''' own requests while separate Browsers get separate sessions.
    ''' </summary>
    Private ReadOnly client As HttpClient
    Public ReadOnly BaseUrl As String

    Public Sub New(ByVal site As SiteFixture, ByVal job As String)
        BaseUrl = site.BaseUrl
        Dim cookies As New CookieContainer()
        ' The page reads the job through Request, whose lookup includes cookies.
        cookies.Add(New Uri(BaseUrl), New Cookie("job", job))
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = cookies})
    End Sub

    ''' <summary>
    ''' Relative URLs resolve against BaseUrl, and absolute ones, such as a XAML source, are used as
    ''' they are; a non-success status throws.
    ''' </summary>
    Public Function GetText(ByVal url As String) As String
        Return client.GetStringAsync(New Uri(New Uri(BaseUrl), url)).Result
    End Function

    Public Function GetBytes(ByVal url As String) As Byte()
        Return client.GetByteArrayAsync(New Uri(New Uri(BaseUrl), url)).Result
    End Function

    ''' <summary>
    ''' Returns the body whatever the status, and appends page to BaseUrl, so page must be relative.
    ''' The X-MicrosoftAjax header marks an async postback, which is answered with a partial update
    ''' rather than a full page.
    ''' </summary>
    Public Function Post(ByVal page As String, ByVal fields As Dictionary(Of String, String), Optional ByVal async As Boolean = False) As String
        Dim request As New HttpRequestMessage(HttpMethod.Post, BaseUrl & page) With {.Content = New FormUrlEncodedContent(fields)}
        If async Then request.Headers.Add("X-MicrosoftAjax", "Delta=true")
        Return client.SendAsync(request).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Loads Canvas.aspx, then makes the UpdatePanel's async postback with the given hidden value.</summary>
    Public Function PartialPostback(ByVal hidden As String) As String
        ' A fresh GET supplies the view state, so every call makes two requests and runs the
        ' page's job on both.
        Dim html As String = GetText("Canvas.aspx")
        ' ScriptManager1's value names both the panel and the control that triggered the update,
        ' and both are UpdatePanel1.
        Return Post("Canvas.aspx", New Dictionary(Of String, String) From {
            {"__VIEWSTATE", Field(html, "__VIEWSTATE")},
            {"__EVENTTARGET", "UpdatePanel1"},
            {"__EVENTARGUMENT", ""},
            {"ScriptManager1", "UpdatePanel1|UpdatePanel1"},
            {"__ASYNCPOST", "true"},
            {"DynamicXamlWebControl_PartialPostback_Hidden", hidden}}, True)
    End Function

    ''' <summary>
    ''' Expects the id attribute to be directly followed by value, as the hidden fields render;
    ''' returns an empty string when nothing is found.
    ''' </summary>
    Public Shared Function Field(ByVal html As String, ByVal name As String) As String
        Return Text.RegularExpressions.Regex.Match(html, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value
    End Function

End Class
