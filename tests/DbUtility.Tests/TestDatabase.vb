Imports System.IO
Imports DbUtility

''' <summary>
''' Starts the PostgreSQL stand-in once (scripts/db-start.sh), loads testdb.sql, points
''' DataObjectClass at it as user ins and sets the hosts' culture.
''' </summary>
''' <remarks>
''' Under Mono, System.Web's HttpRuntime (which a SOAP client or HttpUtility starts) puts its web
''' configuration in place of the process's at its first use, and outside a web site that holds
''' none of the test project's appSettings. So System.Web starts here first and the test
''' project's configuration is put back.
''' </remarks>
Public Class TestDatabase
    Public Const ConnString As String = "User ID=ins;Password=ins;Data Source=conf;max pool size=10"
    ''' <summary>The repository's folder.</summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Private Shared ReadOnly started As New Lazy(Of Boolean)(AddressOf StartOnce)

    Public Sub New()
        Dim ok As Boolean = started.Value
    End Sub

    Private Shared Function StartOnce() As Boolean
        Dim fldSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim objSystem As Object = fldSystem.GetValue(Nothing)
        Dim strAppPath As String = System.Web.HttpRuntime.AppDomainAppPath
        fldSystem.SetValue(Nothing, objSystem)
        ' The culture the hosts set (GeneralService, GeneralServiceBL): en-US, short dates day first.
        Dim objCulture As New Globalization.CultureInfo("en-US", False)
        objCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        Globalization.CultureInfo.DefaultThreadCurrentCulture = objCulture
        Threading.Thread.CurrentThread.CurrentCulture = objCulture
        Run("bash", "scripts/db-start.sh")
        Dim port As String = If(Environment.GetEnvironmentVariable("ORA_PG_PORT"), "55432")
        Environment.SetEnvironmentVariable("PGPASSWORD", "ins")
        Run("psql", "-q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p " & port & " -U ins -d conf -f " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "testdb.sql"))
        DataObjectClass.ConnectionString = ConnString
        Return True
    End Function

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "Backend.slnx"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    ''' <summary>Runs a program in Root (the web start without its build); it must succeed.</summary>
    Public Shared Sub Run(ByVal exe As String, ByVal args As String)
        Dim info As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .WorkingDirectory = Root, .RedirectStandardError = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("WEB_START_NO_BUILD") = "1"
        Using p As Process = Process.Start(info)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(exe & " " & args & " failed: " & out & err.Result)
        End Using
    End Sub

    ''' <summary>
    ''' Waits for the lock .run/name, which test projects running in parallel take while they use
    ''' a host that another of them starts and stops; it is held until the stream is disposed.
    ''' </summary>
    Public Shared Function HoldLock(ByVal name As String) As FileStream
        Directory.CreateDirectory(Path.Combine(Root, ".run"))
        Dim objLock As New FileStream(Path.Combine(Root, ".run", name), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Do
            Try
                objLock.Lock(0, 1)
                Return objLock
            Catch ex As IOException
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Function
End Class
