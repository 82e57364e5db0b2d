Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>
''' Starts the example web host with scripts/example-start.sh (database, translator stand-in,
''' nginx + fastcgi-mono-server4 on 58180/58181), loads webhost-testdata.sql, and at the end stops
''' the host (not the database, which other test projects may still use).
''' </summary>
Public Class ExampleHost
    Implements IDisposable

    Public Const BaseUrl As String = "http://127.0.0.1:58180/"
    Public Shared ReadOnly Root As String = FindRoot()

    Public Sub New()
        Run("bash", "scripts/example-start.sh")
        Psql("-f """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webhost-testdata.sql") & """")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("bash", "scripts/example-stop.sh --host-only")
    End Sub

    ''' <summary>The page's text; a session cookie is kept in the given container.</summary>
    Public Shared Function GetPage(ByVal pathAndQuery As String, Optional ByVal cookies As CookieContainer = Nothing) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & pathAndQuery), HttpWebRequest)
        request.CookieContainer = If(cookies, New CookieContainer())
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>Runs one SQL statement as user ins and returns its first value as text.</summary>
    Public Shared Function Sql(ByVal statement As String) As String
        Return Run("psql", "-v ON_ERROR_STOP=1 -q -tA -h 127.0.0.1 -U ins -d conf -c """ & statement.Replace("""", "\""") & """").Trim()
    End Function

    ''' <summary>Runs psql as postgres on database conf with the given arguments.</summary>
    Public Shared Sub Psql(ByVal args As String)
        Run("psql", "-v ON_ERROR_STOP=1 -q ""host=127.0.0.1 user=postgres password=postgres dbname=conf"" " & args)
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "Backend.slnx"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Friend Shared Function Run(ByVal exe As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(exe, args) With {.WorkingDirectory = Root, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("WEB_START_NO_BUILD") = "1"
        info.EnvironmentVariables("PGPORT") = If(Environment.GetEnvironmentVariable("ORA_PG_PORT"), "55432")
        info.EnvironmentVariables("PGPASSWORD") = "ins"
        Using p As Process = Process.Start(info)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(exe & " " & args & " failed (" & p.ExitCode & "):" & vbLf & out & err.Result)
            Return out
        End Using
    End Function
End Class

<CollectionDefinition("example host")>
Public Class ExampleHostCollection
    Implements ICollectionFixture(Of ExampleHost)
End Class
