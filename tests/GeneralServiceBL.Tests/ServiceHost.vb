Imports System.Configuration
Imports System.Data.OracleClient
Imports System.IO
Imports System.Net
Imports Xunit

' The jobs share the database rows, the GenLogging instance and log4net's GlobalContext.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part for the GeneralService job tests: the database stand-in with testdb.sql
''' (TestDatabase) and log4net configured from this project's App.config, as a host does.
''' </summary>
Public Class ServiceHost
    Private Shared ReadOnly configured As New Lazy(Of Boolean)(AddressOf Configure)

    Private Shared Function Configure() As Boolean
        log4net.Config.XmlConfigurator.Configure()
        Return True
    End Function

    Public Sub New()
        Dim objDb As New TestDatabase()
        Dim ok As Boolean = configured.Value
    End Sub

    ''' <summary>The first row of a query whose values bind as :p0, :p1, ...; Nothing when none.</summary>
    Public Shared Function Row(ByVal sql As String, ByVal ParamArray values() As Object) As DataRow
        Dim dt As DataTable = New DbUtility.DataObjectClass(TestDatabase.ConnString).getSQLDataTable(sql, Params(values))
        Return If(dt Is Nothing OrElse dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    Public Shared Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Dim objDb As New DbUtility.DataObjectClass(TestDatabase.ConnString)
        Assert.Equal(1, objDb.ExecuteSQL(sql, Params(values)))
    End Sub

    Private Shared Function Params(ByVal values() As Object) As IDataParameter()
        Return values.Select(Function(v, i) CType(New OracleParameter("p" & i, v), IDataParameter)).ToArray()
    End Function

    Public Shared Function SignIn(ByVal objService As GeneralService, ByVal strContext As String) As String
        Assert.True(objService.Authenticate("GSBL_TEST", "Secret#1", strContext), objService.AuthenticationError)
        Return objService.AuthenticationToken
    End Function
End Class

''' <summary>
''' The web host with the password service stand-in (scripts/web-start.sh). Test projects run in
''' parallel and tests/PaySlipServices.Tests starts and stops the same host on 127.0.0.1:58080, so
''' each holds the lock .run/web-host.lock while it uses the host. A host already up is used as it
''' is and left running.
''' </summary>
Public Class PasswordServiceHost
    Implements IDisposable
    Private ReadOnly objLock As FileStream
    Private ReadOnly blnStarted As Boolean

    Public Sub New()
        objLock = TestDatabase.HoldLock("web-host.lock")
        ' This checkout's host, when up, is used as it is.
        Dim strUrl As String = ConfigurationManager.AppSettings("ConPwdServiceURL") & "?wsdl"
        If Not (File.Exists(Path.Combine(TestDatabase.Root, ".run", "nginx", "nginx.pid")) AndAlso Answers(strUrl)) Then
            TestDatabase.Run("bash", "scripts/web-start.sh")
            blnStarted = True
        End If
    End Sub

    Private Shared Function Answers(ByVal strUrl As String) As Boolean
        Try
            Using objClient As New WebClient()
                objClient.DownloadString(strUrl)
            End Using
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If blnStarted Then TestDatabase.Run("bash", "scripts/web-stop.sh --host-only")
        Finally
            objLock.Dispose()
        End Try
    End Sub
End Class

<CollectionDefinition("password service")>
Public Class PasswordServiceCollection
    Implements ICollectionFixture(Of PasswordServiceHost)
End Class
