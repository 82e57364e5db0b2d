' Wraps Oracle data access for the application: stored-procedure and SQL-text calls through
' System.Data.OracleClient, plus late-bound calls through a pooled database object taken from the
' web Application state. Each ADO.NET method opens and closes its own connection unless
' BeginTransaction() has switched on transaction mode. In that mode the first data call starts a
' ReadCommitted transaction on the shared objCon, later calls join it, and CommitTransaction or
' RollBackTransaction ends it and closes everything. A lock on an id can be taken inside that
' transaction through database functions and is released at commit or rollback. Most failures come
' back as a Nothing or zero result plus the ErrorMessage property, while a failed lock release at
' commit or rollback raises an exception; objCon, objTrans and the flags are shared by every call
' on one instance.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports LoggingUtility
Imports System.Configuration

Public Class DataObjectClass
    Implements IDisposable
    Private strCon As String
    ''' <summary>
    ''' In transaction mode this connection stays open across calls; otherwise each data method
    ''' creates it, uses it and sets it back to Nothing in its Finally block.
    ''' </summary>
    Private objCon As OracleConnection
    ''' <summary>
    ''' Begun by the first data call after BeginTransaction() and ended by CommitTransaction or
    ''' RollBackTransaction.
    ''' </summary>
    Private objTrans As OracleTransaction
    Private strErrorMessage As String = ""
    Private intRowsAffected As Integer = 0
    ''' <summary>
    ''' True between BeginTransaction() or BeginInProcTransaction() and the matching commit or
    ''' rollback; every data method checks it to choose between a private connection and the shared
    ''' one.
    ''' </summary>
    Private blnIsTransactionRequired As Boolean = False
    ''' <summary>
    ''' Set once objTrans has been begun on objCon, so later calls in the same transaction reuse it
    ''' instead of starting another.
    ''' </summary>
    Private blnIsTransactionAlreadyOn As Boolean = False
    Private blnIsConnectionRequired As Boolean = False
    ''' <summary>
    ''' Late-bound pooled database object from Application("OraSession"), used by the in-proc
    ''' methods and released by them when no transaction is active.
    ''' </summary>
    Public objOraDB As Object
    ''' <summary>
    ''' Shared by all instances, so once read from configuration the unlock duration is reused by
    ''' every later lock call in the process.
    ''' </summary>
    Private Shared decCVAutoUnlockDuration As Integer = 0
    ''' <summary>
    ''' Sequence id returned by the lock function and passed back to the unlock function.
    ''' </summary>
    Private decCVConcurrentSeqId As Decimal
    Private boolCVIsAvalabilityChecked As Boolean = False
    ''' <summary>
    ''' True only after a successful lock call; CommitTransaction and RollBackTransaction release
    ''' the lock only while this is set.
    ''' </summary>
    Private boolCVIsTransactionLocked As Boolean = False
    Private strCVQuery As String
    ''' <summary>
    ''' Passed as literal text to the lock and unlock database functions.
    ''' </summary>
    Private Const key1 As String = "<KEY1>"
    Private Const key2 As String = "<KEY2>"
    ''' <summary>
    ''' Id of the current lock, reused by CommitTransaction and RollBackTransaction to release it
    ''' and quoted in their lock-conflict message.
    ''' </summary>
    Private lock_id As String
    ''' <summary>
    ''' Passed to the logger by GetLogging; a call with boolHashTableReq False sets it to Nothing
    ''' for the rest of the instance's life.
    ''' </summary>
    Public objCVHash As New Hashtable
    Private strCVMessageID As String = ""
    Private strCVUserID As String = ""
    Public strCVAuthenticateId As String = ""
    Private strTransactionID As String = ""
    Private strCVContextSourceType As String = "Online"
    Private objLoggingUtility As New LoggingBL
    Private loggingType As LogType
    ''' <summary>
    ''' Used by the parameterless constructor when there is no HttpContext, so set it before
    ''' constructing this class outside a web request.
    ''' </summary>
    Public Shared ConnectionString As String

    ''' <summary>
    ''' This subroutine is an overridden method of IDisposable.Dispose. It calls a
    ''' private function that takes a boolean as a paramater.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' This subroutine is called from the Dispose method of IDisposable.
    ''' </summary>
    ''' <param name="disposing">True when called from Dispose</param>
    Private Sub Dispose(ByVal disposing As Boolean)
    End Sub

