''' <summary>
''' The real host, started by the README's start command on free loopback ports with a fresh site
''' folder and database, and stopped after the tests.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public ReadOnly Site As String
    Public ReadOnly Url As String

    Public Sub New()
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Site = Path.Combine(Path.GetTempPath(), "permissions-site-" & port)
        Url = "http://127.0.0.1:" & port
        Run("bash", "start.sh " & port & " " & Site, "", True, Root)
    End Sub

    ''' <summary>Runs SQL on the host's database and returns what sqlite3 prints.</summary>
    Public Function Sql(statements As String) As String
        Return Run("sqlite3", "App_Data/passwordstate.db", statements, False, Site).Trim()
    End Function

    ''' <summary>Runs a program in the folder; the start script serves the last build and keeps its own output, since the servers it leaves running hold it.</summary>
    Private Function Run(program As String, arguments As String, input As String, isStart As Boolean, folder As String) As String
        Dim start As New ProcessStartInfo(program, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = Not isStart}
        If isStart Then start.EnvironmentVariables("SKIP_BUILD") = "1"
        Using process = Diagnostics.Process.Start(start)
            process.StandardInput.Write(input)
            process.StandardInput.Close()
            Dim output = If(isStart, "", process.StandardOutput.ReadToEnd())
            process.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("bash", "-c ""kill $(cat *.pid)""", "", False, Site)
        Directory.Delete(Site, True)
    End Sub

End Class

''' <summary>A browser's session with the host: keeps cookies, follows no redirects, and posts the page back.</summary>
Public Class Browser

    Public Const PagePath As String = "/admin/privilegedaccounts/permissions.aspx"
    Private ReadOnly client As HttpClient
    Public Property Page As String
    Public Property Location As String

    ''' <summary>Signs in through the sign-in stand-in with the query's session values, unless it is Nothing.</summary>
    Public Sub New(host As Host, query As String)
        client = New HttpClient(New HttpClientHandler() With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(host.Url)}
        If query IsNot Nothing Then [Get]("/signin.ashx?" & query)
    End Sub

    Public Function [Get](Optional path As String = PagePath) As String
        Return Keep(client.GetAsync(path).Result)
    End Function

    ''' <summary>Posts the page's hidden fields back with the event's target and argument, and the name and value pairs of fields.</summary>
    Public Function PostBack(target As String, Optional argument As String = "", Optional fields As String() = Nothing) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(input.Groups(1).Value) = WebUtility.HtmlDecode(input.Groups(2).Value)
        Next
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        For index = 0 To If(fields, {}).Length - 1 Step 2
            form(fields(index)) = fields(index + 1)
        Next
        Return Keep(client.PostAsync(PagePath, New FormUrlEncodedContent(form)).Result)
    End Function

    ''' <summary>The postback target of the row menu whose value holds the fragment, for the item.</summary>
    Public Function Menu(valueFragment As String, item As String) As String
        Return Regex.Match(Page, Regex.Escape(valueFragment) & "[^<]*?__doPostBack\(&#39;([^&]+)&#39;,&#39;" & item & "&#39;\)").Groups(1).Value
    End Function

    Private Function Keep(response As HttpResponseMessage) As String
        Page = response.Content.ReadAsStringAsync().Result
        Location = response.Headers.Location?.OriginalString
        Return Page
    End Function

End Class
