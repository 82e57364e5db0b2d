Imports System.IO
Imports DbUtility

''' <summary>
''' Starts the PostgreSQL stand-in once (scripts/db-start.sh), loads testdb.sql and points
''' DataObjectClass at it as user ins.
''' </summary>
''' <remarks>
''' Under Mono, System.Web's HttpRuntime (which a SOAP client or HttpUtility starts) puts its web
''' configuration in place of the process's at its first use, and outside a web site that holds
''' none of the test project's appSettings. So System.Web starts here first and the test
''' project's configuration is put back.
''' </remarks>
Public Class TestDatabase
    Public Const ConnString As String = "User ID=ins;Password=ins;Data Source=conf;max pool size=10"
    Private Shared ReadOnly started As New Lazy(Of Boolean)(AddressOf StartOnce)

    Public Sub New()
        Dim ok As Boolean = started.Value
    End Sub

    Private Shared Function StartOnce() As Boolean
        Dim fldSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim objSystem As Object = fldSystem.GetValue(Nothing)
        Dim strAppPath As String = System.Web.HttpRuntime.AppDomainAppPath
        fldSystem.SetValue(Nothing, objSystem)
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(root, "scripts", "db-start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Run("bash", Path.Combine(root, "scripts", "db-start.sh"))
        Dim port As String = If(Environment.GetEnvironmentVariable("ORA_PG_PORT"), "55432")
        Environment.SetEnvironmentVariable("PGPASSWORD", "ins")
        Run("psql", "-q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p " & port & " -U ins -d conf -f " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "testdb.sql"))
        DataObjectClass.ConnectionString = ConnString
        Return True
    End Function

    Private Shared Sub Run(ByVal exe As String, ByVal args As String)
        Dim info As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            Dim err As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(exe & " " & args & " failed: " & err)
        End Using
    End Sub
End Class
