''' <summary>
''' Copies the built site (src/) to a temporary folder, writes its settings there, serves it with
''' the project's start.sh on free loopback ports, and stops it after the tests.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public Const GatewayURL As String = "gateway.test:9443"
    ''' <summary>
    ''' Field initializers run before the constructor body, so this fresh temporary folder exists
    ''' before any files are copied into it.
    ''' </summary>
    Public ReadOnly Root As String = Directory.CreateTempSubdirectory("site").FullName
    ''' <summary>
    ''' The key file lives inside Root, so Dispose removes it along with the tree.
    ''' </summary>
    Public ReadOnly KeyFile As String = Path.Combine(Root, "session.key")
    Public ReadOnly RecordingFolder As String = Path.Combine(Root, "hosts", "gateway", "recordings")
    Public ReadOnly BaseAddress As Uri
    Private ReadOnly Server As Process

    Public Sub New()
        Dim Repo As String = AppContext.BaseDirectory
        ' The loop climbs from the test binaries until it finds start.sh. If it never finds one,
        ' GetDirectoryName returns Nothing at the filesystem root and Path.Combine throws, so the
        ' loop does not run forever.
        Do Until File.Exists(Path.Combine(Repo, "start.sh"))
            Repo = Path.GetDirectoryName(Repo)
        Loop
        Dim Source As String = Path.Combine(Repo, "src")
        For Each Name As String In Directory.GetFiles(Source, "*", SearchOption.AllDirectories)
            Dim Relative As String = Path.GetRelativePath(Source, Name)
            ' Build output under obj and any existing App_Data are skipped, so the error log
            ' starts out absent.
            If Relative.StartsWith("obj" & Path.DirectorySeparatorChar) OrElse Relative.StartsWith("App_Data" & Path.DirectorySeparatorChar) Then Continue For
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Root, Relative)))
            File.Copy(Name, Path.Combine(Root, Relative))
        Next
        ' This replaces any copied web.config with just the three appSettings that Session_Start
        ' reads. KeyFile is an absolute path.
        File.WriteAllText(Path.Combine(Root, "web.config"),
            "<configuration><appSettings>" &
            "<add key=""GatewayURL"" value=""" & GatewayURL & """ />" &
            "<add key=""RecordingFolder"" value=""recordings"" />" &
            "<add key=""KeyFileName"" value=""" & KeyFile & """ />" &
            "</appSettings></configuration>")
        Dim Port As Integer = FreePort(), FastCgiPort As Integer = FreePort()
        BaseAddress = New Uri("http://127.0.0.1:" & Port & "/")
        Server = Process.Start("bash", {Path.Combine(Repo, "start.sh"), Root, Port.ToString(), FastCgiPort.ToString()})
        Using Client As New HttpClient()
            ' The loop polls up to 120 times, 500 ms apart, for about a minute in total. A refused
            ' connection surfaces from .Result as an AggregateException and is swallowed, and a
            ' non-success status also leads to a retry.
            For Attempt As Integer = 1 To 120
                Try
                    If Client.GetAsync(New Uri(BaseAddress, "App_Themes/stylesheet-8000.css")).Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(500)
            Next
        End Using
        ' A constructor that throws returns no instance, so nothing else could dispose it. The
        ' fixture stops the server and deletes Root itself before throwing.
        Dispose()
        Throw New TimeoutException("The site did not start at " & BaseAddress.ToString())
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' Binding to port 0 lets the OS choose a port. Assigning to the function name sets the
        ' return value.
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>A client with its own cookies, as one browser.</summary>
    Public Function NewClient(Optional Cookies As CookieContainer = Nothing) As HttpClient
        ' Each client gets its own new CookieContainer, and so its own session, unless the caller
        ' passes one in.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = If(Cookies, New CookieContainer())}) With {.BaseAddress = BaseAddress}
    End Function

    ''' <summary>The entries of the error console so far.</summary>
    Public Function LogEntries() As String()
        Dim LogFile As String = Path.Combine(Root, "App_Data", "ErrorConsole.log")
        ' A missing log file counts as zero entries.
        Return If(File.Exists(LogFile), File.ReadAllLines(LogFile), Array.Empty(Of String)())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The fixture sends SIGTERM to the bash process and waits for both kill and the server to
        ' exit before deleting the folder the server was using.
        Process.Start("kill", {"-TERM", Server.Id.ToString()}).WaitForExit()
        Server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' Test classes marked Collection("Site") share one SiteFixture, which is created once and disposed
''' after the last of them runs.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
