' Writes service, authentication and audit log entries through log4net and sends each one to a
' database appender found by name on the root logger. Each entry point maps its LogType to a level
' label and puts the row's column values into log4net.GlobalContext.Properties. It then points the
' chosen AdoNetAppender at the shared connection string, activates it, logs a text message, and in
' Finally clears the connection string and reactivates the appender. Building the single instance
' resolves the connection string, either from application state or from app settings plus a
' password-service call. Service log rows take their ID from a database sequence; that ID is kept
' in TransactionID and may be stamped onto the caller's message.
Option Explicit On
Imports log4net
Imports log4net.Appender
Imports log4net.Repository.Hierarchy
Imports System.Configuration
Imports DbUtility

''' <summary>
''' One instance is shared by all callers. GlobalContext properties are process-wide, so
''' SaveTransaction and the string-parameter LogServiceTransaction hold objLogLock while they fill
''' those properties and log. That stops another thread from overwriting the values before the row
''' is written.
''' </summary>
Friend Class GenLogging
    ''' <summary>
    ''' Created lazily by Instance. The constructor is private, so Instance is the only way to get
    ''' an object.
    ''' </summary>
    Private Shared _instance As GenLogging
    ''' <summary>
    ''' Guards the sequence draw, the GlobalContext assignments, the log call and the appender reset
    ''' as one unit in SaveTransaction and in the string-parameter LogServiceTransaction.
    ''' </summary>
    Private Shared ReadOnly objLogLock As New Object()
    ''' <summary>
    ''' Set to True by GetConnString once the password-service call has returned.
    ''' </summary>
    Private blnCVConnStringInitiated As Boolean = False
    ''' <summary>
    ''' Logger named after AuthenticationBL. Every level call in this class goes through it, so the
    ''' appenders attached to the root of the hierarchy receive the events.
    ''' </summary>
    Friend log As ILog
    ''' <summary>
    ''' Root of the default log4net repository, used to look up appenders by their configured names.
    ''' </summary>
    Private hier As Hierarchy
    Private strTransactionID As String = ""
    ''' <summary>
    ''' Returns the single GenLogging and builds it on the first call. Building it runs
    ''' CheckInitializeConnection, so the shared connection string is resolved before any logging
    ''' method runs.
    ''' </summary>
    Public Shared Function Instance() As GenLogging
        If _instance Is Nothing Then
            _instance = New GenLogging()
        End If

        Return _instance

    End Function


    Private Sub New()
        ' Runs first so DataObjectClass.ConnectionString is filled before the logger is bound.
        ' Passing Nothing ByRef lets the method fill the shared property without handing a value
        ' back.
        CheckInitializeConnection(Nothing)

        ' If the repository has no appender with a requested name, the later GetAppender calls
        ' return Nothing. The methods then skip the database setup but still send the text event
        ' to the logger.
        log = LogManager.GetLogger(GetType(AuthenticationBL))
        hier = CType(LogManager.GetRepository(), Hierarchy)
    End Sub


    ''' <summary>
    ''' The service transaction log id (INS.SERVICE_TRANLOG_SEQ) of the last row written
    ''' through "AdoNetAppender", or "" before the first.
    ''' </summary>
    Public ReadOnly Property TransactionID() As String
        Get
            Return strTransactionID
        End Get
    End Property
    ''' <summary>
    ''' Builds a one-line trace of a call: items are joined with " / ", and Nothing or empty items
    ''' are shown as words. Example: ("Save", "A", "", Nothing) gives "CALL : Save &gt; PARAM (A /
    ''' Blank / Nothing)". Any exception leaves the result as "".
    ''' </summary>
    Public Function TrackMethodCallParams(ByVal methodName As String, ByVal ParamArray arrParams() As Object) As String
        Dim strMessage As String = ""
        Try
            Dim strParams As String = ""
            If Not IsNothing(arrParams) Then
                Dim p As String
                For Each p In arrParams
                    If IsNothing(p) Then
                        strParams = strParams & "Nothing / "
                    ElseIf p = "" Then
                        strParams = strParams & "Blank / "
                    Else
                        strParams = strParams & p.ToString & " / "
                    End If
                Next
                ' Removes what follows the last item. From "A / Blank / Nothing / ", Trim drops
                ' the final space, Trim("/") drops the slash and Trim drops the space before it,
                ' leaving "A / Blank / Nothing".
                strParams = strParams.Trim.Trim("/").Trim
            End If

            strMessage = "CALL : " & methodName & " > PARAM (" & strParams & ")"
        Catch
        End Try
        Return strMessage
    End Function
    ''' <summary>
    ''' Turns an exception into a user alert through clsConfExHandlingBL and hands it back in
    ''' ExcepMsg. Returns the unformatted message with the prefix "EXCP : " for the log. A non-empty
    ''' MsgId first gets the suffix " - ", so "AUTH_ME30" becomes "AUTH_ME30 - ". When ex is
    ''' Nothing, the result is "" and ExcepMsg is not touched.
    ''' </summary>
    Public Function TrackMethodException(ByVal methodName As String, ByVal ex As Exception, ByRef ExcepMsg As String, Optional ByVal MsgId As String = "") As String
        Dim strMessage As String = ""
        Try
            If Not IsNothing(ex) Then
                Dim objConfEx As New clsConfExHandlingBL
                If (MsgId <> "") Then
                    MsgId = MsgId & " - "
                End If
                ExcepMsg = objConfEx.cfGetAlertMessage("", ex.Message, "", MsgId)
                objConfEx.csSetParamValuesForMessage(ExcepMsg, "")
                strMessage = "EXCP : " & objConfEx.UnFormattedErrorMessage
            End If
        Catch
            ' If the alert lookup throws, the raw exception message is used for both the ByRef
            ' alert and the returned log line.
            ExcepMsg = ex.Message
            strMessage = "EXCP : " & ex.Message
        Finally

        End Try
        Return strMessage
    End Function
    ''' <summary>
    ''' Same flow as TrackMethodException, but it starts from an error text instead of an exception.
    ''' errMsg is replaced in place by the alert text. A Nothing errMsg is first turned into the
    ''' word "Nothing" so the lookup always gets a string. The "ERR  : " prefix is padded to the
    ''' width of "EXCP : ".
    ''' </summary>
    Public Function TrackMethodCallError(ByVal methodName As String, ByVal context As String, ByRef errMsg As String, Optional ByVal ErrMsgId As String = "") As String
        Dim strMessage As String = ""
        Try
            If IsNothing(errMsg) Then
                errMsg = "Nothing"
            End If
            Dim objConfEx As New clsConfExHandlingBL
            If (ErrMsgId <> "") Then
                ErrMsgId = ErrMsgId & " - "
            End If
            errMsg = objConfEx.cfGetAlertMessage("", errMsg, "", ErrMsgId)
            objConfEx.csSetParamValuesForMessage(errMsg, "")
            strMessage = "ERR  : " & objConfEx.UnFormattedErrorMessage
        Catch
            ' On failure errMsg keeps whatever it held when the exception happened. That is
            ' already the alert text if only the later steps threw.
            errMsg = errMsg
            strMessage = "ERR  : " & errMsg
        Finally

        End Try
        Return strMessage
    End Function

    ''' <summary>
    ''' Writes log information through the ADO.NET appender and the logger.
    ''' </summary>
    ''' <param name="objContext">The user information.</param>
    ''' <param name="objHash">The parameter list the method was called with.</param>
    ''' <param name="strLVTrackLog">The detail log (call stack or detail message).</param>
    ''' <param name="MsgId">Code that identifies the exception.</param>
    Private Sub SaveTransaction(ByVal objContext As Context, ByVal objHash As Hashtable, ByVal strLVTrackLog As String, ByVal MsgId As String, ByRef ErrorMessage As String, ByVal strAuditLogTransactionID As String, ByVal LoggingType As LogType)
        Dim strLogType As String = ""
        Dim strLogMessage As String = ""
        Dim strLogParamMessage As String = ""
        Dim strParamDetails As String = ""
        Dim strLogSqlString As String = "", retVal As String = ""
        Dim objDataObjectClass As New DataObjectClass()
        Dim Adapter As AdoNetAppender

        ' Looks up the service-log appender by name. If it is not configured, the GlobalContext
        ' values and the connection step are skipped, but the text event is still logged.
        Adapter = CType(hier.Root.GetAppender("AdoNetAppender"), AdoNetAppender)
        ' The lock covers everything from the sequence draw to the appender reset in Finally, so
        ' one call's strTransactionID and context values cannot be mixed with another call's.
        SyncLock objLogLock
        Try
            ' Maps the level to the text stored in the LogType column. Any value outside the five
            ' known ones is recorded as "Error".
            Select Case LoggingType
                Case LogType.Debug
                    strLogType = "Debug"
                Case LogType.Error
                    strLogType = "Error"
                Case LogType.Fatal
                    strLogType = "Fatal"
                Case LogType.Info
                    strLogType = "Info"
                Case LogType.Warning
                    strLogType = "Warn"
                Case Else
                    strLogType = "Error"
            End Select
            ' Draws the next sequence value for this row. If no row or a DB null comes back, the
            ' ID is "" and that empty string goes into ServiceTranLogId and TransactionID.
            Dim drLog As DataRow = objDataObjectClass.getSQLDataRow("SELECT INS.SERVICE_TRANLOG_SEQ.nextval from dual")
            strTransactionID = If(IsNothing(drLog) OrElse IsDBNull(drLog(0)), "", drLog(0).ToString)
            Dim de As IDictionaryEnumerator
            Dim obj As Object
            ' Builds two forms of the parameters: a multi-line list for the text log, and a
            ' compact form for the HashLog column. Example: a table holding A=1 and B=2 gives
            ' "A:1,B:2"; the order follows the Hashtable's enumeration.
            If objHash IsNot Nothing Then
                strLogParamMessage = "  Parameter Details: "
                de = objHash.GetEnumerator()
                While de.MoveNext
                    obj = de.Current
                    strLogParamMessage = strLogParamMessage & "    Param Name : " & obj.Key & " Value : " & obj.Value & vbCrLf
                    ' A comma goes only between entries, so the first entry has none.
                    If strParamDetails.Length <> 0 Then strParamDetails = strParamDetails & ","
                    strParamDetails = strParamDetails & obj.Key & ":" & obj.Value
                End While
            End If
            ' These are process-wide log4net properties that the logged event picks up by name.
            ' They stay set after this call until the next call overwrites them, which is why the
            ' lock spans assignment through logging.
            If Not IsNothing(Adapter) Then
                log4net.GlobalContext.Properties("ServiceContext") = objContext.SourceType
                log4net.GlobalContext.Properties("ServiceMethod") = objContext.MethodName
                ' ServiceUserID is stored empty here. The user ID appears only in the text message
                ' built below.
                log4net.GlobalContext.Properties("ServiceUserID") = ""
                log4net.GlobalContext.Properties("ServiceTokenID") = objContext.TokenID
                ' The literal "NULL" is how callers mark "no detail". It is stored as a database
                ' null instead of the four-letter text.
                log4net.GlobalContext.Properties("ServiceLogDtls") = IIf(strLVTrackLog <> "NULL", strLVTrackLog, DBNull.Value)
                log4net.GlobalContext.Properties("ServiceTranLogId") = strTransactionID
                log4net.GlobalContext.Properties("AuditLogTransactionID") = strAuditLogTransactionID
                log4net.GlobalContext.Properties("CustomMessage") = ErrorMessage
                log4net.GlobalContext.Properties("MessageId") = MsgId
                log4net.GlobalContext.Properties("LogType") = strLogType
                log4net.GlobalContext.Properties("HashLog") = strParamDetails

                ' Assigning the connection string and calling ActivateOptions makes the appender
                ' use the current shared connection string for the event logged below.
                Adapter.ConnectionString = DataObjectClass.ConnectionString
                Adapter.ActivateOptions()
            End If

            ' The two branches differ in two ways. With a custom message, the Details block is
            ' always included, even when the detail is the text "NULL". Without one, the Details
            ' block is dropped for "NULL", and the Message ID line has one extra leading space.
            If ErrorMessage <> "" Then
                strLogMessage = vbCrLf & "  LogType : " & strLogType & vbCrLf & "  User Id : " & objContext.UserID & vbCrLf & "  Token ID : " & objContext.TokenID & vbCrLf & "  Method Name : " & objContext.MethodName & vbCrLf & "  Source Type : " & objContext.SourceType & vbCrLf & "  AuditLog TransactionID : " & strAuditLogTransactionID & vbCrLf
                strLogMessage = strLogMessage & "  Custom Message :" & ErrorMessage & vbCrLf & "  Message ID : " & MsgId & vbCrLf
                If objHash IsNot Nothing Then strLogMessage = strLogMessage & strLogParamMessage
                strLogMessage = strLogMessage & "  Details : " & vbCrLf & strLVTrackLog & vbCrLf
            Else
                strLogMessage = vbCrLf & "  LogType : " & strLogType & vbCrLf & "  User Id : " & objContext.UserID & vbCrLf & "  Token ID : " & objContext.TokenID & vbCrLf & "  Method Name : " & objContext.MethodName & vbCrLf & "  Source Type : " & objContext.SourceType & vbCrLf & "  AuditLog TransactionID : " & strAuditLogTransactionID & vbCrLf
                strLogMessage = strLogMessage & "  Custom Message :" & ErrorMessage & vbCrLf & "   Message ID : " & MsgId & vbCrLf
                If objHash IsNot Nothing Then strLogMessage = strLogMessage & strLogParamMessage
                If strLVTrackLog <> "NULL" Then strLogMessage = strLogMessage & "  Details : " & vbCrLf & strLVTrackLog & vbCrLf
            End If

            ' Uses the same mapping as the label above, so the stored LogType text and the level
            ' of the logged event agree.
            Select Case LoggingType
                Case LogType.Debug
                    log.Debug(vbCrLf & strLogMessage.ToString)
                Case LogType.Error
                    log.Error(vbCrLf & strLogMessage.ToString)
                Case LogType.Fatal
                    log.Fatal(vbCrLf & strLogMessage.ToString)
                Case LogType.Info
                    log.Info(vbCrLf & strLogMessage.ToString)
                Case LogType.Warning
                    log.Warn(vbCrLf & strLogMessage.ToString)
                Case Else
                    log.Error(vbCrLf & strLogMessage.ToString)
            End Select


            ' Rewrites the caller's message ByRef after it has been logged, keeping only the part
            ' before the first "<#>" and adding the audit ID. Example: "Save failed<#>x" with
            ' audit ID "77" becomes "Save failed. Audit Log Transaction ID - 77.". The logged
            ' CustomMessage keeps the full text.
            If ErrorMessage <> "" Then
                ErrorMessage = Split(ErrorMessage, "<#>")(0) & ". Audit Log Transaction ID - " & strAuditLogTransactionID & "."
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and failure alike. Clearing the connection string and reactivating
            ' leaves the shared appender without a connection between calls, so every writer must
            ' set it again before logging.
            If Not IsNothing(Adapter) Then
                Adapter.ConnectionString = Nothing
                Adapter.ActivateOptions()
                Adapter = Nothing
            End If
            ' Releases the data object used for the sequence query.
            objDataObjectClass.Dispose()
        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes one authentication record through the authentication-log appender. It sets that
    ''' appender's properties, logs a text summary at the requested level and resets the appender in
    ''' Finally. This method does not take objLogLock. The officeCode, Source and
    ''' LoggingType-derived label are not written to any property.
    ''' </summary>
    Public Sub LogTransAuthentication(ByVal LoggedOn As Date, ByVal strIP As String, ByVal strSeqSessionId As String, _
                                   ByVal officeCode As String, ByVal strClientId As String, ByVal Source As String, _
                                   ByVal objContext As Context, ByVal LoggingType As LogType)
        Dim Adapter As AdoNetAppender
        Dim objDataObjectClass As New DataObjectClass()

        Adapter = CType(hier.Root.GetAppender("AdoNetTransAuthenticationLogAppender"), AdoNetAppender)
        Dim strLogMessage As String
        Dim strLogType As String = ""
        strLogMessage = ""
        Try
            Select Case LoggingType
                Case LogType.Debug
                    strLogType = "Debug"
                Case LogType.Error
                    strLogType = "Error"
                Case LogType.Fatal
                    strLogType = "Fatal"
                Case LogType.Info
                    strLogType = "Info"
                Case LogType.Warning
                    strLogType = "Warn"
                Case Else
                    strLogType = "Error"
            End Select

            If Not IsNothing(Adapter) Then
                log4net.GlobalContext.Properties("UserId") = objContext.UserID
                log4net.GlobalContext.Properties("LOGGEDON") = LoggedOn
                ' OfficeCode is written as the constant 0, and the text summary below also prints
                ' 0.
                log4net.GlobalContext.Properties("OfficeCode") = 0
                log4net.GlobalContext.Properties("SessionId") = strSeqSessionId
                log4net.GlobalContext.Properties("Ip") = strIP
                log4net.GlobalContext.Properties("ClientIP") = strClientId
                log4net.GlobalContext.Properties("Source") = objContext.SourceType
                log4net.GlobalContext.Properties("TokenId") = objContext.TokenID
                ' Uses this class's ConnectionString property. During a web request, reading it
                ' also refreshes DataObjectClass.ConnectionString from application state.
                Adapter.ConnectionString = ConnectionString
                Adapter.ActivateOptions()
            End If

            strLogMessage = "USERID : " & objContext.UserID & vbCrLf & "LOGGEDON : " & LoggedOn & vbCrLf & "OFFICE_CODE : 0" & vbCrLf & "SESSIONID : " & strSeqSessionId & vbCrLf & "IP : " & strIP & vbCrLf & "Client_IP : " & strClientId & vbCrLf & "SOURCE : " & objContext.SourceType & vbCrLf & "TOKENID : " & objContext.TokenID & vbCrLf

            Select Case LoggingType
                Case LogType.Debug
                    log.Debug(vbCrLf & strLogMessage)
                Case LogType.Error
                    log.Error(vbCrLf & strLogMessage)
                Case LogType.Fatal
                    log.Fatal(vbCrLf & strLogMessage)
                Case LogType.Info
                    log.Info(vbCrLf & strLogMessage)
                Case LogType.Warning
                    log.Warn(vbCrLf & strLogMessage)
                Case Else
                    log.Error(vbCrLf & strLogMessage)
            End Select
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(Adapter) Then
                Adapter.ConnectionString = Nothing
                Adapter.ActivateOptions()
                Adapter = Nothing
            End If
            objDataObjectClass.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Records a service call from plain strings. It draws a sequence ID, stores it in
    ''' TransactionID, fills the service-log properties with empty message fields, and logs at Info
    ''' or Error depending on the method name and on tracking. Runs under objLogLock. Failures are
    ''' logged through TrackMethodException and not rethrown.
    ''' </summary>
    Public Sub LogServiceTransaction(ByVal Context As String, ByVal Method As String, ByVal UserId As String, _
                                     ByVal TokenId As String, ByVal SkipTracking As String, _
                                     ByVal ConnString As String, _
                                     ByVal AuthenticationTrack As String, ByVal AuthenticationError As String, _
                                     ByVal LoggingType As LogType)
        ' Inserts record into trace_audit_log_Service table.
        Dim objDataObjectClass As New DataObjectClass(ConnString)
        Dim Adapter As AdoNetAppender

        Adapter = CType(hier.Root.GetAppender("AdoNetAppender"), AdoNetAppender)

        Dim sqlString As String = ""
        Dim strLogType As String = ""

        SyncLock objLogLock
        Try
            ' Nothing is logged and no sequence value is drawn unless both Method and TokenId are
            ' non-null.
            If Not IsNothing(Method) And Not IsNothing(TokenId) Then
                Dim strTrack As String = "NULL"
                Dim drLog As DataRow
                Dim blnSkipTrack As Boolean = False

                ' SkipTracking goes through CType to Boolean, so it has to be "True", "False" or
                ' numeric text; other text throws and lands in the Catch below. When tracking is
                ' on, the detail is cut to its first 4000 characters.
                If (Not CType(SkipTracking, Boolean)) Then
                    strTrack = AuthenticationTrack.ToString
                    If strTrack.Length > 4000 Then strTrack = strTrack.Substring(0, 4000)
                End If

                sqlString = ""
                sqlString = "SELECT INS.SERVICE_TRANLOG_SEQ.nextval from dual"
                drLog = objDataObjectClass.getSQLDataRow(sqlString.ToString)
                Dim strTranLogId As String = ""
                ' Checks drLog(0) for both DBNull and Nothing. In either case strTranLogId stays
                ' "" and that empty ID is stored and logged.
                If (Not IsNothing(drLog) AndAlso Not IsDBNull(drLog(0)) AndAlso Not IsNothing(drLog(0))) Then
                    strTranLogId = drLog(0).ToString
                End If
                strTransactionID = strTranLogId
                AuthenticationError = Split(AuthenticationError, "<#>")(0) & ".  Transaction Log ID - " & strTranLogId & ".<#>"

                sqlString = ""
                Select Case LoggingType
                    Case LogType.Debug
                        strLogType = "Debug"
                    Case LogType.Error
                        strLogType = "Error"
                    Case LogType.Fatal
                        strLogType = "Fatal"
                    Case LogType.Info
                        strLogType = "Info"
                    Case LogType.Warning
                        strLogType = "Warn"
                    Case Else
                        strLogType = "Error"
                End Select
                ' The message, message ID, audit ID and HashLog properties are blanked so that
                ' values left by an earlier SaveTransaction are not carried into this row.
                If Not IsNothing(Adapter) Then
                    log4net.GlobalContext.Properties("ServiceContext") = Context
                    log4net.GlobalContext.Properties("ServiceMethod") = Method
                    log4net.GlobalContext.Properties("ServiceUserID") = UserId
                    log4net.GlobalContext.Properties("ServiceTokenID") = TokenId
                    log4net.GlobalContext.Properties("ServiceLogDtls") = strTrack
                    log4net.GlobalContext.Properties("ServiceTranLogId") = strTranLogId
                    log4net.GlobalContext.Properties("CustomMessage") = ""
                    log4net.GlobalContext.Properties("MessageId") = ""
                    log4net.GlobalContext.Properties("AuditLogTransactionID") = ""
                    log4net.GlobalContext.Properties("LogType") = strLogType
                    log4net.GlobalContext.Properties("HashLog") = ""

                    ' The appender takes the shared DataObjectClass.ConnectionString. ConnString
                    ' only feeds the sequence query above.
                    Adapter.ConnectionString = DataObjectClass.ConnectionString
                    Adapter.ActivateOptions()
                End If

                ' Authenticate calls are always logged at Info. Other methods log at Error when
                ' tracking produced detail text, and at Info otherwise. Here LoggingType only sets
                ' the LogType column, not the level of the event.
                If Method = "Authenticate" Then
                    log.Info(vbCrLf & "  Transaction Log ID : " & strTranLogId & vbCrLf & "  User Id : " & UserId & vbCrLf & "  Token ID : " & TokenId & vbCrLf & "  Method Name : " & Method & vbCrLf & "  Source Type : " & Context & vbCrLf & "  Details : " & strTrack & vbCrLf)
                Else
                    'Insert into Log.
                    If strTrack <> "NULL" Then
                        log.Error(vbCrLf & "  Transaction Log ID : " & strTranLogId & vbCrLf & "  User Id : " & UserId & vbCrLf & "  Token ID : " & TokenId & vbCrLf & "  Method Name : " & Method & vbCrLf & "  Source Type : " & Context & vbCrLf & "  Details : " & strTrack & vbCrLf)
                    Else
                        log.Info(vbCrLf & "  Transaction Log ID : " & strTranLogId & vbCrLf & "  User Id : " & UserId & vbCrLf & "  Token ID : " & TokenId & vbCrLf & "  Method Name : " & Method & vbCrLf & "  Source Type : " & Context & vbCrLf)
                    End If
                End If
            End If

        Catch ex As Exception
            Dim strExcepMsg As String = ""
            ' Any failure is written to the log with the code AUTH_ME30 and is not rethrown.
            log.Error(TrackMethodException("LogServiceTransaction", ex, strExcepMsg, "AUTH_ME30"))
        Finally
            objDataObjectClass.Dispose()

            If Not IsNothing(Adapter) Then
                Adapter.ConnectionString = Nothing
                Adapter.ActivateOptions()
                Adapter = Nothing
            End If

        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Insert Audit log main.
    ''' </summary>
    Friend Function TransAuditLogMain(ByVal SessionId As String, ByVal TransactionID As String, ByVal TransDate As String, ByVal TransType As String, _
                                       ByVal UserId As String, ByVal WorkflowGUID As String, ByVal ReferenceNumber As String, _
                                       ByVal Status As String, ByVal GCModule As String, ByVal NodeIndex As String, _
                                       ByVal TransName As String, ByVal ContextSourceType As String, ByVal UserRole As String, _
                                       ByVal LoggingType As LogType) As Boolean

        ' Writes one audit header row through the audit-main appender using the same steps as the
        ' other writers: set properties, activate, log, reset. This method does not take
        ' objLogLock.
        Dim Adapter As AdoNetAppender

        Adapter = CType(hier.Root.GetAppender("AdoNetTransAuditLogMainAppender"), AdoNetAppender)
        Dim strLogType As String
        Dim strLogMessage As String = ""
        Try
            Select Case LoggingType
                Case LogType.Debug
                    strLogType = "Debug"
                Case LogType.Error
                    strLogType = "Error"
                Case LogType.Fatal
                    strLogType = "Fatal"
                Case LogType.Info
                    strLogType = "Info"
                Case LogType.Warning
                    strLogType = "Warn"
                Case Else
                    strLogType = "Error"
            End Select

            If Not IsNothing(Adapter) Then
                ' A Nothing session ID or transaction ID is stored as the number 0, and Nothing
                ' text arguments become "". Status and GCModule are passed through as given.
                log4net.GlobalContext.Properties("SessionId") = IIf(IsNothing(SessionId), 0, SessionId)
                log4net.GlobalContext.Properties("TransactionId") = IIf(IsNothing(TransactionID), 0, TransactionID)
                log4net.GlobalContext.Properties("TxtTransType") = IIf(IsNothing(TransType), "", TransType)
                log4net.GlobalContext.Properties("UserId") = IIf(IsNothing(UserId), "", UserId)
                ' NumTransType is always 0. TransDate has no property and appears only in the text
                ' message below.
                log4net.GlobalContext.Properties("NumTransType") = 0
                log4net.GlobalContext.Properties("WorkFlowGUId") = IIf(IsNothing(WorkflowGUID), "", WorkflowGUID)
                log4net.GlobalContext.Properties("ReferenceNo") = IIf(IsNothing(ReferenceNumber), "", ReferenceNumber)
                log4net.GlobalContext.Properties("Status") = Status
                log4net.GlobalContext.Properties("Module") = GCModule
                log4net.GlobalContext.Properties("NodeIndx") = IIf(IsNothing(NodeIndex), "", NodeIndex)
                log4net.GlobalContext.Properties("TransName") = IIf(IsNothing(TransName), "", TransName)
                log4net.GlobalContext.Properties("ContextSourceType") = IIf(IsNothing(ContextSourceType), "", ContextSourceType)
                log4net.GlobalContext.Properties("UserRole") = IIf(IsNothing(UserRole), "", UserRole)

                Adapter.ConnectionString = DataObjectClass.ConnectionString
                Adapter.ActivateOptions()
            End If

            strLogMessage = vbCrLf & "  Audit TransactionId: " & TransactionID & vbCrLf & "  Session Id: " & SessionId & vbCrLf & "  User Id: " & UserId & vbCrLf & "  Status: " & Status & vbCrLf & "  Context Source Type: " & ContextSourceType & vbCrLf & "  Transaction Date: " & TransDate & vbCrLf & "  Transaction Type: " & TransType & vbCrLf

            Select Case LoggingType
                Case LogType.Debug
                    log.Debug(vbCrLf & strLogMessage)
                Case LogType.Error
                    log.Error(vbCrLf & strLogMessage)
                Case LogType.Fatal
                    log.Fatal(vbCrLf & strLogMessage)
                Case LogType.Info
                    log.Info(vbCrLf & strLogMessage)
                Case LogType.Warning
                    log.Warn(vbCrLf & strLogMessage)
                Case Else
                    log.Error(vbCrLf & strLogMessage)
            End Select
            ' Returns True after logging. Failures propagate as exceptions once Finally has reset
            ' the appender.
            Return True
        Catch ex As Exception
            TransAuditLogMain = False
            Throw ex
        Finally
            If Not IsNothing(Adapter) Then
                Adapter.ConnectionString = Nothing
                Adapter.ActivateOptions()
                Adapter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Insert Audit log details.
    ''' </summary>
    Friend Function TransAuditLogDetailsUW(ByVal TransactionID As String, ByVal ProductIndx As String, _
                                          ByVal ProductCode As String, ByVal MODOperation As String, _
                                          ByVal BlockId As String, ByVal SectionId As String, _
                                          ByVal LoggingType As LogType) As Boolean

        ' Writes one audit detail row with the same set, activate, log and reset steps as
        ' TransAuditLogMain. Any Nothing argument is stored as "".
        Dim Adapter As AdoNetAppender

        Adapter = CType(hier.Root.GetAppender("AdoNetTransAuditLogDetailsUWAppender"), AdoNetAppender)
        Dim strLogType As String
        Dim strLogMessage As String = ""
        Try
            Select Case LoggingType
                Case LogType.Debug
                    strLogType = "Debug"
                Case LogType.Error
                    strLogType = "Error"
                Case LogType.Fatal
                    strLogType = "Fatal"
                Case LogType.Info
                    strLogType = "Info"
                Case LogType.Warning
                    strLogType = "Warn"
                Case Else
                    strLogType = "Error"
            End Select

            If Not IsNothing(Adapter) Then
                log4net.GlobalContext.Properties("TransactionID") = IIf(IsNothing(TransactionID), "", TransactionID)
                log4net.GlobalContext.Properties("ProductIndx") = IIf(IsNothing(ProductIndx), "", ProductIndx)
                log4net.GlobalContext.Properties("ProductCode") = IIf(IsNothing(ProductCode), "", ProductCode)
                log4net.GlobalContext.Properties("MODOperation") = IIf(IsNothing(MODOperation), "", MODOperation)
                log4net.GlobalContext.Properties("BlockId") = IIf(IsNothing(BlockId), "", BlockId)
                log4net.GlobalContext.Properties("SectionId") = IIf(IsNothing(SectionId), "", SectionId)
                Adapter.ConnectionString = DataObjectClass.ConnectionString
                Adapter.ActivateOptions()
            End If

            ' Only the transaction ID, product code and operation go into the text message.
            ' ProductIndx, BlockId and SectionId reach only the database columns.
            strLogMessage = vbCrLf & "  Audit TransactionId: " & TransactionID & vbCrLf & "  Product Code: " & ProductCode & vbCrLf & " Mode of Operation: " & MODOperation & vbCrLf & vbCrLf

            Select Case LoggingType
                Case LogType.Debug
                    log.Debug(vbCrLf & strLogMessage)
                Case LogType.Error
                    log.Error(vbCrLf & strLogMessage)
                Case LogType.Fatal
                    log.Fatal(vbCrLf & strLogMessage)
                Case LogType.Info
                    log.Info(vbCrLf & strLogMessage)
                Case LogType.Warning
                    log.Warn(vbCrLf & strLogMessage)
                Case Else
                    log.Error(vbCrLf & strLogMessage)
            End Select
            Return True
        Catch ex As Exception
            TransAuditLogDetailsUW = False
            Throw ex
        Finally
            If Not IsNothing(Adapter) Then
                Adapter.ConnectionString = Nothing
                Adapter.ActivateOptions()
                Adapter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Short entry point for callers holding a call stack and an error text. It forwards to
    ''' SaveTransaction at Error level, with message ID "0" and an empty audit ID, and returns the
    ''' error text as SaveTransaction rewrote it. Example: "Bad&lt;#&gt;x" comes back as "Bad. Audit
    ''' Log Transaction ID - .". Any failure returns the exception message instead.
    ''' </summary>
    Public Function LogServiceTransaction(ByVal objContext As Context, ByVal SkipTracking As String, _
                                         ByVal strCallStack As String, ByVal strResultError As String) As String
        'Inserts record into trace_audit_log_Service table.
        Dim strMessage As String = ""

        Try

            ' When the method name or the token is Nothing, nothing is logged and "" is returned
            ' instead of strResultError.
            If Not IsNothing(objContext.MethodName) And Not IsNothing(objContext.TokenID) Then
                Dim strTrack As String = "NULL"
                Dim blnSkipTrack As Boolean = False

                ' Only the exact texts "0" or "False" turn tracking on. Any other value leaves the
                ' detail as "NULL", which SaveTransaction stores as a database null.
                If SkipTracking = "0" OrElse SkipTracking = "False" Then
                    strTrack = strCallStack
                End If

                strMessage = strResultError

                SaveTransaction(objContext, Nothing, strTrack, "0", strMessage, "", LogType.Error)
            End If
        Catch ex As Exception
            strMessage = ex.Message
        End Try

        Return strMessage
    End Function
    ''' <summary>
    ''' Full entry point. It picks the detail text, calls SaveTransaction, and always returns a
    ''' LogTransactionResult holding TransactionID, the message and a success flag.
    ''' </summary>
    Public Function LogServiceTransaction(ByVal objContext As Context, ByVal objHash As Hashtable, ByVal CustomMessage As String, ByVal ExcepObj As Exception, ByVal MsgId As String, ByVal AuditLogTransactionID As String, ByVal DetailMessage As String, ByVal LoggingType As LogType) As LogTransactionResult
        Dim blnStatus As Boolean = False
        Dim strCallStack As String = "NULL"
        Try
            If ExcepObj IsNot Nothing Then
                strCallStack = ExcepObj.ToString
            ElseIf IsNothing(DetailMessage) Then
                strCallStack = ""
            Else
                strCallStack = DetailMessage
            End If

            ' CustomMessage is passed ByRef, so on success the result carries the rewritten text
            ' ending in the audit ID. On failure it carries the exception message and a False
            ' flag.
            SaveTransaction(objContext, objHash, strCallStack, MsgId, CustomMessage, AuditLogTransactionID, LoggingType)
            blnStatus = True
        Catch ex As Exception
            CustomMessage = ex.Message
        Finally
            ' Built in Finally, so a result is returned whether or not SaveTransaction threw. If
            ' the failure came before the sequence draw, TransactionID still holds the value from
            ' an earlier call.
            LogServiceTransaction = New LogTransactionResult(TransactionID, CustomMessage, blnStatus)
        End Try
    End Function


    ''' <summary>
    ''' Makes sure the shared connection string exists. If the ConnectionString property already has
    ''' a value, it is copied into ConnString when that is empty. Otherwise a string is built by
    ''' GetConnString and stored through the property. Exceptions are swallowed, which leaves the
    ''' string unset.
    ''' </summary>
    Private Sub CheckInitializeConnection(ByRef ConnString As String)
        Try

            ' During a web request, this read also copies the application-state value into
            ' DataObjectClass.ConnectionString.
            If Not IsNothing(ConnectionString) AndAlso ConnectionString <> "" Then
                'Connection string initiated.
                If IsNothing(ConnString) OrElse ConnString = "" Then ConnString = ConnectionString
            Else
                'This check is to handle logging functionality in service methods without instantating GC/UW objects.

                Dim tmpStr As String = GetConnString(ConfigurationManager.AppSettings.Get("con"))
                ' An empty result means the build failed, so nothing is stored and the property
                ' keeps its previous value.
                If Not IsNothing(tmpStr) AndAlso tmpStr <> "" Then
                    ConnString = tmpStr
                    ConnectionString = tmpStr
                End If
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds a connection string with user ID, password, data source and max pool size. Two key
    ''' settings and a service URL are read, and each is checked by TrackConfigDependency. The
    ''' password is whatever the service's DecryptPasswordOnly call returns for the two keys.
    ''' Returns "" on any failure.
    ''' </summary>
    Private Function GetConnString(ByVal ConfigConnString As String) As String
        Dim strConnectionString As String = ""
        Dim strConPassword As String = ""
        Dim strkey1 As String = ""
        Dim strkey2 As String = ""
        Dim strMaxpool As String = "100"
        Dim strDecryptedString As String = ""
        Try
            strkey1 = ConfigurationManager.AppSettings.Get("Secretkey1")
            ' TrackConfigDependency only records a problem and does not stop this method, so a
            ' missing key still reaches the service call.
            TrackConfigDependency("GetEncryptedPassword", "Secretkey1", strkey1)
            strkey2 = ConfigurationManager.AppSettings.Get("Secretkey2")
            TrackConfigDependency("GetEncryptedPassword", "Secretkey2", strkey2)

            Dim strServiceURL As String = ConfigurationManager.AppSettings.Get("ConPwdServiceURL")
            TrackConfigDependency("GetEncryptedPassword", "ConPwdServiceURL", strServiceURL)

            Dim objConStringService As New Service1
            objConStringService.Url = strServiceURL
            strDecryptedString = objConStringService.DecryptPasswordOnly(strkey1, strkey2)

            blnCVConnStringInitiated = True
            ' When "maxpool" is absent, AppSettings.Get returns Nothing, and Nothing compares
            ' equal to "" in VB. The default of 100 therefore applies both when the setting is
            ' missing and when it is empty.
            strMaxpool = IIf(ConfigurationManager.AppSettings.Get("maxpool") = "", strMaxpool, ConfigurationManager.AppSettings.Get("maxpool"))
            strConnectionString = "User ID=ins;Password=" & strDecryptedString & ";Data Source=conf;max pool size=" & strMaxpool
            Return strConnectionString
        Catch ex As Exception

        Finally

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Checks one configuration value according to its key. When the value is missing, blank or
    ''' malformed, it inserts a row into the service transaction log holding the method name and a
    ''' fixed message. Unknown keys and valid values write nothing. Any error, including a failed
    ''' insert, is swallowed.
    ''' </summary>
    Private Sub TrackConfigDependency(ByVal methodName As String, ByVal configKey As String, ByVal value As String)
        Dim objClsDataObjectClass As New DataObjectClass()
        Try
            Dim strMsg As String = Nothing, strSQLString As String = "", intResult As Integer

            Select Case configKey
                Case "ConPwdServiceURL"
                    If IsNothing(value) Then
                        strMsg = "web.config ConPwdServiceURL key undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config ConPwdServiceURL value missing!"
                    End If
                Case "BatchSecretKey1"
                    If IsNothing(value) Then
                        strMsg = "web.config BatchSecretKey1 key undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config BatchSecretKey1 value missing!"
                    ElseIf value.Length <> 8 Then
                        strMsg = "web.config BatchSecretKey1 length invalid!"
                    End If
                Case "Secretkey1"
                    If IsNothing(value) Then
                        strMsg = "web.config Secretkey1 key is undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config Secretkey1 value is missing!"
                    End If
                Case "Secretkey2"
                    If IsNothing(value) Then
                        strMsg = "web.config Secretkey2 key is undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config Secretkey2 value is missing!"
                    End If
                Case "Secretfilepath"
                    If IsNothing(value) Then
                        strMsg = "web.config Secretfilepath key is undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config Secretfilepath value is missing!"
                    End If
                ' The value must be numeric and not negative. For example, "abc" gives the
                ' non-numeric message, "-5" gives the less-than-0 message, and "30" passes.
                Case "LoggedUserTimeOut"
                    If IsNothing(value) Then
                        strMsg = "web.config LoggedUserTimeOut key is undefined!"
                    ElseIf value.Trim = "" Then
                        strMsg = "web.config LoggedUserTimeOut value is missing!"
                    ElseIf Not IsNumeric(value) Then
                        strMsg = "web.config LoggedUserTimeOut value invalid (non-numeric)!"
                    ElseIf CDbl(value) < 0 Then
                        strMsg = "web.config LoggedUserTimeOut value invalid (less than 0)!"
                    End If
            End Select

            ' Nothing compares equal to "" in VB, so a message that was never set fails the second
            ' test. Only a key that produced a message causes the insert.
            If Not IsNothing(strMsg) And strMsg <> "" Then
                strSQLString = "INSERT INTO INS.SERVICE_TRANSACTION_LOG(ServiceContext,ServiceMethod,ServiceUserID,ServiceTokenID,ServiceLogDtls) VALUES('NA','" & methodName & "','NA','NA','" & strMsg & "')"

                'Insert record in db.
                intResult = objClsDataObjectClass.ExecuteSQL(strSQLString)
            End If
        Catch ex As Exception
            'Do nothing.
        Finally
            ' Disposed whether or not the insert ran.
            objClsDataObjectClass.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' During a web request, the value lives in application state under "con", and every read also
    ''' copies it into DataObjectClass.ConnectionString. Outside a request, DataObjectClass's shared
    ''' value is the only store. The setter writes to both stores when a request is active.
    ''' </summary>
    Private Property ConnectionString() As String
        Get
            If Not IsNothing(Web.HttpContext.Current) Then
                'Get value from the application state.
                DataObjectClass.ConnectionString = Web.HttpContext.Current.Application.Item("con")
                Return Web.HttpContext.Current.Application.Item("con")
            Else
                'Get value that has already been initiated for test cases.
                Return DataObjectClass.ConnectionString

            End If
        End Get
        Set(ByVal value As String)
            If Not IsNothing(Web.HttpContext.Current) Then
                Web.HttpContext.Current.Application.Set("con", value)
            End If
            ' Updated even without a request context, so code that runs outside a web request
            ' still sees the value through DataObjectClass.
            DataObjectClass.ConnectionString = value
        End Set
    End Property

End Class