#Region " Transaction And Lock Methods "
#Region " Declarations "
    Private Property Concurrent_Seq_Id() As Decimal
        Get
            Return decCVConcurrentSeqId
        End Get
        Set(ByVal value As Decimal)
            decCVConcurrentSeqId = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer: a value set here goes through CInt, which rounds half to even, so 2.5
    ''' becomes 2 and 3.7 becomes 4.
    ''' </summary>
    Private Shared Property Auto_Unlock_Duration() As Decimal
        Get
            Return decCVAutoUnlockDuration
        End Get
        Set(ByVal value As Decimal)
            decCVAutoUnlockDuration = CInt(value)
        End Set
    End Property
    Private Property LockingID() As String
        Get
            Return lock_id
        End Get
        Set(ByVal Value As String)
            lock_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Set only by methods that call ExecuteNonQuery (getProcArrayList, ExecuteSQL,
    ''' GetDataTableFromSQLCursor); the other data methods, except the two WithParam methods, reset
    ''' it to 0.
    ''' </summary>
    Public ReadOnly Property RowsAffected() As Integer
        Get
            Return intRowsAffected
        End Get
    End Property
    ''' <summary>
    ''' Cleared at the start of most data methods and filled with "Message :" plus the exception
    ''' text when one fails, so read it right after the call whose result you are checking.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMessage
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Inside a web request the connection string comes from Application("con"); outside one it is
    ''' the shared ConnectionString.
    ''' </summary>
    Public Sub New()
        If IsNothing(System.Web.HttpContext.Current) Then
            strCon = ConnectionString
        Else
            strCon = CStr(System.Web.HttpContext.Current.Application("con"))
        End If
    End Sub

    ''' <summary>
    ''' Every connection this instance opens uses the given string.
    ''' </summary>
    Public Sub New(ByVal strPVCon As String)
        strCon = strPVCon
    End Sub

    ''' <summary>
    ''' MessageID, UserID, AuthenticateID and TransactionID feed GetLogging, which fills the last
    ''' three from the session when they are empty.
    ''' </summary>
    Public Property MessageID() As String
        Get
            Return strCVMessageID
        End Get
        Set(ByVal value As String)
            strCVMessageID = value
        End Set
    End Property
    Public Property UserID() As String
        Get
            Return strCVUserID
        End Get
        Set(ByVal value As String)
            strCVUserID = value
        End Set
    End Property
    Public Property AuthenticateID() As String
        Get
            Return strCVAuthenticateId
        End Get
        Set(ByVal value As String)
            strCVAuthenticateId = value
        End Set
    End Property
    Public Property TransactionID() As String
        Get
            Return strTransactionID
        End Get
        Set(ByVal value As String)
            strTransactionID = value
        End Set
    End Property
    Public Property ContextSourceType() As String
        Get
            Return strCVContextSourceType
        End Get
        Set(ByVal value As String)
            strCVContextSourceType = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a logging context and hands one entry to the logging utility; any exception,
    ''' including a missing HttpContext when a session lookup is needed, is swallowed so logging
    ''' does not break the caller.
    ''' </summary>
    Private Sub GetLogging(ByVal strMethodName As String, ByVal strFlag As String, ByVal boolHashTableReq As Boolean, ByVal ExpObject As Exception, ByVal DetailMessage As String, ByVal CustomMessage As String)
        Dim strDetail As String = "NULL"
        Try
            ' Nothing and "" both count as empty here, since VB compares a Nothing string equal to
            ' ""; a value once filled from the session stays on the instance for later calls.
            If IsNothing(UserID) Or UserID = "" Then
                UserID = CStr(System.Web.HttpContext.Current.Session("AppUserID"))
            End If
            If IsNothing(AuthenticateID) Or AuthenticateID = "" Then
                AuthenticateID = CStr(System.Web.HttpContext.Current.Session("AuthenticationToken"))
            End If
            If IsNothing(TransactionID) Or TransactionID = "" Then
                TransactionID = CStr(System.Web.HttpContext.Current.Session("TransactionID"))
            End If
            Dim objContext As New LoggingUtility.Context("Online", UserID, AuthenticateID, strMethodName)
            ' A flag other than ERROR, INFO or DEBUG leaves loggingType at the value set by the
            ' previous call.
            If strFlag = "ERROR" Then
                loggingType = LogType.Error
            ElseIf strFlag = "INFO" Then
                loggingType = LogType.Info
            ElseIf strFlag = "DEBUG" Then
                loggingType = LogType.Debug
            End If
            ' Detail text priority: the exception's full ToString with message and stack trace,
            ' else DetailMessage, else an empty string.
            If Not IsNothing(ExpObject) Then
                strDetail = ExpObject.ToString()
            ElseIf IsNothing(DetailMessage) Then
                strDetail = ""
            Else
                strDetail = DetailMessage
            End If
            If Not boolHashTableReq Then
                objCVHash = Nothing
            End If
            objLoggingUtility.SaveTransaction(objContext, objCVHash, strDetail, MessageID, CustomMessage, TransactionID, loggingType)
        Catch ex As Exception
        End Try
    End Sub

#Region " Initiate Transaction And lock Using Database Insert "
    ''' <summary>
    ''' Enters transaction mode if needed, takes a database lock for Id inside that transaction and
    ''' returns the sequence id the lock function gives back. It returns -1 when the lock is
    ''' refused, when the query returns no row or a null, or when an exception occurs, and each of
    ''' those paths rolls back and closes the transaction first.
    ''' </summary>
    Public Function BeginTransaction(ByVal Id As String, Optional ByVal InitialSequenceID As Decimal = 0) As Decimal
        Try
            ' The caller's sequence id is sent to the lock function, 0 when omitted.
            Concurrent_Seq_Id = InitialSequenceID
            If (blnIsTransactionRequired = False) Then
                BeginTransaction()
            End If
            ' Read from configuration only while the shared value is 0; a setting of 0 leaves it
            ' 0, so the setting is read again on the next call.
            If Auto_Unlock_Duration = 0 Then
                Auto_Unlock_Duration = CInt(ConfigurationSettings.AppSettings.Get("AUTO_UNLOCK_DURATION"))
            End If
            LockingID = Id
            ' The lock id is bound as :pLockId; the second argument is the position of the first
            ' comma in Id, so "AB,12" gives 2 and an Id without a comma gives -1.
            Dim strQuery As String = "select INS.PROC_CONCURRENCY_LOCK(:pLockId," + Id.IndexOf(",").ToString + "," & Auto_Unlock_Duration & ",'" & key1 & "','" & key2 & "'," & Concurrent_Seq_Id & ") from dual"
            ' Runs through getSQLDataTable, which in transaction mode starts objTrans if needed,
            ' so the lock is taken inside the caller's transaction.
            Dim dr As Data.DataRow = getSQLDataRowForLock(strQuery, Id)
            If (Not IsNothing(dr)) Then
                If Not (IsDBNull(dr.Item(0))) Then
                    ' -1 from the function means the lock was not granted; any other value becomes
                    ' the sequence id for the later unlock, so a result of 7 makes this call
                    ' return 7.
                    If (CType(dr.Item(0), Decimal) <> -1) Then
                        Concurrent_Seq_Id = CType(dr.Item(0), Decimal)
                    Else
                        boolCVIsTransactionLocked = False
                        ' RollBackTransaction sees the lock flag already cleared, so it does not
                        ' try to unlock and only rolls back and closes the connection.
                        RollBackTransaction()
                        Return -1
                    End If
                Else
                    boolCVIsTransactionLocked = False
                    RollBackTransaction()
                    Return -1
                End If
            Else
                boolCVIsTransactionLocked = False
                RollBackTransaction()
                Return -1
            End If
            boolCVIsTransactionLocked = True
            Return Concurrent_Seq_Id
        Catch ex As Exception
            ' The exception text is kept in ErrorMessage before the rollback, and the error is
            ' then logged.
            strErrorMessage = ex.Message
            RollBackTransaction()
            boolCVIsTransactionLocked = False
            GetLogging("BeginTransaction", "ERROR", False, ex, Nothing, "An error occured in BeginTransaction (DataObjectClass.vb in DBUtility)")
            Return -1
        End Try
    End Function


#End Region
#Region " Release Lock Using Database Delete "
    ''' <summary>
    ''' Calls the unlock function with the sequence id from the lock call and intLVCommit;
    ''' CommitTransaction passes 1 and RollBackTransaction passes 0. It returns True only when the
    ''' function returns 1. Every other outcome, including a call without a held lock, clears the
    ''' lock flag, rolls back and closes the transaction, and returns False.
    ''' </summary>
    Public Function UnLockTransaction(ByVal Id As String, Optional ByVal intLVCommit As Integer = 1) As Boolean
        Dim dr As Data.DataRow
        Try
            Try
                If (boolCVIsTransactionLocked = True) Then
                    Dim strQuery As String = "select INS.PROC_CONCURRENCY_UNLOCK(:pLockId," + Id.IndexOf(",").ToString + "," & Concurrent_Seq_Id & ",'" & key1 & "','" & key2 & "'," & intLVCommit & ") from dual"
                    dr = getSQLDataRowForLock(strQuery, Id)
                    If (Not IsNothing(dr)) Then
                        If Not (IsDBNull(dr.Item(0))) Then
                            If (CType(dr.Item(0), Decimal) = 1) Then
                                ' On success the transaction is left open so the caller can still
                                ' commit or roll it back.
                                boolCVIsTransactionLocked = False
                                Return True
                            Else
                                boolCVIsTransactionLocked = False
                                ' Because the flag was cleared first, this nested
                                ' RollBackTransaction does not call back into UnLockTransaction.
                                RollBackTransaction()
                                Return False
                            End If
                        Else
                            boolCVIsTransactionLocked = False
                            RollBackTransaction()
                            Return False
                        End If

                    Else
                        boolCVIsTransactionLocked = False
                        RollBackTransaction()
                        Return False
                    End If
                Else
                    boolCVIsTransactionLocked = False
                    RollBackTransaction()
                    Return False
                End If
            Catch ex As Exception
                ' Exceptions are neither recorded in ErrorMessage nor logged here; the caller only
                ' sees False.
                boolCVIsTransactionLocked = False
                RollBackTransaction()
                Return False
            End Try
        Finally
        End Try
    End Function
#End Region

#Region " Initiate Transaction And lock Using Database Update "
    ''' <summary>
    ''' Takes a lock through the initiate variant of the lock function without entering transaction
    ''' mode and without a starting sequence id, returning the sequence id or -1. With no
    ''' transaction open, the query runs on its own short-lived connection. Success sets the lock
    ''' flag, so a later CommitTransaction or RollBackTransaction unlocks ID with the returned
    ''' sequence id. Errors set ErrorMessage but are not logged.
    ''' </summary>
    Public Function InitiateTransaction(ByVal ID As String) As Decimal
        Try
            If Auto_Unlock_Duration = 0 Then
                Auto_Unlock_Duration = CInt(ConfigurationSettings.AppSettings.Get("AUTO_UNLOCK_DURATION"))
            End If
            LockingID = ID
            Dim strQuery As String = "select INS.PROC_CONCURRENCY_LOCK_INITIATE(:pLockId," + ID.IndexOf(",").ToString + "," & Auto_Unlock_Duration & ",'" & key1 & "','" & key2 & "') from dual"
            Dim dr As Data.DataRow = getSQLDataRowForLock(strQuery, ID)
            If (Not IsNothing(dr)) Then
                If Not (IsDBNull(dr.Item(0))) Then
                    If (CType(dr.Item(0), Decimal) <> -1) Then
                        Concurrent_Seq_Id = CType(dr.Item(0), Decimal)
                    Else
                        boolCVIsTransactionLocked = False
                        ' With no transaction open, this call only resets the flags and closes any
                        ' connection still held.
                        RollBackTransaction()
                        Return -1
                    End If
                Else
                    boolCVIsTransactionLocked = False
                    RollBackTransaction()
                    Return -1
                End If
            Else
                boolCVIsTransactionLocked = False
                RollBackTransaction()
                Return -1
            End If
            boolCVIsTransactionLocked = True
            Return Concurrent_Seq_Id
        Catch ex As Exception
            strErrorMessage = ex.Message
            RollBackTransaction()
            boolCVIsTransactionLocked = False
            Return -1
        End Try
    End Function
#End Region

#End Region

#Region "SQL Builders"

    ''' <summary>
    ''' Thin wrapper that builds a stored-procedure command with parameters.
    ''' </summary>
    Private Function BuildIntCommand(ByVal storedProcName As String, ByVal parameters() As System.Data.IDataParameter) As OracleCommand
        Dim command As OracleCommand = BuildQueryCommand((storedProcName), parameters)
        Return command
    End Function
    ''' <summary>
    ''' Parameters are added in array order. Any exception here is passed on to the caller.
    ''' </summary>
    Private Function BuildQueryCommand(ByVal storedProcName As String, ByVal parameters() As System.Data.IDataParameter) As OracleCommand
        Try
            Dim command As New OracleCommand(storedProcName, objCon)
            command.CommandType = CommandType.StoredProcedure
            Dim parameter As OracleParameter
            ' The loop variable casts each IDataParameter to OracleParameter, so a parameter from
            ' another provider throws InvalidCastException, and a Nothing array throws as well.
            For Each parameter In parameters
                command.Parameters.Add(parameter)
            Next
            Return command
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a parameterless stored-procedure command on objCon, which must already be open.
    ''' </summary>
    Private Function BuildQueryCommand(ByVal storedProcName As String) As OracleCommand
        Dim command As New OracleCommand(storedProcName, objCon)
        command.CommandType = CommandType.StoredProcedure
        Return command
    End Function
    Private Function BuildQueryCommandWithSQL(ByVal SQLString As String) As OracleCommand
        Dim command As New OracleCommand(SQLString, objCon)
        command.CommandType = CommandType.Text
        Return command
    End Function
    ''' <summary>
    ''' Binds each pair by name with its string value, in list order. Any error while building, such
    ''' as a Nothing list, is caught and the function then returns Nothing.
    ''' </summary>
    Private Function BuildQueryCommandWithSQL(ByVal SQLString As String, ByVal listParamValue As List(Of KeyValuePair(Of String, String))) As OracleCommand
        Try
            Dim command As New OracleCommand(SQLString, objCon)
            command.CommandType = CommandType.Text


            For Each kvp As KeyValuePair(Of String, String) In listParamValue
                command.Parameters.AddWithValue(kvp.Key.ToString(), kvp.Value)
            Next

            Return command
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same as the pair-list version but with ready-made parameters; a build error is caught and
    ''' gives Nothing.
    ''' </summary>
    Private Function BuildQueryCommandWithSQL(ByVal SQLString As String, ByVal parameters() As System.Data.IDataParameter) As OracleCommand
        Try
            Dim command As New OracleCommand(SQLString, objCon)
            command.CommandType = CommandType.Text
            Dim parameter As OracleParameter
            For Each parameter In parameters
                command.Parameters.Add(parameter)
            Next
            Return command
        Catch ex As Exception

        End Try
    End Function
#End Region
    ''' <summary>
    ''' Runs a stored procedure with ExecuteNonQuery and returns the values of its Output,
    ''' InputOutput and ReturnValue parameters as strings in parameter order; on failure it returns
    ''' Nothing with ErrorMessage set.
    ''' </summary>
    Public Function getProcArrayList(ByVal storedProcName As String, ByVal parameters() As System.Data.IDataParameter) As ArrayList
        Dim command As OracleCommand
        intRowsAffected = 0
        strErrorMessage = ""
        Dim intCounter As Integer = 0
        Dim returnValues As New ArrayList
        returnValues.Clear()
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                command = BuildIntCommand(storedProcName, parameters)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                command = BuildIntCommand(storedProcName, parameters)
                command.Transaction = objTrans
            End If
            intRowsAffected = command.ExecuteNonQuery()
            Dim num As Integer = 0
            Dim paramDB As OracleParameter
            ' num walks command.Parameters in step with the caller's array, which holds because
            ' BuildQueryCommand added them in the same order. For example, parameters (input "X",
            ' output "OK", output DBNull) give {"OK", "NA"}.
            For Each paramDB In parameters
                ' A DBNull value adds "NA" whatever the direction, so an input parameter holding
                ' DBNull also takes a place in the result.
                If Not (IsDBNull(command.Parameters.Item(num).Value)) Then

                    If (paramDB.Direction = ParameterDirection.Output) Then
                        ' CLOB outputs arrive as OracleLob and are read whole as a string.
                        If (command.Parameters.Item(num).OracleType = OracleType.Clob) Then
                            If Not IsNothing(command.Parameters.Item(num).Value) Then
                                returnValues.Add(DirectCast(CType(command.Parameters.Item(num).Value, OracleLob).Value, String))
                            Else
                                returnValues.Add("NA")
                            End If
                        Else
                            ' VB treats Nothing as the default of the other operand's type in this
                            ' comparison, so an empty string or a numeric zero also compares equal
                            ' and comes back as "NA".
                            If Not command.Parameters.Item(num).Value = Nothing Then
                                returnValues.Add(CStr(command.Parameters.Item(num).Value))
                            Else
                                returnValues.Add("NA")
                            End If

                        End If
                    End If
                    If (paramDB.Direction = ParameterDirection.InputOutput) Then
                        If Not command.Parameters.Item(num).Value = Nothing Then
                            returnValues.Add(CStr(command.Parameters.Item(num).Value))
                        Else
                            returnValues.Add("NA")
                        End If
                    End If
                    If (paramDB.Direction = ParameterDirection.ReturnValue) Then
                        If Not command.Parameters.Item(num).Value = Nothing Then
                            returnValues.Add(CStr(command.Parameters.Item(num).Value))
                        Else
                            returnValues.Add("NA")
                        End If
                    End If

                Else
                    returnValues.Add("NA")
                End If
                num += 1
            Next
            Return returnValues
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            ' Only a private connection is closed; in transaction mode objCon stays open for later
            ' calls.
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            If Not IsNothing(command) Then
                ' Clearing the collection detaches the caller's OracleParameter objects, since a
                ' parameter can belong to only one collection, so they can be added to another
                ' command.
                command.Parameters.Clear()
                command.Dispose()
                command = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fills a DataTable from a parameterless stored procedure; returns Nothing with ErrorMessage
    ''' set on failure.
    ''' </summary>
    Public Function getProcDataTableNoParam(ByVal storedProcName As String) As DataTable

        intRowsAffected = 0
        strErrorMessage = ""

        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommand(storedProcName)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommand(storedProcName)
                da.SelectCommand.Transaction = objTrans
            End If
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns only the first row of a parameterless stored procedure's result, or Nothing when
    ''' there are no rows or the call fails.
    ''' </summary>
    Public Function getProcDataRow(ByVal storedProcName As String) As Data.DataRow


        intRowsAffected = 0
        strErrorMessage = ""

        Dim da As New OracleDataAdapter
        Dim ds As New DataSet
        Dim dr As Data.DataRow
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommand(storedProcName)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommand(storedProcName)
                da.SelectCommand.Transaction = objTrans
            End If

            ' Reads at most one record, starting at record 0, into a table named tblData.
            da.Fill(ds, 0, 1, "tblData")
            If Not (IsNothing(ds)) Then
                If (ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        dr = ds.Tables(0).Rows(0)
                    End If
                End If
            End If
            ' dr is still Nothing here when the result was empty.
            Return dr

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            ds.Dispose()
            da = Nothing
            ds = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same flow as getProcDataTableNoParam, with the parameters added to the stored-procedure
    ''' command.
    ''' </summary>
    Public Function getProcDataTable(ByVal storedProcName As String, ByVal parameters() As System.Data.IDataParameter) As DataTable
        intRowsAffected = 0
        strErrorMessage = ""
        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommand(storedProcName, parameters)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommand(storedProcName, parameters)
                da.SelectCommand.Transaction = objTrans
            End If
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs SQL text with name/value pairs bound as parameters and returns all rows, or Nothing
    ''' with ErrorMessage set on failure.
    ''' </summary>
    Public Function getSQLDataTable(ByVal SQLString As String, ByVal listParamValue As List(Of KeyValuePair(Of String, String))) As DataTable
        intRowsAffected = 0
        strErrorMessage = ""

        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString, listParamValue)
            Else

                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString, listParamValue)
                da.SelectCommand.Transaction = objTrans
            End If
            ' If the builder returned Nothing, this line raises the exception whose text ends up
            ' in ErrorMessage.
            da.SelectCommand.CommandType = CommandType.Text
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs SQL text without parameters and returns all rows.
    ''' </summary>
    Public Function getSQLDataTable(ByVal SQLString As String) As DataTable
        intRowsAffected = 0
        strErrorMessage = ""

        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString)
                da.SelectCommand.Transaction = objTrans
            End If
            da.SelectCommand.CommandType = CommandType.Text
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs SQL text with ADO.NET parameters; getSQLDataRowForLock uses it for the lock and unlock
    ''' queries.
    ''' </summary>
    Public Function getSQLDataTable(ByVal SQLString As String, ByVal parameters() As System.Data.IDataParameter) As DataTable
        intRowsAffected = 0
        strErrorMessage = ""

        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString, parameters)
            Else

                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString, parameters)
                da.SelectCommand.Transaction = objTrans
            End If
            da.SelectCommand.CommandType = CommandType.Text
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row of an SQL query, or Nothing when there are no rows or the query fails.
    ''' </summary>
    Public Function getSQLDataRow(ByVal SQLString As String) As Data.DataRow
        intRowsAffected = 0
        strErrorMessage = ""
        Dim ds As New DataSet
        Dim da As New OracleDataAdapter
        Dim dr As Data.DataRow
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString)

            Else

                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                da.SelectCommand = BuildQueryCommandWithSQL(SQLString)
                da.SelectCommand.Transaction = objTrans
            End If
            da.Fill(ds, 0, 1, "tblData")
            If Not (IsNothing(ds)) Then
                If (ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        dr = ds.Tables(0).Rows(0)

                    End If
                End If
            End If
            Return dr
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing

        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            da.Dispose()
            da = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Binds the lock id as :pLockId and returns the first row; Nothing stands for both a failed
    ''' query and an empty result, and the lock callers treat both as failure.
    ''' </summary>
    Private Function getSQLDataRowForLock(ByVal SQLString As String, ByVal LockId As String) As Data.DataRow
        Dim dt As DataTable = getSQLDataTable(SQLString, New System.Data.IDataParameter() {New OracleParameter("pLockId", LockId)})
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the record set from the late-bound object's CreateDynaset call into a DataTable, one
    ''' column per field and DBNull turned into "". The columns get the default names Column1,
    ''' Column2 and so on, so callers address them by position. objOraDB must be set beforehand,
    ''' because the Finally block clears its Parameters in every case.
    ''' </summary>
    Public Function getSQLDataTableForInproc(ByRef CommandName As Object, ByVal SQLString As String) As DataTable

        intRowsAffected = 0
        strErrorMessage = ""
        Dim col As DataColumn
        Dim row As DataRow
        Dim dt As New DataTable
        Try
            Dim reader As Object = CommandName.CreateDynaset(SQLString, 0)
            If Not (IsNothing(reader)) Then
                Dim intCounter As Integer = 0
                For intCounter = 0 To reader.Fields.Count - 1
                    col = New DataColumn
                    dt.Columns.Add(col)
                Next
                ' MoveNext at the end of each pass advances to the next record until EOF ends the
                ' loop.
                While Not reader.EOF
                    row = dt.NewRow()
                    For intCounter = 0 To reader.Fields.Count - 1
                        row(intCounter) = IIf(IsDBNull(reader.Fields(intCounter).Value), "", reader.Fields(intCounter).Value)
                    Next
                    dt.Rows.Add(row)
                    reader.MoveNext()
                End While
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing

        Finally
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
        End Try


    End Function

    ''' <summary>
    ''' Runs SQL text with ExecuteNonQuery and returns the rows affected; on failure it returns 0,
    ''' the function's default, because the Catch block has no Return, and ErrorMessage holds the
    ''' error.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQLString As String) As Integer
        Dim command As OracleCommand
        intRowsAffected = 0
        strErrorMessage = ""
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                command = BuildQueryCommandWithSQL(SQLString)
            Else

                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                command = BuildQueryCommandWithSQL(SQLString)
                command.Transaction = objTrans
            End If
            intRowsAffected = command.ExecuteNonQuery()
            Return intRowsAffected
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            If Not IsNothing(command) Then
                command.Parameters.Clear()
                command.Dispose()
                command = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Parameterised form of ExecuteSQL; MaintainTransactionLog uses it for its audit insert.
    ''' </summary>
    Public Function ExecuteSQL(ByVal SQLString As String, ByVal parameters() As System.Data.IDataParameter) As Integer
        Dim command As OracleCommand
        intRowsAffected = 0
        strErrorMessage = ""
        Try
            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                command = BuildQueryCommandWithSQL(SQLString, parameters)
            Else

                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                command = BuildQueryCommandWithSQL(SQLString, parameters)
                command.Transaction = objTrans
            End If
            intRowsAffected = command.ExecuteNonQuery()
            Return intRowsAffected
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message

        Finally
            If (blnIsTransactionRequired = False) Then
                If Not (IsNothing(objCon)) Then
                    objCon.Close()
                    objCon.Dispose()
                    objCon = Nothing
                End If
            End If
            If Not IsNothing(command) Then
                command.Parameters.Clear()
                command.Dispose()
                command = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Asks the pooled database object to create an object of the named type and returns it.
    ''' Outside a transaction it fetches a pooled object only when objOraDB is not already set, and
    ''' closes and releases it in the Finally block. Errors are swallowed and give Nothing without
    ''' setting ErrorMessage.
    ''' </summary>
    Public Function getObject(ByVal TypeName As String) As Object
        intRowsAffected = 0
        strErrorMessage = ""
        Try
            If blnIsTransactionRequired = False Then
                Dim DataBaseName As String
                Dim arrTotalString() As String = Split(DataBaseName, ";", -1, CompareMethod.Text)
                If IsNothing(objOraDB) Then
                    objOraDB = System.Web.HttpContext.Current.Application("OraSession").GetDatabaseFromPool(15)
                End If
            End If
            Dim returnValue As Object = objOraDB.CreateOraObject(TypeName)
            Return returnValue
        Catch ex As Exception

        Finally
            ' Bound parameters are removed from index 0 until none remain, so the pooled object
            ' goes back without leftovers.
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
            If blnIsTransactionRequired = False Then
                objOraDB.Close()
                ReleaseCOMObject(objOraDB.Connection)
                ReleaseCOMObject(objOraDB)
                objOraDB = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the late-bound database object: a newly pooled one outside a transaction, or the one
    ''' from BeginInProcTransaction inside one. It stays in objOraDB, where getSQLDataTableForInproc
    ''' expects to find it.
    ''' </summary>
    Public Function getCommandObject() As Object
        intRowsAffected = 0
        strErrorMessage = ""
        Dim intCounter As Integer = 0
        Dim returnValues As New ArrayList
        returnValues.Clear()
        Try
            If (blnIsTransactionRequired = False) Then
                objOraDB = System.Web.HttpContext.Current.Application("OraSession").GetDatabaseFromPool(15)
            End If
            Return objOraDB

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Calls RETURNDATA in the package named by the first list item, binding every item of
    ''' PackageInformation as a named parameter. It then reads the record set held in the
    ''' ReturnParam parameter into a DataTable with default column names and DBNull as "". An empty
    ''' list fails on item 0 and returns Nothing with ErrorMessage set.
    ''' </summary>
    Public Function getCursorDataTable(ByVal PackageInformation As ArrayList, ByVal ReturnParam As String) As DataTable
        intRowsAffected = 0
        strErrorMessage = ""
        Dim command As String
        Dim col As DataColumn
        Dim row As DataRow
        Dim dt As New DataTable
        Try
            If (blnIsTransactionRequired = False) Then
                objOraDB = System.Web.HttpContext.Current.Application("OraSession").GetDatabaseFromPool(15)
                command = "Begin "
                Dim MainParam As InProcParameter = CType(PackageInformation(0), InProcParameter)
                ' Builds the block text: for parameters p1 and p2 the loop yields "Begin
                ' PKG.RETURNDATA(:p1,:p2,:", the cut at the last comma leaves "Begin
                ' PKG.RETURNDATA(:p1,:p2" and the next line adds "); End;".
                command = command & MainParam.PackageName & ".RETURNDATA(:"
                For i As Integer = 0 To PackageInformation.Count - 1
                    Dim CollectionParam As InProcParameter = CType(PackageInformation(i), InProcParameter)
                    objOraDB.Parameters.Add(CollectionParam.ParameterName, CollectionParam.Value, _
                    CollectionParam.Direction, CollectionParam.DataType, CollectionParam.ObjectName)
                    command = command & CollectionParam.ParameterName & ",:"
                Next
                command = command.Substring(0, command.LastIndexOf(","))
                command = command & "); End;"
                objOraDB.ExecuteSQL(command)
            Else

                ' In a transaction the pooled object from BeginInProcTransaction is reused and
                ' stays open afterwards.
                command = "Begin "
                Dim MainParam As InProcParameter = CType(PackageInformation(0), InProcParameter)
                command = command & MainParam.PackageName & ".RETURNDATA(:"
                For i As Integer = 0 To PackageInformation.Count - 1
                    Dim CollectionParam As InProcParameter = CType(PackageInformation(i), InProcParameter)
                    objOraDB.Parameters.Add(CollectionParam.ParameterName, CollectionParam.Value, _
                    CollectionParam.Direction, CollectionParam.DataType, CollectionParam.ObjectName)
                    command = command & CollectionParam.ParameterName & ",:"
                Next
                command = command.Substring(0, command.LastIndexOf(","))
                command = command & "); End;"
                objOraDB.ExecuteSQL(command)
            End If
            ' The ReturnParam parameter must hold a record set after the call; anything else fails
            ' the cast and is reported through ErrorMessage.
            Dim reader As ADODB.Recordset = objOraDB.Parameters(ReturnParam).value
            If Not (IsNothing(reader)) Then
                Dim intCounter As Integer = 0
                For intCounter = 0 To reader.Fields.Count - 1
                    col = New DataColumn
                    dt.Columns.Add(col)
                Next
                While Not reader.EOF
                    row = dt.NewRow()
                    For intCounter = 0 To reader.Fields.Count - 1
                        row(intCounter) = IIf(IsDBNull(reader.Fields(intCounter).Value), "", reader.Fields(intCounter).Value)
                    Next
                    dt.Rows.Add(row)
                    reader.MoveNext()
                End While
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            ' Parameters are removed in every case, but the object is closed and released only
            ' outside a transaction.
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
            If (blnIsTransactionRequired = False) Then
                objOraDB.Close()
                ReleaseCOMObject(objOraDB.Connection)
                ReleaseCOMObject(objOraDB)
                objOraDB = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Calls the procedure named by the first item's PackageName, with no RETURNDATA suffix, with
    ''' all items bound. It returns the value of every item whose Direction is not 1 and which is
    ''' not ReturnParam, in list order with DBNull as "", and then the ReturnParam value last. For
    ''' items A (Direction 1), B (Direction 2, value DBNull) and R (the return parameter) the result
    ''' is {"", value of R}.
    ''' </summary>
    Public Function getArrayListForTypeTable(ByVal PackageInformation As ArrayList, ByVal ReturnParam As String) As ArrayList
        intRowsAffected = 0
        strErrorMessage = ""
        Dim command As String
        Dim retValue As Object
        Dim dt As New DataTable
        Dim returnValueArrayList As ArrayList
        Try
            If (blnIsTransactionRequired = False) Then
                objOraDB = System.Web.HttpContext.Current.Application("OraSession").GetDatabaseFromPool(15)
                command = "Begin "
                Dim MainParam As InProcParameter = CType(PackageInformation(0), InProcParameter)
                command = command & MainParam.PackageName & "(:"
                For i As Integer = 0 To PackageInformation.Count - 1
                    Dim CollectionParam As InProcParameter = CType(PackageInformation(i), InProcParameter)
                    objOraDB.Parameters.Add(CollectionParam.ParameterName, CollectionParam.Value, _
                    CollectionParam.Direction, CollectionParam.DataType, CollectionParam.ObjectName)
                    command = command & CollectionParam.ParameterName & ",:"
                    ' MinimumSize is copied only when positive; otherwise the binding keeps its
                    ' default.
                    If CollectionParam.MinimumSize > 0 Then
                        objOraDB.Parameters(CollectionParam.ParameterName).MinimumSize = CollectionParam.MinimumSize
                    End If
                Next
                command = command.Substring(0, command.LastIndexOf(","))
                command = command & "); End;"
                objOraDB.ExecuteSQL(command)
            Else
                command = "Begin "
                Dim MainParam As InProcParameter = CType(PackageInformation(0), InProcParameter)
                command = command & MainParam.PackageName & "(:"
                For i As Integer = 0 To PackageInformation.Count - 1
                    Dim CollectionParam As InProcParameter = CType(PackageInformation(i), InProcParameter)
                    objOraDB.Parameters.Add(CollectionParam.ParameterName, CollectionParam.Value, _
                    CollectionParam.Direction, CollectionParam.DataType, CollectionParam.ObjectName)
                    command = command & CollectionParam.ParameterName & ",:"
                    If CollectionParam.MinimumSize > 0 Then
                        objOraDB.Parameters(CollectionParam.ParameterName).MinimumSize = CollectionParam.MinimumSize
                    End If
                Next
                command = command.Substring(0, command.LastIndexOf(","))
                command = command & "); End;"
                objOraDB.ExecuteSQL(command)
            End If


            returnValueArrayList = New ArrayList

            Dim intCount As Integer = 0

            Dim isDBNullAvailable As Boolean
            Dim blankValue As String
            For intCount = 0 To PackageInformation.Count - 1
                Dim CollectionParam As InProcParameter = CType(PackageInformation(intCount), InProcParameter)
                If (CollectionParam.Direction <> 1) And (Not (CollectionParam.ParameterName = ReturnParam)) Then

                    isDBNullAvailable = IsDBNull(objOraDB.Parameters(CollectionParam.ParameterName).Value)
                    blankValue = ""
                    retValue = IIf(isDBNullAvailable, blankValue, objOraDB.Parameters(CollectionParam.ParameterName).value)
                    returnValueArrayList.Add(retValue)

                End If
            Next

            ' The return value is added as it stands, without the DBNull-to-"" conversion used for
            ' the other items.
            retValue = objOraDB.Parameters(ReturnParam).value
            returnValueArrayList.Add(retValue)
            Return returnValueArrayList

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
            If Not (blnIsTransactionRequired) Then
                objOraDB.Close()
                ReleaseCOMObject(objOraDB.Connection)
                ReleaseCOMObject(objOraDB)
                objOraDB = Nothing
            End If

        End Try
    End Function
    ''' <summary>
    ''' ReleaseComObject returns the remaining reference count, so the loop runs until the wrapper
    ''' holds none. The object is then unusable for every holder. Setting the ByVal argument to
    ''' Nothing affects only the local copy. An object that is no COM wrapper has nothing to release.
    ''' </summary>
    Private Sub ReleaseCOMObject(ByVal objCOMObject As Object)
        While Marshal.IsComObject(objCOMObject) AndAlso (Marshal.ReleaseComObject(objCOMObject) > 0)
        End While
        objCOMObject = Nothing
    End Sub


    ''' <summary>
    ''' Releases any held lock with commit flag 0, rolls back and discards the transaction, closes
    ''' the connection and leaves transaction mode. If the release fails, UnLockTransaction has
    ''' already rolled back; this method then finishes cleanup and throws an exception naming
    ''' LockingID, so callers must be ready to catch it.
    ''' </summary>
    Public Sub RollBackTransaction()
        Dim flag As Integer = 0
        Try
            If (boolCVIsTransactionLocked = True) Then
                If (UnLockTransaction(LockingID, 0) = False) Then
                    flag = 1
                End If
            End If
            If Not (IsNothing(objTrans)) Then
                objTrans.Rollback()
                objTrans = Nothing
            End If
            If Not (IsNothing(objCon)) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
        Catch ex As Exception
            ' Errors during rollback are logged and not rethrown; only the lock conflict below is
            ' raised.
            GetLogging("RollBackTransaction", "ERROR", False, ex, Nothing, "An error occured in RollBackTransaction (DataObjectClass.vb in DBUtility)")
        Finally
            ' The Finally block repeats the cleanup so the flags are reset and the connection
            ' closed even when the Try part stopped midway.
            blnIsTransactionRequired = False
            blnIsTransactionAlreadyOn = False
            If Not (IsNothing(objTrans)) Then
                objTrans.Rollback()
                objTrans = Nothing
            End If
            If Not (IsNothing(objCon)) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
            If (flag = 1) Then
                Throw New Exception(LockingID & " is Presently Locked By Another User. Please Try Later.")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rolls back the pooled object's transaction, ignoring any error, then clears its parameters
    ''' and releases its connection, its parameters and the object itself; blnIsTransactionRequired
    ''' is left as it is.
    ''' </summary>
    Public Sub RollBackInProcTransaction()
        Try
            objOraDB.Rollback()
        Catch ex As Exception

        Finally
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
            objOraDB.Close()
            ReleaseCOMObject(objOraDB.Connection)
            ReleaseCOMObject(objOraDB.Parameters)
            ReleaseCOMObject(objOraDB)
            objOraDB = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The flag is cleared before the commit so it is reset even when CommitTrans fails. That error
    ''' is recorded in ErrorMessage, and objOraDB is released in every case.
    ''' </summary>
    Public Sub CommitInProcTransaction()
        Try
            blnIsTransactionRequired = False
            objOraDB.CommitTrans()

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
        Finally
            While objOraDB.Parameters.count > 0
                objOraDB.Parameters.remove(0)
            End While
            objOraDB.Close()
            ReleaseCOMObject(objOraDB.Connection)
            ReleaseCOMObject(objOraDB.Parameters)
            ReleaseCOMObject(objOraDB)
            objOraDB = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Releases a held lock with commit flag 1, commits and disposes the transaction and closes the
    ''' connection. A failed release has already rolled everything back through UnLockTransaction,
    ''' so nothing is committed and the method throws a lock-conflict exception naming LockingID.
    ''' Other errors are logged, not thrown.
    ''' </summary>
    Public Sub CommitTransaction()
        Dim flag As Integer = 0
        Try
            If (boolCVIsTransactionLocked = True) Then
                If (UnLockTransaction(LockingID, 1) = False) Then
                    flag = 1
                End If
            End If
            ' Flags are reset before the commit, so an instance whose commit fails is still out of
            ' transaction mode.
            blnIsTransactionRequired = False
            blnIsTransactionAlreadyOn = False
            If Not IsNothing(objTrans) Then
                objTrans.Commit()
                objTrans.Dispose()
                objTrans = Nothing
            End If
            If Not (IsNothing(objCon)) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
        Catch ex As Exception
            GetLogging("CommitTransaction", "ERROR", False, ex, Nothing, "An error occured in CommitTransaction (DataObjectClass.vb in DBUtility)")
        Finally
            ' Reached with a transaction still set only when the Try part stopped early; it is
            ' then committed again and the connection closed.
            If Not IsNothing(objTrans) Then
                objTrans.Commit()
                objTrans.Dispose()
                objTrans = Nothing
            End If
            If Not (IsNothing(objCon)) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
            If (flag = 1) Then
                Throw New Exception(LockingID & " is Locked by another user. Please try later.")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens objCon and enters transaction mode; the database transaction itself begins at the next
    ''' data call. Each call needs a matching CommitTransaction or RollBackTransaction, which closes
    ''' the connection.
    ''' </summary>
    Public Sub BeginTransaction()
        objCon = New OracleConnection(strCon)
        objCon.Open()
        blnIsTransactionRequired = True
    End Sub

    ''' <summary>
    ''' Takes a pooled object and starts its transaction, then sets the same flag the ADO.NET
    ''' methods read, so those methods would then expect objCon to be open; CommitInProcTransaction
    ''' or RollBackInProcTransaction ends it.
    ''' </summary>
    Public Sub BeginInProcTransaction()
        objOraDB = System.Web.HttpContext.Current.Application("OraSession").GetDatabaseFromPool(15)
        objOraDB.BeginTrans()
        blnIsTransactionRequired = True
    End Sub

    ''' <summary>
    ''' Closes objCon without ending objTrans or resetting the transaction flags.
    ''' </summary>
    Public Sub CloseConnection()
        If Not (IsNothing(objCon)) Then
            objCon.Close()
            objCon.Dispose()
            objCon = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Inserts one audit row built from the web session when there is one, otherwise from
    ''' objLVSessionParams. The insert runs only in transaction mode, through ExecuteSQL on the
    ''' shared transaction. The result is True only when a row was inserted, so outside a
    ''' transaction or with neither source it is False.
    ''' </summary>
    Public Function MaintainTransactionLog(Optional ByVal objLVSessionParams As Dictionary(Of String, String) = Nothing) As Boolean

        Dim intRecords As Integer
        Dim strSql As String
        Dim modName As String
        Dim strNumOperationID As String
        Dim strTransactionTime As String
        Dim parameters() As System.Data.IDataParameter

        If Not IsNothing(System.Web.HttpContext.Current) AndAlso Not IsNothing(System.Web.HttpContext.Current.Session) Then
            ' Missing values get defaults written back to the session: ModeOfOperation falls back
            ' to nodename and TypeOfTrans to "0".
            If (IsNothing(System.Web.HttpContext.Current.Session("ModeOfOperation")) Or System.Web.HttpContext.Current.Session("ModeOfOperation") = "") Then
                System.Web.HttpContext.Current.Session("ModeOfOperation") = System.Web.HttpContext.Current.Session("nodename")
            End If

            If (IsNothing(System.Web.HttpContext.Current.Session("TypeOfTrans")) Or System.Web.HttpContext.Current.Session("TypeOfTrans") = "") Then
                System.Web.HttpContext.Current.Session("TypeOfTrans") = "0"
            End If
            ' The transaction type text is MODULE--PRODUCT--MODE in upper case, so "claims",
            ' "motor" and "web" give "CLAIMS--MOTOR--WEB", and a missing product leaves
            ' "CLAIMS----WEB".
            modName = UCase(IIf(IsNothing(System.Web.HttpContext.Current.Session("ModuleName")), "", System.Web.HttpContext.Current.Session("ModuleName"))) & "--" & UCase(IIf(IsNothing(System.Web.HttpContext.Current.Session("ProductName")), "", System.Web.HttpContext.Current.Session("ProductName"))) & "--" & UCase(IIf(IsNothing(System.Web.HttpContext.Current.Session("ModeOfOperation")), "", System.Web.HttpContext.Current.Session("ModeOfOperation")))

            strSql = "INSERT INTO CNFGTR_TRANS_AUDIT_LOG"
            strSql = strSql & " ( NUM_SESSION_ID, NUM_TRANSACTION_ID, DAT_TRANS_DATE, TXT_TRANS_TYPE, TXT_USER_ID, NUM_TRANS_TYPE )"
            strNumOperationID = String.Empty
            ' The session value wins; the dictionary is only a fallback, and it must then contain
            ' the key or the indexer throws.
            If Not IsNothing(System.Web.HttpContext.Current.Session("TransactionID")) AndAlso Not String.IsNullOrEmpty(System.Web.HttpContext.Current.Session("TransactionID")) Then
                strNumOperationID = System.Web.HttpContext.Current.Session("TransactionID")
            ElseIf Not IsNothing(objLVSessionParams) Then
                strNumOperationID = objLVSessionParams("TransactionID")
            End If

            strTransactionTime = String.Empty
            If Not IsNothing(System.Web.HttpContext.Current.Session("TransactionTime")) AndAlso Not String.IsNullOrEmpty(System.Web.HttpContext.Current.Session("TransactionTime")) Then
                strTransactionTime = System.Web.HttpContext.Current.Session("TransactionTime")
            ElseIf Not IsNothing(objLVSessionParams) Then
                strTransactionTime = objLVSessionParams("TransactionTime")
            End If


            ' to_date expects dd/mm/yyyy hh24:mi:ss text, and String.Format applies no date format
            ' to a string argument, so the transaction time must already be stored in that layout.
            strSql = strSql & " VALUES ( :pSessionId, :pTransactionId, to_date(:pTransTime,'dd/mm/yyyy hh24:mi:ss'), :pTransType, :pUserId, :pTypeOfTrans)"
            parameters = New System.Data.IDataParameter() { _
                New OracleParameter("pSessionId", ToDbValue(System.Web.HttpContext.Current.Session("SessionId"))), _
                New OracleParameter("pTransactionId", ToDbValue(strNumOperationID)), _
                New OracleParameter("pTransTime", ToDbValue(String.Format("{0:dd/MM/yyyy HH:mm:ss}", strTransactionTime))), _
                New OracleParameter("pTransType", ToDbValue(modName)), _
                New OracleParameter("pUserId", ToDbValue(System.Web.HttpContext.Current.Session("AppUserID"))), _
                New OracleParameter("pTypeOfTrans", ToDbValue(System.Web.HttpContext.Current.Session("TypeOfTrans")))}
        ElseIf Not IsNothing(objLVSessionParams) Then

            ' Keys read below are added with Nothing when missing so later lookups cannot throw;
            ' the caller's dictionary is changed in place. SessionId, TransactionID,
            ' TransactionTime and AppUserID are not added and must be present.
            If objLVSessionParams.ContainsKey("ModeOfOperation") = False Then
                objLVSessionParams("ModeOfOperation") = Nothing
            End If
            If objLVSessionParams.ContainsKey("TypeOfTrans") = False Then
                objLVSessionParams("TypeOfTrans") = Nothing
            End If
            If objLVSessionParams.ContainsKey("ModuleName") = False Then
                objLVSessionParams("ModuleName") = Nothing
            End If
            If objLVSessionParams.ContainsKey("ProductName") = False Then
                objLVSessionParams("ProductName") = Nothing
            End If
            If objLVSessionParams.ContainsKey("nodename") = False Then
                objLVSessionParams("nodename") = Nothing
            End If
            ' Unlike the session branch, an empty ModeOfOperation string is kept here; only a
            ' missing value takes nodename.
            If IsNothing(objLVSessionParams("ModeOfOperation")) Then
                objLVSessionParams("ModeOfOperation") = objLVSessionParams("nodename")
            End If

            If (IsNothing(objLVSessionParams("TypeOfTrans")) OrElse objLVSessionParams("TypeOfTrans") = "") Then
                objLVSessionParams("TypeOfTrans") = "0"
            End If

            modName = UCase(IIf(IsNothing(objLVSessionParams("ModuleName")), "", objLVSessionParams("ModuleName"))) & "--" & UCase(IIf(IsNothing(objLVSessionParams("ProductName")), "", objLVSessionParams("ProductName"))) & "--" & UCase(IIf(IsNothing(objLVSessionParams("ModeOfOperation")), "", objLVSessionParams("ModeOfOperation")))

            strSql = "INSERT INTO CNFGTR_TRANS_AUDIT_LOG"
            strSql = strSql & " ( NUM_SESSION_ID, NUM_TRANSACTION_ID, DAT_TRANS_DATE, TXT_TRANS_TYPE, TXT_USER_ID, NUM_TRANS_TYPE )"

            strSql = strSql & " VALUES ( :pSessionId, :pTransactionId, to_date(:pTransTime,'dd/mm/yyyy hh24:mi:ss'), :pTransType, :pUserId, :pTypeOfTrans)"
            parameters = New System.Data.IDataParameter() { _
                New OracleParameter("pSessionId", ToDbValue(objLVSessionParams("SessionId"))), _
                New OracleParameter("pTransactionId", ToDbValue(objLVSessionParams("TransactionID"))), _
                New OracleParameter("pTransTime", ToDbValue(String.Format("{0:dd/MM/yyyy HH:mm:ss}", objLVSessionParams("TransactionTime")))), _
                New OracleParameter("pTransType", ToDbValue(modName)), _
                New OracleParameter("pUserId", ToDbValue(objLVSessionParams("AppUserID"))), _
                New OracleParameter("pTypeOfTrans", ToDbValue(objLVSessionParams("TypeOfTrans")))}
        End If
        ' Outside transaction mode no insert happens and intRecords stays 0.
        If blnIsTransactionRequired Then
            intRecords = Me.ExecuteSQL(strSql, parameters)
        End If
        If intRecords > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull.Value so the parameter sends a database null; every other value,
    ''' including "", passes through unchanged.
    ''' </summary>
    Private Function ToDbValue(ByVal value As Object) As Object
        If IsNothing(value) Then
            Return DBNull.Value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Runs a stored procedure whose first parameter returns a ref cursor and copies the cursor
    ''' into a DataTable with the reader's column names and DBNull as "". On failure, including when
    ''' parameter 0 is not a cursor, it returns Nothing with ErrorMessage set.
    ''' </summary>
    Public Function GetDataTableFromSQLCursor(ByVal storedProcName As String, ByVal parameters() As System.Data.IDataParameter) As DataTable
        Dim command As OracleCommand
        Dim intCounter As Integer = 0
        Dim objStoreRef As Object
        Dim dataReader As OracleDataReader
        Dim col As DataColumn
        Dim row As DataRow
        Dim dt As New DataTable
        intRowsAffected = 0
        strErrorMessage = ""
        Try

            If (blnIsTransactionRequired = False) Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
                command = BuildIntCommand(storedProcName, parameters)
            Else
                If blnIsTransactionAlreadyOn = False Then
                    objTrans = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    blnIsTransactionAlreadyOn = True
                End If
                command = BuildIntCommand(storedProcName, parameters)
                command.Transaction = objTrans
            End If

            intRowsAffected = command.ExecuteNonQuery()
            ' Item(0) is taken as the cursor, so the cursor output must be first in the parameters
            ' array.
            objStoreRef = command.Parameters.Item(0).Value
            dataReader = objStoreRef
            For intCounter = 0 To dataReader.FieldCount - 1
                col = New DataColumn
                col.ColumnName = dataReader.GetName(intCounter)
                dt.Columns.Add(col)
            Next
            ' All rows are copied here because the finally block may close the connection the cursor
            ' reads from.
            While dataReader.Read
                row = dt.NewRow()
                For intCounter = 0 To dataReader.FieldCount - 1
                    row(intCounter) = IIf(IsDBNull(dataReader.Item(intCounter)), "", dataReader.Item(intCounter))
                Next
                dt.Rows.Add(row)
            End While
            Return dt
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            ' The private connection is closed, the parameters detached, and then the reader
            ' closed; in transaction mode the connection stays open.
            If (blnIsTransactionRequired = False) AndAlso Not IsNothing(objCon) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
            If Not IsNothing(command) Then
                command.Parameters.Clear()
                command.Dispose()
                command = Nothing

            End If
            If Not IsNothing(dataReader) Then
                If Not dataReader.IsClosed Then dataReader.Close()
                dataReader.Dispose()
                dataReader = Nothing
            End If
            If Not IsNothing(objStoreRef) Then
                If objStoreRef.IsClosed = False Then objStoreRef.Close()
                objStoreRef.Dispose()
                objStoreRef = Nothing
            End If
            row = Nothing
            col = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection unless a transaction begun with BeginTransaction() is
    ''' open, which it then joins. On error it returns the table as filled so far
    ''' rather than Nothing, so check ErrorMessage.
    ''' </summary>
    Public Function GetSqlDataTableWithParam(ByVal sqlstr As String, ByVal parameters() As System.Data.IDataParameter) As DataTable

        strErrorMessage = ""
        Dim dt As New DataTable
        Dim da As New OracleDataAdapter
        ' A transaction flag without an open connection still counts as owning, so the call falls
        ' back to a private connection.
        Dim blnOwnCon As Boolean = (blnIsTransactionRequired = False OrElse IsNothing(objCon))
        Try
            If blnOwnCon Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
            End If
            da.SelectCommand = Me.BuildQueryCommandForSQLWithParam(sqlstr, parameters)
            If Not blnOwnCon Then da.SelectCommand.Transaction = objTrans
            da.Fill(dt)
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
        Finally
            If blnOwnCon AndAlso Not IsNothing(objCon) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If

            da.Dispose()
            da = Nothing
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first row of a parameterised query with the same connection rule as
    ''' GetSqlDataTableWithParam. An empty result makes Rows(0) throw, so it returns Nothing with
    ''' ErrorMessage set; RowsAffected is left untouched.
    ''' </summary>
    Public Function GetSQLDataRowWithParam(ByVal sqlstr As String, ByVal parameters() As System.Data.IDataParameter) As Data.DataRow
        strErrorMessage = ""
        Dim dr As Data.DataRow
        Dim dt As New DataTable
        Dim dtreader As IDataReader = Nothing
        Dim cmd As OracleCommand = Nothing
        Dim blnOwnCon As Boolean = (blnIsTransactionRequired = False OrElse IsNothing(objCon))

        Try
            If blnOwnCon Then
                objCon = New OracleConnection(strCon)
                objCon.Open()
            End If
            cmd = Me.BuildQueryCommandForSQLWithParam(sqlstr, parameters)
            If Not blnOwnCon Then cmd.Transaction = objTrans
            dtreader = cmd.ExecuteReader
            ' Load reads every row of the result before the first one is taken.
            dt.Load(dtreader)
            dr = dt.Rows(0)
            Return dr
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
            Return Nothing
        Finally
            If blnOwnCon AndAlso Not IsNothing(objCon) Then
                objCon.Close()
                objCon.Dispose()
                objCon = Nothing
            End If
            If Not IsNothing(cmd) Then
                cmd.Dispose()
                cmd = Nothing
            End If
            If Not IsNothing(dtreader) Then
                dtreader.Close()
                dtreader = Nothing
            End If
            dt.Dispose()
            dt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a text command on objCon, which must be open. A Nothing array adds no parameters,
    ''' and a parameter object already in the collection is skipped, so one instance passed twice is
    ''' bound once. Errors are rethrown to the caller.
    ''' </summary>
    Private Function BuildQueryCommandForSQLWithParam(ByVal SQLString As String, ByVal parameters() As System.Data.IDataParameter) As OracleCommand
        Try
            Dim command As OracleCommand = objCon.CreateCommand()

            With command
                .CommandType = CommandType.Text
                .CommandText = SQLString
                .Parameters.Clear()
            End With
            If Not IsNothing(parameters) Then
                Dim parameter As OracleParameter
                For Each parameter In parameters
                    If Not command.Parameters.Contains(parameter) Then command.Parameters.Add(parameter)
                Next
            End If
            Return command
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
