Imports log4net
Imports log4net.Appender
Imports log4net.Repository.Hierarchy

Namespace Global.LoggingUtility
    ''' <summary>
    ''' SaveTransaction logs Debug and Info at their own levels, and every other value, Error
    ''' included, at error level.
    ''' </summary>
    Public Enum LogType
        Debug = 1
        [Error] = 2
        Info = 3
    End Enum

    ''' <summary>
    ''' Who and what a log entry is about: the source type, user, token and method.
    ''' </summary>
    Public Class Context
        Public ReadOnly SourceType As String
        Public ReadOnly UserID As String
        Public ReadOnly TokenID As String
        Public ReadOnly MethodName As String

        Sub New(ByVal SourceType As String, ByVal UserID As String, ByVal TokenID As String, ByVal MethodName As String)
            Me.SourceType = SourceType
            Me.UserID = UserID
            Me.TokenID = TokenID
            Me.MethodName = MethodName
        End Sub
    End Class

    ''' <summary>
    ''' Writes a log entry through log4net: the "AdoNetAppender" row takes its columns from
    ''' GlobalContext properties, and the readable text goes to the logger at the entry's level.
    ''' </summary>
    Public Class LoggingBL
        Private ReadOnly log As ILog = LogManager.GetLogger(GetType(LoggingBL))

        ''' <summary>
        ''' objContext must not be Nothing, because its fields are read for the text message in
        ''' every case. A strDetail of "NULL" means there is no detail: the column gets DBNull and
        ''' the text leaves out the Details section.
        ''' </summary>
        Public Sub SaveTransaction(ByVal objContext As Context, ByVal objHash As Hashtable, ByVal strDetail As String, ByVal MsgId As String, ByVal CustomMessage As String, ByVal strTransactionID As String, ByVal LoggingType As LogType)
            Dim strParamLines As String = "", strParamDetails As String = ""
            If objHash IsNot Nothing Then
                ' Each entry adds an indented readable line and a key:value pair. For example,
                ' entries a=1 and b=2 give "a:1,b:2", in the Hashtable's own enumeration order.
                For Each de As DictionaryEntry In objHash
                    strParamLines &= "    Param Name : " & CStr(de.Key) & " Value : " & CStr(de.Value) & vbCrLf
                    If strParamDetails.Length <> 0 Then strParamDetails &= ","
                    strParamDetails &= CStr(de.Key) & ":" & CStr(de.Value)
                Next
            End If
            ' The appender is looked up by name on the root logger. When it is absent, no context
            ' properties are set and only the text message below is logged.
            Dim Adapter As AdoNetAppender = CType(CType(LogManager.GetRepository(), Hierarchy).Root.GetAppender("AdoNetAppender"), AdoNetAppender)
            If Adapter IsNot Nothing Then
                ' These GlobalContext properties are set before the log call below, so the
                ' appender's column layouts can read them when the event is written. They stay set
                ' for later log events too.
                log4net.GlobalContext.Properties("ServiceContext") = objContext.SourceType
                log4net.GlobalContext.Properties("ServiceMethod") = objContext.MethodName
                log4net.GlobalContext.Properties("ServiceUserID") = objContext.UserID
                log4net.GlobalContext.Properties("ServiceTokenID") = objContext.TokenID
                log4net.GlobalContext.Properties("ServiceLogDtls") = IIf(strDetail <> "NULL", strDetail, DBNull.Value)
                log4net.GlobalContext.Properties("AuditLogTransactionID") = strTransactionID
                log4net.GlobalContext.Properties("CustomMessage") = CustomMessage
                log4net.GlobalContext.Properties("MessageId") = MsgId
                log4net.GlobalContext.Properties("LogType") = LoggingType.ToString()
                log4net.GlobalContext.Properties("HashLog") = strParamDetails
                ' The connection string comes from DbUtility.DataObjectClass, and ActivateOptions
                ' applies it on every call.
                Adapter.ConnectionString = DbUtility.DataObjectClass.ConnectionString
                Adapter.ActivateOptions()
            End If
            ' The text message repeats the context fields one per line, each indented by two
            ' spaces, so it reads on its own without the database row.
            Dim strLogMessage As String = vbCrLf & "  LogType : " & LoggingType.ToString() & vbCrLf & "  User Id : " & objContext.UserID & vbCrLf & "  Token ID : " & objContext.TokenID & vbCrLf & "  Method Name : " & objContext.MethodName & vbCrLf & "  Source Type : " & objContext.SourceType & vbCrLf & "  AuditLog TransactionID : " & strTransactionID & vbCrLf & "  Custom Message :" & CustomMessage & vbCrLf & "  Message ID : " & MsgId & vbCrLf
            If objHash IsNot Nothing Then strLogMessage &= "  Parameter Details: " & strParamLines
            If strDetail <> "NULL" Then strLogMessage &= "  Details : " & vbCrLf & strDetail & vbCrLf
            Select Case LoggingType
                Case LogType.Debug
                    log.Debug(strLogMessage)
                Case LogType.Info
                    log.Info(strLogMessage)
                Case Else
                    log.Error(strLogMessage)
            End Select
        End Sub
    End Class
End Namespace
