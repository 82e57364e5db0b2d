''' <summary>
''' Records an audit trail for a business transaction in two stages. A first save with no
''' transaction ID and status Initiated asks the database for a new ID, stores it on the object and
''' writes the main row through GenLogging. A later instance built with that ID and status Success
''' or Failed writes the main row again, then lets the supplied ITransAuditLogDetails write
''' module-specific details. SaveTransAuditLog is the only public entry point; it drives the private
''' main-row save, which checks the ID/status combination and throws on a mismatch. Every failure
''' surfaces as an ApplicationException wrapping the cause.
''' </summary>
Public Class TransAuditLog

    Private strCVAuthenticationTokenId As String
    Private strCVTransactionId As String
    Private strCVTransDate As String
    Private strCVTransType As String
    Private strCVUserId As String
    Private strCVWorkflowGUID As String
    Private strCVRefno As String
    Private enumCVGCModule As TransAuditLogModule
    Private enumCVStatus As TransAuditLogStatus
    Private strCVNodeIndx As String
    Private strCVTransName As String
    Private strCVContextSourceType As String
    Private strCVUserRole As String
    ''' <summary>
    ''' Optional detail writer. When it is Nothing, SaveTransAuditLog saves only the main row, even
    ''' for Success or Failed.
    ''' </summary>
    Private objCVTransAuditLogDetails As ITransAuditLogDetails
    Private objCVDBUtil As New DbUtility.dbutil
    ''' <summary>
    ''' Runs the raw SELECTs that resolve the session ID, generate a new transaction ID and check
    ''' for the initiating row.
    ''' </summary>
    Private objCVDataObject As New DbUtility.DataObjectClass

    Public ReadOnly Property AuthenticationTokenId() As String
        Get
            Return strCVAuthenticationTokenId
        End Get
    End Property

    ''' <summary>
    ''' Empty after the Initiated constructor. It is filled during an Initiated save, before the
    ''' main row is written, and the caller reads it here to build the follow-up Success or Failed
    ''' instance.
    ''' </summary>
    Public ReadOnly Property TransactionID() As String
        Get
            Return strCVTransactionId
        End Get
    End Property

    Public ReadOnly Property TransDate() As String
        Get
            Return strCVTransDate
        End Get
    End Property

    Public ReadOnly Property TransType() As String
        Get
            Return strCVTransType
        End Get
    End Property

    Public ReadOnly Property UserId() As String
        Get
            Return strCVUserId
        End Get
    End Property

    Public ReadOnly Property WorkflowGUID() As String
        Get
            Return strCVWorkflowGUID
        End Get
    End Property

    Public ReadOnly Property ReferenceNumber() As String
        Get
            Return strCVRefno
        End Get
    End Property

    Public ReadOnly Property GCModule() As TransAuditLogModule
        Get
            Return enumCVGCModule
        End Get
    End Property

    ''' <summary>
    ''' Fixed at construction, with no way to change it afterwards, so each stage needs its own
    ''' TransAuditLog instance.
    ''' </summary>
    Public ReadOnly Property Status() As TransAuditLogStatus
        Get
            Return enumCVStatus
        End Get
    End Property

    Public ReadOnly Property NodeIndex() As String
        Get
            Return strCVNodeIndx
        End Get
    End Property

    Public ReadOnly Property TransName() As String
        Get
            Return strCVTransName
        End Get
    End Property

    Public ReadOnly Property ContextSourceType() As String
        Get
            Return strCVContextSourceType
        End Get
    End Property

    Public ReadOnly Property UserRole() As String
        Get
            Return strCVUserRole
        End Get
    End Property
    ''' <summary>
    ''' Constructor for the first stage. It takes no transaction ID and forces Status to Initiated,
    ''' so SaveTransAuditLog generates an ID and skips the detail writer.
    ''' </summary>
    Public Sub New(ByVal TransAuditLogDetails As ITransAuditLogDetails, _
                   ByVal AuthenticationTokenId As String, _
                   ByVal TransType As String, _
                   ByVal UserId As String, _
                   ByVal WorkflowGUID As String, _
                   ByVal ReferenceNo As String, _
                   ByVal GCModule As TransAuditLogModule, _
                   ByVal NodeIndex As String, _
                   ByVal TransName As String, _
                   ByVal ContextSourceType As String, _
                   ByVal UserRole As String, _
                   ByVal TransDate As String)

        objCVTransAuditLogDetails = TransAuditLogDetails
        strCVAuthenticationTokenId = AuthenticationTokenId
        strCVTransType = TransType
        strCVUserId = UserId
        strCVWorkflowGUID = WorkflowGUID
        strCVRefno = ReferenceNo
        enumCVGCModule = GCModule
        enumCVStatus = TransAuditLogStatus.Initiated
        strCVNodeIndx = NodeIndex
        strCVTransName = TransName
        strCVContextSourceType = ContextSourceType
        strCVUserRole = UserRole
        strCVTransDate = TransDate

    End Sub
    ''' <summary>
    ''' Constructor for a later stage. The caller supplies the ID from the Initiated save together
    ''' with Success or Failed. Passing Initiated with a non-empty ID, or Success/Failed with an
    ''' empty one, is rejected when saving.
    ''' </summary>
    Public Sub New(ByVal TransactionID As String, _
                   ByVal TransDate As String, _
                   ByVal Status As TransAuditLogStatus, _
                   ByVal TransAuditLogDetails As ITransAuditLogDetails, _
                   ByVal AuthenticationTokenId As String, _
                   ByVal TransType As String, _
                   ByVal UserId As String, _
                   ByVal WorkflowGUID As String, _
                   ByVal ReferenceNo As String, _
                   ByVal GCModule As TransAuditLogModule, _
                   ByVal NodeIndex As String, _
                   ByVal TransName As String, _
                   ByVal ContextSourceType As String, _
                   ByVal UserRole As String)

        objCVTransAuditLogDetails = TransAuditLogDetails
        strCVAuthenticationTokenId = AuthenticationTokenId
        strCVTransactionId = TransactionID
        strCVTransDate = TransDate
        strCVTransType = TransType
        strCVUserId = UserId
        strCVWorkflowGUID = WorkflowGUID
        strCVRefno = ReferenceNo
        enumCVGCModule = GCModule
        enumCVStatus = Status
        strCVNodeIndx = NodeIndex
        strCVTransName = TransName
        strCVContextSourceType = ContextSourceType
        strCVUserRole = UserRole

    End Sub
    ''' <summary>
    ''' Saves the main row first and only then the details, so details are never written when the
    ''' main-row save failed. For Initiated saves the detail writer is skipped entirely. The Catch
    ''' wraps everything, including the ApplicationExceptions raised just above, so callers always
    ''' receive an outer ApplicationException whose InnerException holds the specific message.
    ''' </summary>
    Public Sub SaveTransAuditLog()
        Try
            Dim blnLVMainTransAuditLogDetailsSaved As Boolean
            Dim blnLVTransAuditLogDetailsSaved As Boolean
            blnLVMainTransAuditLogDetailsSaved = SaveMainTransAuditLogDetails()
            If blnLVMainTransAuditLogDetailsSaved = False Then
                Throw New ApplicationException("Error from TransAuditLog.SaveTransAuditLog : Error while processing Audit Transaction Log")
            End If
            ' Details are written only for a continuation stage. TransactionID is passed so the
            ' detail rows carry the same ID as the main row.
            If Not Status = TransAuditLogStatus.Initiated Then
                If Not objCVTransAuditLogDetails Is Nothing Then
                    blnLVTransAuditLogDetailsSaved = objCVTransAuditLogDetails.SaveTransAuditLogDetails(TransactionID)
                    If blnLVTransAuditLogDetailsSaved = False Then
                        Throw New ApplicationException("Error from TransAuditLog.SaveTransAuditLog : Error while processing other details of Audit Transaction Log data for UW")
                    End If
                End If
            End If

        Catch ex As Exception
            Throw New ApplicationException("Error from TransAuditLog.SaveTransAuditLog : Error while processing Audit Transaction Log", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves a session ID from the authentication token, checks the ID/status pair, generates a
    ''' new transaction ID when initiating, then writes the main row through the GenLogging
    ''' singleton. Errors are collected into strLVErrorMsg, and when several apply the last one
    ''' assigned wins. Returns the Boolean from TransAuditLogMain. Any exception, including its own
    ''' validation error, is rethrown wrapped.
    ''' </summary>
    Private Function SaveMainTransAuditLogDetails() As Boolean
        Dim objLVGenLogging As GenLogging
        Dim objLVdatarow As DataRow
        Dim blnLVTransAuditLogMainSaved As Boolean = False
        Dim strLVSQLSelect As String = ""
        Dim strLVErrorMsg As String = ""
        Dim strLVTempSession As String = ""
        Dim strLVTempTransID As String = ""
        Try
            objLVGenLogging = GenLogging.Instance()
            'Session ID genetaion call
            strLVSQLSelect = "Select INS.FUNC_USER_SESSIONID_BY_TOKENID('" & Replace(AuthenticationTokenId, "'", "''") & "') from dual"
            ' Single quotes in the token were doubled above so it stays one SQL string literal.
            ' When no row comes back, the session stays an empty string and no error is raised;
            ' only the value "-1" counts as not found.
            objLVdatarow = objCVDataObject.getSQLDataRow(strLVSQLSelect)
            If Not IsNothing(objLVdatarow) Then
                strLVTempSession = objLVdatarow(0)
            End If
            ' An unknown token does not stop processing at once. The message is acted on only at
            ' the error check further down, and a later validation message can replace it.
            If strLVTempSession = "-1" Then
                strLVErrorMsg = "Error from TransAuditLog.SaveMainTransAuditLogDetails:Session ID not found by Authentication Token ID:" & AuthenticationTokenId
            End If
            'If Transaction ID is null or Empty,Generate only when it is New Transaction, Else throw Error.
            If TransactionID = "" Or IsNothing(TransactionID) Then
                ' With no ID, only Initiated is valid, and it gets a fresh ID from a database
                ' function. If that query returns no row, the ID stays empty.
                If Status = TransAuditLogStatus.Initiated Then
                    strLVSQLSelect = "Select INS.FUNC_NEW_AUDIT_TRANS_ID() from dual"
                    objLVdatarow = objCVDataObject.getSQLDataRow(strLVSQLSelect)
                    If Not IsNothing(objLVdatarow) Then
                        strLVTempTransID = objLVdatarow(0)
                    End If
                End If
                ' Success or Failed without an ID cannot be matched to an initiating row, so they
                ' are flagged.
                If Status = TransAuditLogStatus.Success Then
                    strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails:Without Transaction ID only Initiate Transaction is possible."
                End If
                If Status = TransAuditLogStatus.Failed Then
                    strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails: Without Transaction ID only Initiate Transaction is possible."
                End If
                If IsNothing(Status) Then
                    strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails: Without Transaction ID only Initiate Transaction is possible."
                End If
            End If
            'If Transaction ID is given , Main table will have already a row created for that given Transaction id. Do a update(only) of the data and save in Details Table
            If Not IsNothing(TransactionID) Then
                ' A non-empty ID means a continuation. Initiated is rejected, while Success and
                ' Failed reuse the given ID.
                If (IsNothing(TransactionID) = False) And (TransactionID <> "") Then
                    If Status = TransAuditLogStatus.Initiated Then
                        strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails: With Transaction ID only Save/Failed Transaction is possible."
                    End If
                    If Status = TransAuditLogStatus.Success Then
                        strLVTempTransID = TransactionID
                    End If
                    If Status = TransAuditLogStatus.Failed Then
                        strLVTempTransID = TransactionID
                    End If
                    If IsNothing(Status) Then
                        strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails: With Transaction ID only Save/Failed Transaction is possible."
                    End If
                    ' A continuation needs an existing row with this ID at STATUS 0, the numeric
                    ' value of TransAuditLogStatus.Initiated. A count of 0 means there is no such
                    ' row, and the save is rejected. If the query returns no row at all, the check
                    ' is skipped.
                    strLVSQLSelect = "Select  count(1) cnt  from  INS.CNFGTR_TRANS_AUDIT_LOG t where t.num_transaction_id='" & _
                                        Replace(TransactionID, "'", "''") & "' and t.STATUS=0"
                    objLVdatarow = objCVDataObject.getSQLDataRow(strLVSQLSelect)
                    If Not IsNothing(objLVdatarow) Then
                        If Not objLVdatarow("cnt") > 0 Then
                            strLVErrorMsg = "Invalid Input In TransAuditLog.SaveMainTransAuditLogDetails: Save/Failed Transaction is possible only after Initiation with Same Transaction ID "
                        End If
                    End If
                End If
            End If
            'If user provide input other than transactionid null and save/failed status.
            If strLVErrorMsg <> "" Then
                ' Any collected message aborts before anything is written. The throw is caught
                ' below and rewrapped, so the detailed text ends up in the InnerException.
                blnLVTransAuditLogMainSaved = False
                Throw New ApplicationException("Invalid Input while processing Audit Transaction Log" & Chr(13) & Chr(10) & strLVErrorMsg)
            End If
            ' The generated ID is stored on the instance before the main row is written. This way
            ' the TransactionID passed below, and read later by the caller, is the new one.
            If IsNothing(TransactionID) Or TransactionID = "" Then
                strCVTransactionId = strLVTempTransID
            End If

            ' Passes the resolved session, which may be empty, together with every property. The
            ' Boolean result is returned unchanged, and SaveTransAuditLog turns False into an
            ' exception.
            blnLVTransAuditLogMainSaved = objLVGenLogging.TransAuditLogMain(strLVTempSession, _
                                                         TransactionID, _
                                                         TransDate, _
                                                         TransType, _
                                                         UserId, _
                                                         WorkflowGUID, _
                                                         ReferenceNumber, _
                                                         Status, _
                                                         GCModule, _
                                                         NodeIndex, _
                                                         TransName, _
                                                         ContextSourceType, _
                                                         UserRole, _
                                                         LogType.Info)
            If blnLVTransAuditLogMainSaved = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            blnLVTransAuditLogMainSaved = False
            Throw New ApplicationException("Error from TransAuditLog.SaveMainTransAuditLogDetails : Error while processing Audit Transaction Log", ex)
        End Try
    End Function

End Class
