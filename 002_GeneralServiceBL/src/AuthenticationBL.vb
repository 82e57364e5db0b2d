Imports System.Data.OracleClient
Imports System.Text
Imports System.Configuration
Imports passwordUtility
Imports DbUtility
Imports System.Web

Friend Class AuthenticationBL

    ' [P] STRING CONSTANTS
    Private Const BATCH_IDENTIFIER_STRING As String = "BATCH-CONF-"
    ''' <summary>
    ''' This prefix is exactly 8 characters long, which is why ValidateWcfUser reads the session id
    ''' with Mid(Password, 9). Changing the prefix length means changing that offset too.
    ''' </summary>
    Private Const SLWCF_IDENTIFIER_STRING As String = "SL-CONF-"

    ' [R] CLASS ATTRIBUTES STRING
    Private intCVBatchValidityDays As Integer = 0
    Private intCVBatchValidityMins As Integer = 0
    ''' <summary>
    ''' Token produced by the last Authenticate call on this instance. "-1" is the failure marker
    ''' that Authenticate tests itself and that callers read through AuthenticationToken.
    ''' </summary>
    Private strCVAuthenticationToken As String = "-1"
    ''' <summary>
    ''' Set by LogAuthenticationDetails only when a new session log entry is written for a token.
    ''' Otherwise it keeps "-1" or the value from an earlier call.
    ''' </summary>
    Private strCVAuthenticationSessionId As String = "-1"
    Private Shared objCVAuthenticatedUsers As New Hashtable
    Private Shared objCVAuthUsersLoginTime As New Hashtable
    Private strCVAuthenticationError As String = ""
    ''' <summary>
    ''' Per-call trace text. StartAuthenticationTrack replaces it, the Track* helpers append lines
    ''' to it, and LogServiceTransaction hands it to the logger.
    ''' </summary>
    Private strCVAuthenticationTrack As New StringBuilder
    ''' <summary>
    ''' Last user id resolved by this instance. Authenticate sets it, and so do the batch and
    ''' service lookups, which overwrite it with the upper-cased id found in the database.
    ''' Authenticate's Finally block reports whichever value was set last.
    ''' </summary>
    Private strCVAuthenticatinUserId As String = ""
    Private blnCVConnStringInitiated As Boolean = False
    ''' <summary>
    ''' Set True by RetriveServiceToken when it reuses and refreshes an existing active token, so
    ''' Authenticate skips a second expiry check for that token. Nothing in this class sets it back
    ''' to False, so it stays True for later Authenticate calls on the same instance.
    ''' </summary>
    Private bExpirationChk As Boolean = False
    ''' <summary>
    ''' Single SQL builder reused by several methods, each of which clears it with Length = 0 before
    ''' appending. A method must execute its statement before calling another method that also uses
    ''' this builder, because that call empties it.
    ''' </summary>
    Private strCVAuthSQL As New StringBuilder
    ''' <summary>
    ''' strCVLoggedOn, strCVOfficeCode, strCVIP and strCVClientIP are filled only by the
    ''' eight-argument Authenticate overload. LogAuthenticationDetails passes strCVIP and
    ''' strCVClientIP on to the audit logger, so they stay empty when the four-argument overload is
    ''' called directly.
    ''' </summary>
    Private strCVLoggedOn As String
    Private strCVOfficeCode As String = "0"
    Private strCVIP As String = ""
    Private strCVClientIP As String = ""

#Region "Authentication Operations [Query]"

    ''' <summary>
    ''' The Collection of all authenticated User Ids
    ''' </summary>
    ''' <value>Hashtable</value>
    Private Shared ReadOnly Property AuthenticatedUsers() As Hashtable
        Get
            Return objCVAuthenticatedUsers
        End Get
    End Property

    Private Shared ReadOnly Property AuthUsersLoginTime() As Hashtable
        Get
            Return objCVAuthUsersLoginTime
        End Get
    End Property

    ''' <summary>
    ''' Returns the last generated Authentication Session Id
    ''' </summary>
    ''' <value>String</value>
    Friend ReadOnly Property AuthenticationSessionID() As String
        Get
            Return strCVAuthenticationSessionId
        End Get
    End Property

    ''' <summary>
    ''' Returns the last generated Authentication token.
    ''' Default value is NULL (-1).
    ''' </summary>
    ''' <value>String</value>
    Friend ReadOnly Property AuthenticationToken() As String
        Get
            ' Nothing or a blank value is normalised to "-1", so callers only ever have to test
            ' for one failure marker.
            If IsNothing(strCVAuthenticationToken) OrElse strCVAuthenticationToken.Trim = "" Then
                strCVAuthenticationToken = "-1"
            End If
            Return strCVAuthenticationToken
        End Get
    End Property

    ''' <summary>
    ''' Returns the complete list of error messages generated
    ''' </summary>
    ''' <value>String</value>
    Friend Property AuthenticationError() As String
        Get
            Return strCVAuthenticationError
        End Get
        Set(ByVal value As String)
            strCVAuthenticationError = value
        End Set
    End Property

    Private Property ConnectionString() As String
        Get
            ' Inside an ASP.NET request the connection string lives in application state under
            ' "con" and is shared by all requests. Outside a request the shared
            ' DataObjectClass.ConnectionString is used instead.
            If IsNothing(System.Web.HttpContext.Current) = False Then
                Return System.Web.HttpContext.Current.Application("con")
            Else
                Return DataObjectClass.ConnectionString
            End If
        End Get
        Set(ByVal Value As String)
            If IsNothing(System.Web.HttpContext.Current) = False Then
                System.Web.HttpContext.Current.Application("con") = Value
            End If
            ' The shared DataObjectClass.ConnectionString is updated in every case, not only
            ' outside a web request, so both stores hold the same value after a set.
            DataObjectClass.ConnectionString = Value
        End Set
    End Property

#End Region

#Region "Operations Dependent [Properties]"

    ''' <summary>
    ''' Defines the number of days after which the Token validation will expire.
    ''' A Batch registration uses 7 days when both days and minutes are 0.
    ''' </summary>
    ''' <value>Integer</value>
    Friend Property BatchValidityDays() As Integer
        Get
            Return intCVBatchValidityDays
        End Get
        Set(ByVal value As Integer)
            intCVBatchValidityDays = value
        End Set
    End Property

    ''' <summary>
    ''' Defines the number of minutes (in addition to the days) after which the Token validation will expire.
    ''' Default value is 0 minutes.
    ''' </summary>
    ''' <value>Integer</value>
    Friend Property BatchValidityMins() As Integer
        Get
            Return intCVBatchValidityMins
        End Get
        Set(ByVal value As Integer)
            intCVBatchValidityMins = value
        End Set
    End Property

#End Region

#Region "[Functional Tracking]"

    ''' <summary>
    ''' Entry points such as Initialize, Authenticate, IsAuthenticated, IsAuthorized and
    ''' GetAuthenticatedUser call this first, so the trace handed to the logger covers only the
    ''' current call.
    ''' </summary>
    Private Sub StartAuthenticationTrack()
        strCVAuthenticationTrack = New StringBuilder("")
    End Sub

    Friend Property AuthenticationTrack() As String
        Get
            Return strCVAuthenticationTrack.ToString
        End Get
        Set(ByVal value As String)
            ' Assigning to this property appends a new line rather than replacing the text. Every
            ' Track* helper relies on that to build the trace one entry at a time.
            strCVAuthenticationTrack.AppendLine(value)
        End Set
    End Property

#End Region

#Region "Operations: BATCH_IDENTIFIER_STRING based"

    ' PURPOSE: To initialize the ConnectionString attribute and to provide a test for the validity of the Connection
    '          String. Serves as the means to establish connection with the Database at the time of initializing the 
    '          Authentication Service.
    ' INPUTS:  None
    ' RETURN:  None            
    ' THROWN:  NONE
    Friend Shared Sub Initialize()
        ' A throwaway instance is used, so the only lasting effect of Initialize is the shared
        ' connection string that CheckInitializeConnection stores through the ConnectionString
        ' property.
        Dim objLVAuthBL As New AuthenticationBL
        Dim strLVConnString As String = Nothing
        Dim objLVLogType As LogType = LogType.Info
        Try
            objLVAuthBL.StartAuthenticationTrack()
            objLVAuthBL.TrackMethodCallParams("Initialize", Nothing)

            ' The local starts as Nothing, so CheckInitializeConnection either fills it from the
            ' shared connection string or builds a new one with GetConnString and stores it.
            objLVAuthBL.CheckInitializeConnection(strLVConnString)

        Catch ex As Exception
            objLVLogType = LogType.Error
            objLVAuthBL.AuthenticationError = ex.ToString
        Finally
            ' The transaction is logged only when error text exists. CheckInitializeConnection
            ' catches its own exceptions and records them through TrackMethodException, so its
            ' failures reach this branch as well as exceptions caught here.
            If Not objLVAuthBL.AuthenticationError = "" Then
                objLVAuthBL.LogServiceTransaction("NA", "Initialize", "NA", "NA", False, strLVConnString, objLVLogType)
            End If
        End Try
    End Sub

    ' PURPOSE: To validate User credentials of a given User for the given Context and
    '          returns a success (true) or failure (false)
    ' INPUTS:  UserID (String), Password (String), Context (String), ConnString (String)
    ' LOGIC:   1.  Determines the Authentication Type from the Password and the Context.
    '          2.  Validates the User for that Authentication Type.
    '          3.  For a Batch User, retrieves the Batch Access Token and checks its expiry.
    '              For other Users, registers (or reuses) a Service Token and checks its expiry.
    '          4.  Logs the transaction.
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Friend Function Authenticate(ByVal UserID As String, ByVal Password As String, ByVal Context As String, ByVal ConnString As String) As Boolean

        ' Returns True only when three things hold: the credential validates for its
        ' authentication type, the database date can be read, and a token other than "-1" is
        ' obtained. That token is then exposed through AuthenticationToken. The password prefix
        ' and the context together choose which validator and which token path are used.
        Dim blnLVValidUser As Boolean = False
        Dim objLVLogType As LogType
        Dim strLVAuthType As String = ""
        ' The trimmed, upper-cased id is used for most validators and for tracking. The batch
        ' branch and RegisterServiceToken receive the UserID argument as given, and the batch
        ' validator receives it trimmed but not upper-cased.
        Dim strLVUserID As String = UserID.Trim.ToUpper
        Dim strLVPassword As String = Password.Trim
        Dim hshLVAuthParams As New Hashtable

        ' Resetting first guarantees that any early failure leaves "-1" in AuthenticationToken
        ' rather than a token from an earlier call.
        Me.strCVAuthenticationToken = "-1"
        objLVLogType = LogType.Info

        Try
            StartAuthenticationTrack()
            strCVAuthenticatinUserId = strLVUserID
            TrackMethodCallParams("Authenticate", UserID, Context)
            ' The match is case-insensitive, because both sides are upper-cased before comparing
            ' against "USER ID=REINS". The choice only matters while no shared connection string
            ' exists. ConnString is passed ByRef to both initialisers, so a blank argument is
            ' replaced in this method's copy, and that filled value is what the validators and
            ' token methods below receive.
            If ConnString.ToUpper.Contains("User ID=reins".ToUpper) Then
                CheckInitializeConnectionRI(ConnString)
            Else
                CheckInitializeConnection(ConnString)
            End If

            ' Example: password "BATCH-CONF-..." gives "Batch" whatever the context; context "wcf"
            ' gives "Wcf"; context "Partner" comes back unchanged as "Partner".
            strLVAuthType = DetermineAuthType(strLVPassword, Context)

            Select Case strLVAuthType
                Case "Batch"
                    ' On the batch path the caller's user id is the batch id and the password is
                    ' the encrypted hash credential returned by RegisterBatchService.
                    blnLVValidUser = ValidateBatchUser(UserID.Trim, strLVPassword, ConnString)

                Case "Wcf"
                    blnLVValidUser = ValidateWcfUser(strLVUserID, strLVPassword, ConnString)

                Case "Remote"
                    blnLVValidUser = ValidateRemoteUser(strLVUserID, strLVPassword, ConnString)

                Case "Designer"
                    blnLVValidUser = ValidateDesignerUser(strLVUserID, strLVPassword, ConnString)

                Case "GC"
                    blnLVValidUser = ValidateGCUser(strLVUserID, strLVPassword, ConnString)

                ' This catches any context that DetermineAuthType returned unchanged. The named
                ' cases are tested first, so a context such as "gc", already normalised to "GC",
                ' takes the GC branch instead.
                Case Context
                    blnLVValidUser = ValidateExtUser(strLVUserID, strLVPassword, ConnString, Context)

            End Select
            ' The database date acts as a reachability check. If it comes back Nothing,
            ' authentication fails even when the credentials were valid.
            Dim strLVSysDate As String = GetSystemDateTime()
            Dim blnLVIsSysDate As Boolean = Not IsNothing(strLVSysDate)
            If blnLVValidUser And blnLVIsSysDate Then
                ' This GUID is only a default. Every branch of the Select below overwrites it, so
                ' it survives only if no branch matches.
                Dim strLVAuthToken As String = Guid.NewGuid.ToString

                Select Case strLVAuthType
                    Case "Batch"
                        strLVAuthToken = RetrieveBatchToken(UserID, strLVPassword, ConnString)
                        ' Worked example: the retrieved token "BATCH-CONF-B42-Q9z" becomes
                        ' "B42-Q9z", and its first "-" segment "B42" is the batch id whose
                        ' DAT_EXPIRY_DATE is checked. A batch id that itself contains "-" would be
                        ' cut at its first hyphen.
                        Dim strLVExpiryToken As String = strLVAuthToken.Replace(BATCH_IDENTIFIER_STRING, "")
                        Dim strLVExpiryBatchID = strLVExpiryToken.Split("-")(0)

                        Dim blncheckExpiry As Boolean = AuthTokenExpired(strLVExpiryBatchID, "Batch")
                        ' For an expired batch, the remark is written to the batch row and the
                        ' token becomes "-1", which makes the final result False.
                        If blncheckExpiry Then
                            ErrorLOGMaintain(strLVExpiryBatchID, "Invalid User - Authentication Token Expired", Me.AuthenticationError, strLVAuthType)
                            strLVAuthToken = "-1"
                        Else
                            ' When the batch has not expired, the token is retrieved again and
                            ' this second value becomes the result.
                            strLVAuthToken = RetrieveBatchToken(UserID, strLVPassword, ConnString)
                        End If

                    ' Every non-batch type, including any unrecognised context, gets a service
                    ' token in SERVICE_USER_AUTH keyed by user id and type.
                    Case "Wcf", "Remote", "Designer", "GC", Context
                        ' RegisterServiceToken returns a still-live active token for the same user
                        ' and type when one exists. Otherwise it inserts a new GUID token, and it
                        ' returns "-1" on a database error.
                        strLVAuthToken = RegisterServiceToken(UserID, strLVPassword, ConnString, strLVAuthType)
                        If strLVAuthToken <> "-1" Then
                            Dim blnLVCheckExpTime As Boolean = AuthTokenExpired(strLVAuthToken, strLVAuthType)
                            ' A token that came from the reuse path has already been checked and
                            ' refreshed (bExpirationChk is True), so only a newly inserted token
                            ' is checked here. AuthTokenExpired never reports a Designer token as
                            ' expired.
                            If blnLVCheckExpTime = True AndAlso bExpirationChk = False Then
                                ErrorLOGMaintain(strLVAuthToken, "Invalid User - Authentication Token Expired", Me.AuthenticationError, strLVAuthType)
                                ' An expired new token is deactivated before "-1" is returned. The
                                ' deactivation result is not used in the decision.
                                Dim blnLVCheckDeactivationStatus As Boolean = DeActivateServiceToken(strLVAuthToken, ConnString)
                                strLVAuthToken = "-1"
                            End If
                        End If
                End Select

                Me.strCVAuthenticationToken = strLVAuthToken
            End If

            ' Worked example: user valid, date read, but token "-1" gives True And True And Not
            ' True, which is False.
            blnLVValidUser = blnLVValidUser And blnLVIsSysDate And Not (Me.strCVAuthenticationToken = "-1")

            If blnLVValidUser = True Then
                ' An exception raised while writing the session log is caught by the Catch below.
                ' The assignment on the next line is then skipped and the function returns its
                ' default False, so a logging failure turns an otherwise valid login into a
                ' failure with token "-1".
                LogAuthenticationDetails(UserID, Me.strCVAuthenticationToken, Context)
            End If
            Authenticate = blnLVValidUser

        Catch ex As Exception
            objLVLogType = LogType.Error
            blnLVValidUser = False
            Me.strCVAuthenticationToken = "-1"
            TrackMethodException("Authenticate", ex, "AUTH_ME1")

        Finally
            ' The Finally block runs on success and on failure. It records the final token and the
            ' configured timeout in the trace, and it writes one transaction log entry for every
            ' call.
            TrackMethodCallValue("Authenticate", "TOKEN VALUE", Me.strCVAuthenticationToken)
            TrackMethodCallValue("Authenticate", "TIMEOUT VAL", ConfigurationManager.AppSettings.Get("LoggedUserTimeOut"))
            TrackMethodCallReturn("Authenticate", blnLVValidUser)
            LogServiceTransaction(strLVAuthType, "Authenticate", strCVAuthenticatinUserId, Me.strCVAuthenticationToken, False, ConnString, objLVLogType)
        End Try

    End Function


#End Region

#Region "Operations: Service Token based"

    ''' <summary>
    ''' Stores the caller's session details for LogAuthenticationDetails and then delegates to the
    ''' four-argument Authenticate. For the GC context only, any active GC token for the user is
    ''' deactivated first, so the inner call cannot reuse it and always registers a fresh token. An
    ''' exception here, before the inner call completes, leaves the default False as the result.
    ''' </summary>
    Friend Function Authenticate(ByVal UserID As String, ByVal Password As String, ByVal Context As String, ByVal ConnString As String, ByVal LoggedOn As String, ByVal OfficeCode As String, ByVal IP As String, ByVal ClientIP As String) As Boolean
        Dim objLVLogType = LogType.Info
        Me.strCVLoggedOn = LoggedOn
        Me.strCVOfficeCode = OfficeCode
        Me.strCVIP = IP
        Me.strCVClientIP = ClientIP
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow = Nothing

        Try
            ' The lookup matches the user id exactly, while the deactivation below compares
            ' upper-cased ids and does not depend on which row this query found.
            oRow = oDB.getSQLDataRow("SELECT TXT_AUTH_TOKEN FROM INS.SERVICE_USER_AUTH  WHERE NUM_IS_ACTIVE=1 AND TXT_USER_ID='" & SQLSafe(UserID) & "' AND AUTH_TYPE='" & SQLSafe(Context) & "'")
            If Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) Then
                If Context.ToUpper = "GC" Then
                    oDB.ExecuteSQL("UPDATE  INS.SERVICE_USER_AUTH SET NUM_IS_ACTIVE = 0 WHERE  UPPER(TXT_USER_ID) = '" & SQLSafe(UserID.ToUpper()) & "' AND AUTH_TYPE ='GC' and NUM_IS_ACTIVE=1 ")
                End If
            End If
            ' This resolves to the four-argument overload, which does its own tracking and logging
            ' and does not throw.
            Authenticate = Authenticate(UserID, Password, Context, ConnString)
        Catch ex As Exception
            objLVLogType = LogType.Error
            TrackMethodException("Authenticate", ex, "AUTH_TOKENUPDATE")
            ' Only a failure in this overload is logged here. A successful path is logged by the
            ' inner Authenticate.
            LogServiceTransaction(Context, "Authenticate(OverLoad)", UserID, "NA", False, ConnString, objLVLogType)

        Finally
            oDB = Nothing
            oRow = Nothing

        End Try

    End Function

#End Region

#Region "Helper Functions: Authentication"


    ''' <summary>
    ''' Closes the user's session log entry and deactivates the service token inside one database
    ''' transaction. Unlike most methods in this class, failures are rolled back and rethrown to the
    ''' caller instead of being swallowed.
    ''' </summary>
    Friend Sub LogOutUser(ByVal strLVUserId As String, ByVal strLVContext As String, ByVal strLVTokenId As String, ByVal strLVCNStr As String)
        ' The caller's connection string is used only to seed an empty shared connection string. A
        ' non-empty shared value wins over strLVCNStr.
        If IsNothing(ConnectionString) OrElse ConnectionString.Trim = "" Then
            ConnectionString = strLVCNStr
        End If
        If IsNothing(strLVUserId) = False AndAlso strLVUserId.Trim <> "" Then
            strLVUserId = strLVUserId.ToUpper
        End If

        Dim oDB As New DataObjectClass(ConnectionString)
        Dim strLVSQL As String = ""
        Dim oRowLV As DataRow = Nothing
        oDB.BeginTransaction()

        Try

            ' With no token supplied, one active token for the user and context is looked up.
            ' rownum = 1 takes a single row even when several are active.
            If IsNothing(strLVTokenId) OrElse strLVTokenId.Trim = "" Then
                strLVSQL = "select TXT_AUTH_TOKEN from INS.SERVICE_USER_AUTH where  rownum = 1 and  TXT_USER_ID ='" & SQLSafe(strLVUserId) & "'" + " And AUTH_TYPE ='" & SQLSafe(strLVContext) & "'" + "  And NUM_IS_ACTIVE =1"
                oRowLV = oDB.getSQLDataRow(strLVSQL)

                If IsNothing(oRowLV) = False AndAlso IsDBNull(oRowLV(0)) = False Then
                    strLVTokenId = oRowLV(0).ToString
                End If
            End If
            ' Setting loggedoff closes the session. ValidateWcfUser only accepts sessions whose
            ' LOGGEDOFF is still NULL, so a logged-out session no longer validates.
            strLVSQL = "Update  cnfgtr_user_log   set loggedoff = sysdate" + " " + " WHERE USERID = '" & SQLSafe(strLVUserId) & "' and " + " TOKENID = '" & SQLSafe(strLVTokenId) & "'"
            oDB.ExecuteSQL(strLVSQL)
            ' ExecuteSQL reports failures through ErrorMessage rather than throwing, so the error
            ' is converted into an exception here to force the rollback in the Catch block.
            If oDB.ErrorMessage <> "" Then Throw New Exception(oDB.ErrorMessage)
            strLVSQL = "UPDATE  INS.SERVICE_USER_AUTH" + " " + "SET NUM_IS_ACTIVE = 0" + " " + "WHERE    TXT_AUTH_TOKEN = '" & SQLSafe(strLVTokenId) & "'" + "   "
            oDB.ExecuteSQL(strLVSQL)
            If oDB.ErrorMessage <> "" Then Throw New Exception(oDB.ErrorMessage)
            oDB.CommitTransaction()

        Catch ex As Exception
            oDB.RollBackTransaction()
            Throw

        Finally
            oDB = Nothing
            oRowLV = Nothing

        End Try
    End Sub

    ' PURPOSE: To Determine the Authentication Type based on the Pasword (IdentifierKey) and the Context.
    ' INPUTS:  IdentifierKey (String), Context (String)
    ' LOGIC:   1.  If the Password string starts with the BATCH_IDENTIFIER_STRING ("BATCH-CONF-") string then,
    '              return the Authentication Type as Batch.
    '          2.  Else if the Context matches Wcf, Remote, Designer or GC (ignoring case), that
    '              Authentication Type is returned.
    '          3.  Otherwise the Context string is returned as the Authentication Type.
    ' RETURN:  "Batch" / "Wcf" / "Remote" / "Designer" / "GC" / Context
    ' THROWN:  NONE
    Private Function DetermineAuthType(ByVal IdentifierKey As String, ByVal Context As String) As String
        ' The batch prefix test is case-sensitive and takes priority over the context. Context
        ' comparisons ignore case, and the returned name uses the fixed casing the Select Case
        ' statements in Authenticate expect. A Nothing password or context throws, and the Catch
        ' returns "".
        TrackMethodCallParams("DetermineAuthType", Context)
        Try
            If IdentifierKey.StartsWith(BATCH_IDENTIFIER_STRING) Then
                DetermineAuthType = "Batch"
            ElseIf Context.ToUpper = "Wcf".ToUpper Then
                DetermineAuthType = "Wcf"
            ElseIf Context.ToUpper = "Remote".ToUpper Then
                DetermineAuthType = "Remote"
            ElseIf Context.ToUpper = "Designer".ToUpper Then
                DetermineAuthType = "Designer"
            ElseIf Context.ToUpper = "GC".ToUpper Then
                DetermineAuthType = "GC"
            Else
                DetermineAuthType = Context
            End If

        Catch ex As Exception
            TrackMethodException("DetermineAuthType", ex, "AUTH_ME2")
            DetermineAuthType = ""

        Finally

        End Try

    End Function

    ' PURPOSE: To Determine the Token Type based on the Authentication Parameters passed to check the validity
    '          of the User.
    ' INPUTS:  AuthParams (Hashtable)
    ' LOGIC:   1.  If UserId and TokenId are passed,
    '              a.  If the TokenId has BATCH_IDENTIFIER_STRING ("BATCH-CONF-") string as its prefix, 
    '                  then the Token Type is Batch
    '              b.  Else if the TokenId doesn't have the BATCH_IDENTIFIER_STRING as its prefix
    '                  and UserId is not present, then the Token Type is Wcf
    '              c.  Else if the TokenId doesn't have the BATCH_IDENTIFIER_STRING as its prefix
    '                  and UserId is present, then the Token Type is Intra-BC Remote
    '          2.  If UserId or TokenID is not passed,
    '              a.  Then do not check for Authentication.
    '                  Simply return the Token Type as NULL String
    ' RETURN:  "Batch" / "Wcf" / "Remote" / ""           
    ' THROWN:  NONE
    Private Function DetermineTokenType(ByVal AuthParams As Hashtable) As String
        ' Used by IsAuthenticated to classify a token before any database lookup. Keys are matched
        ' without regard to case, but Hashtable keys themselves are case-sensitive, so if both
        ' "UserId" and "USERID" are present, whichever the enumeration visits last wins.
        Dim hshValue As DictionaryEntry = Nothing
        Dim strUserID As String = Nothing
        Dim strTokenID As String = Nothing
        TrackMethodCallParams("DetermineAuthType")
        Try
            If Not IsNothing(AuthParams) AndAlso AuthParams.Count > 0 Then
                For Each hshValue In AuthParams
                    Select Case hshValue.Key.ToString.ToUpper
                        Case "UserId".ToUpper
                            If Not IsNothing(hshValue.Value) Then
                                strUserID = hshValue.Value.ToString
                            End If

                        Case "TokenId".ToUpper
                            If Not IsNothing(hshValue.Value) Then
                                strTokenID = hshValue.Value.ToString
                            End If
                    End Select
                Next
                ' Example: TokenId "BATCH-CONF-B42-Q9z" gives "Batch"; a GUID token with no UserId
                ' gives "Wcf"; the same token with a UserId gives "Remote"; no TokenId gives "".
                If Not IsNothing(strTokenID) Then
                    If strTokenID.StartsWith(BATCH_IDENTIFIER_STRING) Then
                        DetermineTokenType = "Batch"

                    ElseIf IsNothing(strUserID) Then
                        DetermineTokenType = "Wcf"
                    Else
                        DetermineTokenType = "Remote"
                    End If
                Else
                    DetermineTokenType = ""
                End If
            Else
                DetermineTokenType = ""
            End If

        Catch ex As Exception
            TrackMethodException("DetermineTokenType", ex, "AUTH_ME3")
            DetermineTokenType = ""

        Finally

        End Try

    End Function

    ' PURPOSE: To validate User credentials of a given User for the given Context and
    '          returns a success (true) or failure (false)
    ' INPUTS:  UserID (String), Password (String), ConnString (String)
    ' LOGIC:   1.  CAlls the ValidateRemoteUser to Validate the Designer User Credentials
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateDesignerUser(ByVal UserID As String, ByVal Password As String, ByVal ConnString As String) As Boolean
        ' The Designer credentials are validated exactly like Remote ones. Only the trace entry
        ' differs.
        TrackMethodCallParams("ValidateDesignerUser", UserID)
        Try
            Return ValidateRemoteUser(UserID, Password, ConnString)

        Catch ex As Exception
            TrackMethodException("ValidateDesignerUser", ex, "AUTH_ME4")
            Return False

        Finally

        End Try

    End Function

    ' PURPOSE: To validate User credentials of a given User for the given Context and
    '          returns a success (true) or failure (false)
    ' INPUTS:  UserID (String), Password (String), ConnString (String)
    ' LOGIC:   1.  CAlls the ValidateRemoteUser to Validate the GC User Credentials
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateGCUser(ByVal UserID As String, ByVal Password As String, ByVal ConnString As String) As Boolean
        ' The GC credentials are validated exactly like Remote ones. Only the trace entry differs.
        TrackMethodCallParams("ValidateGCUser", UserID)
        Try
            Return ValidateRemoteUser(UserID, Password, ConnString)

        Catch ex As Exception
            TrackMethodException("ValidateGCUser", ex, "AUTH_ME5")
            Return False

        Finally

        End Try

    End Function

    Private Function ValidateExtUser(ByVal UserID As String, ByVal Password As String, ByVal ConnString As String, ByVal Context As String) As Boolean
        ' The trace name is built from the context, so context "Partner" is traced as
        ' "ValidatePartnerUser". Validation itself is the Remote validation.
        TrackMethodCallParams("Validate" & Context & "User", UserID)
        Try
            Return ValidateRemoteUser(UserID, Password, ConnString)

        Catch ex As Exception
            TrackMethodException("Validate" & Context & "User", ex, "AUTH_ME5")
            Return False

        Finally

        End Try

    End Function

    ' PURPOSE: To validate User credentials of a given User for the given Context and
    '          returns a success (true) or failure (false)
    ' INPUTS:  UserID (String), Password (String), ConnString (String)
    ' LOGIC:   1.  A Password with the SLWCF_IDENTIFIER_STRING prefix is validated by ValidateWcfUser.
    '          2.  Otherwise calls DoLogin of the shared API class library to validate whether the User
    '              is a known valid User.
    '          3.  If DoLogin succeeds, retrieves the User Role from the shared API class library.
    '              If the validated User has a Role assigned to him, then the User is valid, otherwise invalid.
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateRemoteUser(ByVal UserID As String, ByVal Password As String, ByVal ConnString As String) As Boolean
        Dim objLVLogonClass As LOGON.ClsLogin
        Dim strLVUserRole As String
        Dim blnLVIsValidUser As Boolean = False

        ' A user is valid when DoLogin accepts the credentials and GetUserRole returns a non-blank
        ' role. Passwords carrying the SL-CONF- prefix skip the login check and are validated
        ' against an open session instead.
        TrackMethodCallParams("ValidateRemoteUser", UserID)

        objLVLogonClass = New LOGON.ClsLogin(ConnString)

        Try
            ' ValidateRemoteUser and ValidateWcfUser call each other, but the calls end after one
            ' hop: ValidateWcfUser tests the same prefix and takes its database branch for
            ' prefixed passwords, and for other passwords delegates back here, where the DoLogin
            ' branch is taken.
            If Password.StartsWith(SLWCF_IDENTIFIER_STRING) Then
                Return ValidateWcfUser(UserID, Password, ConnString)
            Else
                If objLVLogonClass.DoLogin(UserID, Password) Then
                    ' The role is fetched only after a successful DoLogin, so a failed login never
                    ' reaches the role check.
                    strLVUserRole = objLVLogonClass.GetUserRole(UserID)
                    If Not objLVLogonClass.ErrorText = "" Then
                        TrackMethodCallError("ValidateRemoteUser", "GetUserRole", objLVLogonClass.ErrorText, "AUTH-MT1")
                    End If
                    TrackMethodCallValue("ValidateRemoteUser", "USER ROLE", strLVUserRole)
                    ' Worked example: a role of "  " trims to blank, so the user is rejected even
                    ' though the password was accepted.
                    blnLVIsValidUser = Not (IsNothing(strLVUserRole) OrElse strLVUserRole.Trim = "")
                End If

                ' Error text from the login library is traced whether or not DoLogin succeeded.
                If Not objLVLogonClass.ErrorText = "" Then
                    TrackMethodCallError("ValidateRemoteUser", "DoLogin", objLVLogonClass.ErrorText, "AUTH-MT2")
                End If
            End If

        Catch ex As Exception
            TrackMethodException("ValidateBatchUser", ex, "AUTH_ME5")
            Return False

        Finally

        End Try
        ' The prefixed path returns directly above, so this return trace appears only for the
        ' DoLogin path.
        TrackMethodCallReturn("ValidateRemoteUser", blnLVIsValidUser)
        Return blnLVIsValidUser

    End Function

    ' PURPOSE: To validate a given User is a Valid Service User or not by validating his credentials.
    '          Returns a success (true) or failure (false)
    ' INPUTS:  UsserID (String), Password (String), ConnString (String)
    ' LOGIC:   1.  For a Password with the SLWCF_IDENTIFIER_STRING prefix, checks for an open session
    '              of the User in CNFGTR_USER_LOG with the Session Id that follows the prefix.
    '          2.  Otherwise the User is validated by ValidateRemoteUser.
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateWcfUser(ByVal UserID As String, ByVal Password As String, ByVal ConnString As String) As Boolean
        ' A prefixed password is accepted when the user has a session row in CNFGTR_USER_LOG with
        ' the session id taken from the password and no logoff time. Any other password falls back
        ' to the Remote validation.
        TrackMethodCallParams("ValidateWcfUser", UserID)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow = Nothing
        Dim strLVUsrChkSQL As String
        Try
            If (Password.StartsWith(SLWCF_IDENTIFIER_STRING)) Then
                TrackMethodCallValue("ValidateWcfUser", "SLWCF USER", "True")
                ' Mid is 1-based, so Mid(Password, 9) skips the 8-character SL-CONF- prefix. For
                ' example, "SL-CONF-77AB" yields the session id "77AB".
                strLVUsrChkSQL = "SELECT COUNT(1) FROM INS.CNFGTR_USER_LOG WHERE USERID='" & SQLSafe(UserID) & "' AND SESSIONID='" & SQLSafe(Mid(Password, 9)) & "' AND LOGGEDOFF IS NULL"

                oRow = oDB.getSQLDataRow(strLVUsrChkSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("ValidateWcfUser", "USERCHECK", oDB.ErrorMessage, "AUTH-DB1")
                End If
                ' No row or a count of 0 leaves the function result at its default False.
                If Not IsNothing(oRow) AndAlso CInt(oRow(0)) > 0 Then
                    ValidateWcfUser = True
                End If
            Else
                ValidateWcfUser = ValidateRemoteUser(UserID, Password, ConnString)
            End If

        Catch ex As Exception
            TrackMethodException("ValidateBatchUser", ex, "AUTH_ME6")

        Finally
            ' The database object is disposed in Finally, so it is released on every path,
            ' including the delegated one.
            oDB.Dispose()

        End Try
        TrackMethodCallReturn("ValidateWcfUser", ValidateWcfUser)
        Return ValidateWcfUser
    End Function

    ' PURPOSE: To validate the credentials of a given Batch and
    '          returns a success (true) or failure (false)
    ' INPUTS:  BatchID (String), BatchToken (String), ConnString (String)
    ' LOGIC:   1.  A SQL query is generated to retrieve the User ID for the given Batch ID from the
    '              BATCH_SERVICE_AUTH table. If no active entry exists, the function returns FALSE.
    '          2.  If the User is a valid active Batch User, the Batch Token (without the
    '              BATCH_IDENTIFIER_STRING) is decrypted with the Batch Secret Keys.
    '          3.  If an active entry exists for the Batch ID with the decrypted Hash Value,
    '              then the function returns TRUE, else FALSE.
    '          4.  All transactions are logged.
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateBatchUser(ByVal BatchID As String, ByVal BatchToken As String, ByVal ConnString As String) As Boolean
        ' Validates a batch login. The batch id must have an active registration, its user must be
        ' active in Cnfgtr_User_Mstr, and the password, once decrypted, must equal the stored
        ' TXT_HASH_VALUE on exactly one active row. The result stays at its default False whenever
        ' a step fails.
        TrackMethodCallParams("ValidateBatchUser", BatchID)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVChkSQL, strLVHashToken, strLVUserId As String

        Try
            strLVChkSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(BatchID) & "' AND NUM_IS_ACTIVE=1"

            oRow = oDB.getSQLDataRow(strLVChkSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("ValidateBatchUser", "FetchUserID", oDB.ErrorMessage, "AUTH-DB2")
            End If

            If Not IsNothing(oRow) Then
                ' The user id is upper-cased because GetBatchSecretKey2 derives the second key
                ' from it, and RegisterBatchService encrypted the credential with the upper-cased
                ' id. Any other casing would produce a different key.
                strLVUserId = oRow(0).ToString.ToUpper
                strCVAuthenticatinUserId = strLVUserId

                'IF BATCH USER IS VALID, STARTS BACK TRACKING FROM GENERATED HASHTOKEN TO ORIGINAL BATCHID.
                If BatchUserIsValid(strLVUserId, ConnString) Then

                    ' The prefix is stripped and the remainder decrypted back to the raw hash that
                    ' RegisterBatchService stored.
                    strLVHashToken = DecryptBatchHashCode(BatchID, strLVUserId, BatchToken.Replace(BATCH_IDENTIFIER_STRING, ""))

                    'CHECK DB FOR AN ENTRY AGAINST A BATCHID WITH ITS HASHTOKEN
                    strLVChkSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchID) & "' AND TXT_HASH_VALUE='" & SQLSafe(strLVHashToken) & "' AND NUM_IS_ACTIVE=1"

                    oRow = Nothing
                    oRow = oDB.getSQLDataRow(strLVChkSQL)
                    If Not oDB.ErrorMessage = "" Then
                        TrackMethodCallDBErr("ValidateBatchUser", "FetchHash", oDB.ErrorMessage, "AUTH-DB3")
                    End If

                    ' Exactly one matching active row is required: a count of 1 gives True, and 0
                    ' or any higher count gives False.
                    ValidateBatchUser = Not (IsNothing(oRow) OrElse Not (oRow("CNT") = 1))
                End If
            End If

        Catch ex As Exception
            TrackMethodException("ValidateBatchUser", ex, "AUTH_ME7")

        Finally
            ' The return value is traced in Finally, so it is recorded even after an exception.
            TrackMethodCallReturn("ValidateBatchUser", ValidateBatchUser)
            oDB.Dispose()

        End Try

    End Function

    ' PURPOSE: To check whether the passed Batch Service Access Token still exists in the application
    '          or not. Returns corresponding truth value.
    ' INPUTS:  AuthToken (String), ConnString (String)
    ' LOGIC:   1.  The BATCH_IDENTIFIER_STRING is removed from the token, and the Batch ID and the
    '              encrypted token are separated.
    '          2.  A SQL query retrieves the UserID of the active Batch ID from the BATCH_SERVICE_AUTH table.
    '          3.  If the User is a valid active Batch User, the token is decrypted with the Batch Secret Keys.
    '          4.  If an active entry exists for the Batch ID with the decrypted Service Access Token,
    '              the function returns True, else it returns false.
    '          5.  All transactions are logged.
    ' RETURN:  True / False            
    ' THROWN:  NONE
    Private Function ValidateBatchToken(ByVal AuthToken As String, ByVal ConnString As String) As Boolean
        ' Checks an access token of the form prefix + batch id + "-" + encrypted token. The batch
        ' must have an active registration for an active user, and the decrypted part must equal
        ' TXT_AUTH_TOKEN on exactly one active row.
        TrackMethodCallParams("ValidateBatchToken")
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim strLVAuthToken, strLVEncryptedAuthToken, strLVBatchId, strLVUserId As String

        Try
            ' Worked example: "BATCH-CONF-B42-Q9z" gives strLVBatchId "B42" and encrypted part
            ' "Q9z". The second Replace removes every "B42-" in the string, not only the first.
            strLVAuthToken = AuthToken.Replace(BATCH_IDENTIFIER_STRING, "")
            strLVBatchId = strLVAuthToken.Split("-")(0)
            strLVEncryptedAuthToken = AuthToken.Replace(BATCH_IDENTIFIER_STRING, "").Replace(strLVBatchId & "-", "")

            strLVSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(strLVBatchId) & "' AND NUM_IS_ACTIVE=1"
            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("ValidateBatchToken", "FetchUserID", oDB.ErrorMessage, "AUTH-DB4")
            End If

            If Not IsNothing(oRow) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strCVAuthenticatinUserId = strLVUserId

                'IF BATCH USER IS VALID, STARTS BACK TRACKING FROM GENERATED ORIGINAL BATCHID TO HASHTOKEN.
                If BatchUserIsValid(strLVUserId, ConnString) Then

                    ' The decrypted value is compared with the stored token that
                    ' ActivateBatchService generated.
                    strLVEncryptedAuthToken = DecryptBatchToken(strLVBatchId, strLVUserId, strLVEncryptedAuthToken)

                    'CHECK DB FOR AN ENTRY AGAINST A BATCHID WITH ITS SERVICE TOKEN
                    strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(strLVBatchId) & "' AND NOT TXT_AUTH_TOKEN IS NULL AND TXT_AUTH_TOKEN='" & SQLSafe(strLVEncryptedAuthToken) & "' AND NUM_IS_ACTIVE=1"

                    oRow = Nothing
                    oRow = oDB.getSQLDataRow(strLVSQL)
                    If Not oDB.ErrorMessage = "" Then
                        TrackMethodCallDBErr("ValidateBatchToken", "FetchToken", oDB.ErrorMessage, "AUTH-DB5")
                    End If

                    ValidateBatchToken = Not (IsNothing(oRow) OrElse Not (oRow("CNT") = 1))
                End If
            End If

        Catch ex As Exception
            TrackMethodException("ValidateBatchToken", ex, "AUTH_ME8")

        Finally
            TrackMethodCallReturn("ValidateBatchToken", ValidateBatchToken)
            oDB.Dispose()

        End Try

    End Function

    ' PURPOSE: To retrieve the Batch Service Access Token for a given Batch ID from the Database
    '          and return the Token value. Returns "-1" in case of any exceptions.
    ' INPUTS:  BatchId (String), AuthToken (String), ConnString (String)
    ' LOGIC:   1.  A SQL Query is generated to retrieve the UserID of the active Batch ID.
    '          2.  If (1) returns a UserID, the Batch Token is decrypted with the Batch Secret Keys.
    '          3.  A SQL query is generated to pick up the Batch Service Access Token from
    '              the BATCH_SERVICE_AUTH table for the Batch ID and the decrypted Hash Value. If it is
    '              returned, it is encrypted and pre-pended with the BATCH_IDENTIFIER_STRING (BATCH-CONF-)
    '              and the Batch ID to indicate that the token is a Batch Service Access Token.
    '              The returned Batch Token string is used by the calling module in all the future calls.
    ' RETURN:  BatchServiceAccessToken / "-1"            
    ' THROWN:  NONE
    Private Function RetrieveBatchToken(ByVal BatchId As String, ByVal AuthToken As String, ByVal ConnString As String) As String
        ' The AuthToken parameter is the encrypted hash credential, which is the batch password,
        ' not an access token. The result is the access token wrapped as prefix + batch id + "-" +
        ' encrypted token, or "-1". Unlike ValidateBatchUser, this method does not check that the
        ' user is active.
        TrackMethodCallParams("RetrieveBatchToken", BatchId)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL, strLVEncryptedAuthToken, strLVUserId As String
        RetrieveBatchToken = "-1"

        Try
            strLVSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND NUM_IS_ACTIVE=1"

            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("RetrieveBatchToken", "FetchUserID", oDB.ErrorMessage, "AUTH-DB6")
            End If

            If Not IsNothing(oRow) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strCVAuthenticatinUserId = strLVUserId

                ' The credential is decrypted with keys derived from the upper-cased user id
                ' stored on the batch row.
                strLVEncryptedAuthToken = DecryptBatchHashCode(BatchId, strLVUserId, AuthToken.Replace(BATCH_IDENTIFIER_STRING, ""))

                'CHECK DB FOR AN ENTRY AGAINST A BATCHID WITH ITS SERVICE TOKEN
                strLVSQL = "SELECT TXT_AUTH_TOKEN FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND TXT_HASH_VALUE='" & SQLSafe(strLVEncryptedAuthToken) & "' AND NUM_IS_ACTIVE=1"

                oRow = Nothing
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("RetrieveBatchToken", "FetchHash", oDB.ErrorMessage, "AUTH-DB7")
                End If

                ' Only an active row whose hash matches the decrypted credential supplies the
                ' token.
                If Not IsNothing(oRow) AndAlso Not IsNothing(oRow("TXT_AUTH_TOKEN")) Then
                    AuthToken = EncryptBatchToken(BatchId, strLVUserId, oRow("TXT_AUTH_TOKEN"))
                    ' This format is the one that ValidateBatchToken, BatchAuthTokenMatches,
                    ' GetBatchUserID and IsAuthenticated split on the first "-" after the prefix.
                    RetrieveBatchToken = BATCH_IDENTIFIER_STRING & BatchId & "-" & AuthToken
                End If
            End If

        Catch ex As Exception
            TrackMethodException("RetrieveBatchToken", ex, "AUTH_ME9")

        Finally
            TrackMethodCallReturn("RetrieveBatchToken", RetrieveBatchToken)
            oDB.Dispose()

        End Try

    End Function

    ' PURPOSE: To register a Batch for Batch Service Authentication and to Activate its Batch Service Access Token.
    ' INPUTS:  BatchId (String), UserId (String), ConnString (String)
    ' LOGIC:   1.  Checks that the User is a valid active Batch User.
    '          2.  Generates the Batch Hash Token from the Batch ID, the User ID and the current time.
    '          3.  Obtains the transaction date and the expiry date (BatchValidityDays / BatchValidityMins,
    '              7 days when both are 0) from the database.
    '          4.  Inserts a new record in the BATCH_SERVICE_AUTH table, or updates the existing one,
    '              with the Batch Hash Token and the IS_ACTIVE switch OFF.
    '          5.  If the operation is successful, activates the Batch Service Access Token by calling
    '              ActivateBatchService() and returns the encrypted Batch Hash Token prefixed with
    '              the BATCH_IDENTIFIER_STRING.
    ' RETURN:  BatchHashToken / "-1"            
    ' THROWN:  NONE
    Friend Function RegisterBatchService(ByVal BatchId As String, ByVal UserId As String, ByVal ConnString As String) As String
        ' Creates or resets the single BATCH_SERVICE_AUTH row for a batch, activates it with a new
        ' access token, and returns the login credential: the prefix plus the encrypted hash, with
        ' no batch id segment. The client later passes the batch id as user id and this credential
        ' as password to Authenticate. Any failure returns "-1".
        TrackMethodCallParams("RegisterBatchService", BatchId, UserId)

        ' ConnString is ByVal here, but CheckInitializeConnection takes it ByRef, so a blank
        ' argument is replaced with the shared connection string for the rest of this method.
        CheckInitializeConnection(ConnString)
        Dim oDB As New DataObjectClass(ConnString)
        Dim strLVTransDate, strLVHashToken, strLVAuthToken, strLVSQL As String
        Dim intLVRecNums, intLVRows As Integer
        Dim oRow, oRowExpiry As DataRow
        Dim strLVExpDate, strLVExisExpDate As String
        Dim strLVTransID, strLVExistTransID As String

        RegisterBatchService = "-1"

        Try
            ' The Nothing tests use And, so all of them are evaluated before AndAlso. Trim
            ' therefore only runs when both ids are present.
            If (Not IsNothing(BatchId) And Not IsNothing(UserId)) AndAlso (Not BatchId.Trim = "" And Not UserId.Trim = "") Then
                BatchId = BatchId.Trim
                UserId = UserId.Trim.ToUpper

                'IF CONDITION FOR BATCH USER VALIDATION
                If Not BatchUserIsValid(UserId, ConnString) Then
                    RegisterBatchService = "-1"
                    Exit Function
                End If

                strLVAuthToken = "-1"
                strLVExistTransID = "9999999999"
                ' These values are placeholders. strLVTransDate is replaced below with the
                ' database time when the date query returns a row. strLVExpDate only feeds the
                ' hash and uses the 12-hour hh format.
                strLVTransDate = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss")
                strLVTransID = "BATCH-REGN"
                strLVExpDate = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss")
                strLVHashToken = "-1"
                strLVExisExpDate = ""
                ' The hash input combines batch id, user id, "BATCH-REGN" and the current local
                ' time, all upper-cased. Because the time is included, each registration stores a
                ' new TXT_HASH_VALUE, and a re-registration makes the previous credential stop
                ' matching.
                strLVHashToken = HCodeDll.HashClass.HCode(UCase(BatchId & UserId & strLVTransID & strLVExpDate))

                ' The count ignores the active flag, so an inactive row is updated rather than
                ' duplicated. This keeps one row per batch id.
                strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchId) & "'"

                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("RegisterBatchService", "Counting Batch Service Tokens", oDB.ErrorMessage, "AUTH-DB16")
                End If
                If IsNothing(BatchValidityDays) Then
                    BatchValidityDays = 0
                End If

                If IsNothing(BatchValidityMins) Then
                    BatchValidityMins = 0
                End If

                ' Worked example: days 0 and minutes 0 become 7 days; days 0 and minutes 30 are
                ' kept, giving a 30-minute validity.
                If BatchValidityDays = 0 AndAlso BatchValidityMins = 0 Then
                    BatchValidityDays = 7
                    BatchValidityMins = 0
                End If

                ' Both the transaction date and the expiry date come from the database clock, so
                ' they agree with the sysdate comparisons in AuthTokenExpired.
                strLVSQL = "Select to_char(sysdate,'dd/mm/yyyy HH24:MI:SS'),INS.GET_FUTURE_DATE(" & BatchValidityDays & "," & BatchValidityMins & " ) From Dual"
                oRowExpiry = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("RegisterBatchService", "Getting Expiry Date of the Token", oDB.ErrorMessage, "AUTH-DB18")
                End If

                If Not IsNothing(oRowExpiry) Then
                    ' A NULL from the database becomes "" and is then passed to TO_DATE in the
                    ' statement below.
                    strLVTransDate = IIf(IsDBNull(oRowExpiry(0)) = True, "", oRowExpiry(0))
                    strLVExisExpDate = IIf(IsDBNull(oRowExpiry(1)) = True, "", oRowExpiry(1))
                End If

                strLVSQL = ""

                ' If the count query returned no row, nothing is written and the result stays
                ' "-1".
                If Not IsNothing(oRow) Then
                    If oRow("CNT") = 0 Then
                        'INSERT BATCH TOKEN DETAILS INTO BATCH_SERVICE_AUTH
                        strLVSQL = String.Concat("INSERT INTO INS.BATCH_SERVICE_AUTH (TXT_BATCH_ID,TXT_USER_ID,TXT_HASH_VALUE,TXT_AUTH_TOKEN,NUM_IS_ACTIVE,DAT_INSERT_DATE,NUM_INSERT_TRANS_ID,DAT_EXPIRY_DATE)",
                                 "VALUES('", SQLSafe(BatchId), "','", SQLSafe(UserId), "','", strLVHashToken, "',",
                                 "NULL", ",0,",
                                 "TO_DATE('", strLVTransDate, "','DD/MM/YYYY HH24:MI:SS')", ",'", strLVExistTransID, "'", ",TO_DATE ('", strLVExisExpDate, "', 'DD/MM/YYYY HH24:MI:SS'))")

                        ' The row is inserted inactive with a NULL access token.
                        ' ActivateBatchService then generates the token and sets the active flag,
                        ' and only after both succeed is the credential built.
                        intLVRecNums = oDB.ExecuteSQL(strLVSQL)
                        If intLVRecNums = 0 Or Not oDB.ErrorMessage = "" Then
                            TrackMethodCallDBErr("RegisterBatchService", "Inserting Batch Service Token Details", oDB.ErrorMessage, "AUTH-DB19")
                        ElseIf ActivateBatchService(BatchId, ConnString) Then
                            strLVAuthToken = BATCH_IDENTIFIER_STRING & EncryptBatchHashCode(BatchId, UserId, strLVHashToken)
                        Else
                            ' A failed activation on the insert path is reported through
                            ' AuthenticationError, and the result stays "-1".
                            AuthenticationError = "Error Activating Batch Service! " + oDB.ErrorMessage
                        End If

                    Else
                        ' The existing row is reset in place: new user, new hash, NULL token,
                        ' inactive flag, and a new expiry. Earlier credentials and access tokens
                        ' stop matching until activation stores the new token.
                        strLVSQL = String.Concat("UPDATE INS.BATCH_SERVICE_AUTH SET",
                                                 " TXT_USER_ID='", SQLSafe(UserId), "',",
                                                 "TXT_HASH_VALUE='", strLVHashToken, "',",
                                                 "TXT_AUTH_TOKEN=", "NULL", ",",
                                                 "NUM_IS_ACTIVE=0,",
                                                 "DAT_MODIFY_DATE=TO_DATE('", strLVTransDate, "','DD/MM/YYYY HH24:MI:SS'),",
                                                 "NUM_MODIFY_TRANS_ID='", strLVExistTransID, "',",
                                                 "DAT_EXPIRY_DATE=TO_DATE ('", strLVExisExpDate, "', 'DD/MM/YYYY HH24:MI:SS')",
                                                 " WHERE TXT_BATCH_ID='", SQLSafe(BatchId), "'")
                        intLVRows = oDB.ExecuteSQL(strLVSQL)
                        If intLVRows = 0 Or Not oDB.ErrorMessage = "" Then
                            TrackMethodCallDBErr("RegisterBatchService", "Updating Batch Service Token Details", oDB.ErrorMessage, "AUTH-DB20")
                        ElseIf ActivateBatchService(BatchId, ConnString) Then
                            strLVAuthToken = BATCH_IDENTIFIER_STRING & EncryptBatchHashCode(BatchId, UserId, strLVHashToken)
                        End If
                    End If
                End If
                ' strLVAuthToken is still "-1" unless activation succeeded on one of the two
                ' paths.
                RegisterBatchService = strLVAuthToken
            Else
                RegisterBatchService = "-1"
            End If

        Catch ex As Exception
            TrackMethodException("RegisterBatchService", ex, "AUTH_ME18")
            RegisterBatchService = "-1"

        Finally
            oDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Moves DAT_MODIFY_DATE to the database time. AuthTokenExpired measures the timeout from this
    ''' column, so each successful refresh restarts the timeout window. The method returns True
    ''' whenever there is no database error, even if no row matched the token.
    ''' </summary>
    Private Function UpdateServiceTokenTimeStamp(ByVal TokenId As String, ByVal ConnString As String) As Boolean
        TrackMethodCallParams("UpdateServiceTokenTimeStamp")
        Dim oDB As New DataObjectClass(ConnString)
        Dim oLVRows As Integer
        Dim dateLVSysDate As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
        oLVRows = 0
        UpdateServiceTokenTimeStamp = False
        Try

            ' The shared SQL builder is cleared before use, because other methods leave their own
            ' statements in it.
            strCVAuthSQL.Length = 0
            strCVAuthSQL.Append("UPDATE INS.SERVICE_USER_AUTH SET DAT_MODIFY_DATE=(SELECT SYSDATE FROM DUAL)")
            strCVAuthSQL.Append("WHERE TXT_AUTH_TOKEN='" + SQLSafe(TokenId) & "'")

            oLVRows = oDB.ExecuteSQL(strCVAuthSQL.ToString)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("UpdateServiceTokenTimeStamp", "Update SERVICE_USER_AUTH Table", oDB.ErrorMessage, "AUTH-DB8")
                Exit Function
            End If
            Return True
        Catch ex As Exception
            UpdateServiceTokenTimeStamp = False
            TrackMethodException("UpdateServiceTokenTimeStamp", ex, "AUTH_ME40")
        Finally
            oDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the user's active token of the given type if it has not expired, refreshing its
    ''' timestamp and setting bExpirationChk. It returns "" when there is no such token, when the
    ''' token has expired (it is deactivated first), or when the refresh fails. On "" the caller
    ''' inserts a new token.
    ''' </summary>
    Private Function RetriveServiceToken(ByVal Id As String, ByVal AuthToken As String, ByVal ConnString As String, ByVal AuthType As String) As String
        TrackMethodCallParams("RetriveServiceToken", Id, AuthType)
        Dim strLVExistToken As String = ""
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow

        Dim strLVExpToken As String = ""
        Try
            strCVAuthSQL.Length = 0
            strCVAuthSQL.Append("SELECT TXT_AUTH_TOKEN FROM INS.SERVICE_USER_AUTH ")
            ' Only active rows are considered, so Designer tokens, which are inserted inactive,
            ' are never reused here.
            strCVAuthSQL.Append(" WHERE NUM_IS_ACTIVE=1 AND TXT_USER_ID='" & SQLSafe(Id) & "' AND AUTH_TYPE='" & SQLSafe(AuthType) & "'")

            oRow = oDB.getSQLDataRow(strCVAuthSQL.ToString)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("RetrieveBatchToken", "Fetch Active Service Token for the user", oDB.ErrorMessage, "AUTH-DB10")
            End If

            If Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) Then
                strLVExpToken = oRow(0).ToString
            ElseIf Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(1)) Then
                strLVExpToken = oRow(1).ToString
            End If

            If Not strLVExpToken = "" Then
                ' The AuthType passed in selects the expiry rule: the LoggedUserTimeOut window for
                ' service types, and never expired for Designer.
                Dim blnLVExpToken As Boolean = AuthTokenExpired(strLVExpToken, AuthType)
                If blnLVExpToken Then
                    Dim blnLVRetriveStatus = DeActivateServiceToken(strLVExpToken, ConnString)
                    strLVExistToken = ""
                Else
                    ' If this refresh fails, the old token stays active but is not returned, and
                    ' RegisterServiceToken inserts a new one alongside it.
                    Dim blnLVUpdateStatus = UpdateServiceTokenTimeStamp(strLVExpToken, ConnString)
                    If blnLVUpdateStatus = True Then
                        strLVExistToken = strLVExpToken
                        bExpirationChk = True
                    End If
                End If
            End If

        Catch ex As Exception
            TrackMethodException("RetriveServiceToken", ex, "AUTH_ME11")
        Finally
            oDB.Dispose()
        End Try

        Return strLVExistToken

    End Function

    ''' <summary>
    ''' Reuses a live active token when RetriveServiceToken finds one; otherwise inserts a new GUID
    ''' token for the user and type. Returns "-1" on a database error. Id is stored as received, so
    ''' Authenticate's untrimmed, non-upper-cased UserID ends up in TXT_USER_ID.
    ''' </summary>
    Private Function RegisterServiceToken(ByVal Id As String, ByVal AuthToken As String, ByVal ConnString As String, ByVal AuthType As String) As String
        TrackMethodCallParams("RegisterServiceToken", Id, AuthType)
        Dim oDB As New DataObjectClass(ConnString)
        Dim strLVNewToken As String
        Dim strLVExistToken As String
        Dim strLVExpToken As String
        Dim intLVRecNums As Integer
        Dim dteLVTransDate As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
        Dim strLVExistTransID As String = "9999999999"
        Dim strLVExistExpDate As String = ""
        ' Designer tokens are inserted inactive. RetriveServiceToken only reads active rows, so
        ' each Designer login creates a new row. IsAuthenticated does not filter on the active
        ' flag, and AuthTokenExpired returns False for Designer, so these tokens still validate.
        Dim strIsActive As String = If(AuthType = "Designer", "0", "1")
        RegisterServiceToken = "-1"

        Try
            strLVExpToken = RetriveServiceToken(Id, AuthToken, ConnString, AuthType)
            If Not strLVExpToken = "" Then
                strLVExistToken = strLVExpToken
                Return strLVExistToken
            End If
            strLVNewToken = Guid.NewGuid.ToString

            strCVAuthSQL.Length = 0
            strCVAuthSQL.Append("INSERT INTO INS.SERVICE_USER_AUTH ")
            strCVAuthSQL.Append("(TXT_USER_ID,TXT_AUTH_TOKEN,NUM_IS_ACTIVE,DAT_INSERT_DATE,DAT_MODIFY_DATE,AUTH_TYPE) ")
            ' Both dates are set to sysdate, so a new token's timeout window starts at insertion.
            strCVAuthSQL.Append("VALUES('" & SQLSafe(Id) & "','" & strLVNewToken & "','" & strIsActive & "',(SELECT SYSDATE FROM DUAL),(SELECT SYSDATE FROM DUAL),'" & SQLSafe(AuthType) & "')")

            intLVRecNums = oDB.ExecuteSQL(strCVAuthSQL.ToString)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("RegisterServiceToken", "Insert Service Token Details", oDB.ErrorMessage, "AUTH-DB11")
                ' Exit Function here returns the initial "-1".
                Exit Function
            End If
            Return strLVNewToken

        Catch ex As Exception
            TrackMethodException("RegisterServiceToken", ex, "AUTH_ME12")

        Finally
            oDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns True whenever the update raised no database error, which includes the case where no
    ''' row carried the token.
    ''' </summary>
    Friend Function DeActivateServiceToken(ByVal TokenId As String, ByVal ConnString As String) As Boolean
        Dim oDB As New DataObjectClass(ConnString)
        DeActivateServiceToken = False
        Try

            TrackMethodCallParams("DeActivateServiceToken")
            strCVAuthSQL.Length = 0
            strCVAuthSQL.Append("UPDATE INS.SERVICE_USER_AUTH SET NUM_IS_ACTIVE=0 ")
            strCVAuthSQL.Append("WHERE TXT_AUTH_TOKEN='" + SQLSafe(TokenId) + "'")
            Dim intLVRows As Integer = oDB.ExecuteSQL(strCVAuthSQL.ToString)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("DeActivateServiceToken", "DeActivating Service Token", oDB.ErrorMessage, "AUTH-DB12")
            End If
            If oDB.ErrorMessage = "" Then
                DeActivateServiceToken = True
            End If

        Catch ex As Exception
            DeActivateServiceToken = False
            TrackMethodException("DeActivateServiceToken", ex, "AUTH_ME13")
        Finally
            oDB.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Resolves an active service token to its upper-cased user id, recording the id in
    ''' strCVAuthenticatinUserId. Returns "" when no active user id is found.
    ''' </summary>
    Private Function GetServiceUserID(ByVal AuthToken As String, ByVal ConnString As String) As String
        TrackMethodCallParams("GetServiceUserID")
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim strLVUserId As String

        GetServiceUserID = ""

        Try
            strLVSQL = "SELECT TXT_USER_ID FROM INS.SERVICE_USER_AUTH WHERE TXT_AUTH_TOKEN='" & SQLSafe(AuthToken) & "' AND NUM_IS_ACTIVE=1"

            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("GetServiceUserID", "FetchUserID", oDB.ErrorMessage)
            End If
            If Not IsNothing(oRow) And Not IsDBNull(oRow(0)) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strCVAuthenticatinUserId = strLVUserId
                GetServiceUserID = strLVUserId
            End If

        Catch ex As Exception
            TrackMethodException("GetServiceUserID", ex, "AUTH_ME40")

        Finally
            TrackMethodCallReturn("GetServiceUserID", GetServiceUserID)
            oDB.Dispose()

        End Try

    End Function

#End Region

#Region "Authentication Query: Client Accessible Operations"

    ''' <summary>
    ''' Checks a token supplied in AuthParams, reading the keys UserId, TokenId and Method without
    ''' regard to case. Batch tokens are checked against the batch expiry and stored access token.
    ''' Other tokens are checked against the timeout and refreshed on success. With no TokenId the
    ''' result stays False and a failed transaction is logged.
    ''' </summary>
    Friend Function IsAuthenticated(ByVal AuthParams As Hashtable, ByVal ConnString As String) As Boolean
        Dim hshValue As DictionaryEntry
        Dim strLVMsgId As String = Nothing
        Dim strLVUserID As String = Nothing
        Dim strLVTokenID As String = Nothing
        Dim strLVAuthType As String = Nothing
        Dim strLVQuery As String
        Dim oRow As DataRow
        Dim objLVLogType As LogType = LogType.Info
        Dim blnLVAuthenticated As Boolean = False

        StartAuthenticationTrack()
        CheckInitializeConnection(ConnString)

        Dim oDB As New DataObjectClass(ConnString)

        Try
            If Not IsNothing(AuthParams) AndAlso AuthParams.Count > 0 Then
                For Each hshValue In AuthParams
                    Select Case hshValue.Key.ToString.ToUpper
                        Case "UserId".ToUpper
                            If Not IsNothing(hshValue.Value) Then
                                strLVUserID = hshValue.Value.ToString.ToUpper
                            End If

                        Case "TokenId".ToUpper
                            If Not IsNothing(hshValue.Value) Then
                                strLVTokenID = hshValue.Value.ToString
                            End If
                        Case "Method".ToUpper
                            If Not IsNothing(hshValue.Value) Then
                                strLVMsgId = hshValue.Value.ToString
                            End If
                    End Select
                Next


            End If

            If Not IsNothing(strLVTokenID) Then
                ' DetermineTokenType reads the same hashtable again. Only the batch prefix decides
                ' the branch here; any other token type is resolved from the database row below.
                strLVAuthType = DetermineTokenType(AuthParams)
                If (strLVAuthType = "Batch") Then

                    ' Worked example: "BATCH-CONF-B42-Q9z" gives batch id "B42", whose
                    ' DAT_EXPIRY_DATE decides expiry before the token itself is verified.
                    Dim strLVExpiryTokenID As String = strLVTokenID.Replace(BATCH_IDENTIFIER_STRING, "")
                    Dim strLVExpiryBatchID = strLVExpiryTokenID.Split("-")(0)
                    Dim blnCheckExpiry As Boolean = AuthTokenExpired(strLVExpiryBatchID, "Batch")
                    If blnCheckExpiry Then
                        ErrorLOGMaintain(strLVExpiryBatchID, "Invalid User: Authentication Token Expired", Me.AuthenticationError, strLVAuthType)
                        IsAuthenticated = False
                    Else

                        IsAuthenticated = ValidateBatchToken(strLVTokenID, ConnString)
                    End If
                Else

                    ' This lookup has no NUM_IS_ACTIVE filter, so inactive Designer tokens are
                    ' found too. The AUTH_TYPE from the row replaces the type guessed by
                    ' DetermineTokenType.
                    strLVQuery = "SELECT TXT_USER_ID,AUTH_TYPE FROM INS.SERVICE_USER_AUTH WHERE TXT_AUTH_TOKEN='" & SQLSafe(strLVTokenID) & "'"

                    oRow = oDB.getSQLDataRow(strLVQuery)
                    If Not oDB.ErrorMessage = "" Then
                        TrackMethodCallDBErr("GetServiceUserID", "FetchUserID", oDB.ErrorMessage)
                    End If
                    If Not IsNothing(oRow) And Not IsDBNull(oRow(0)) Then
                        strLVUserID = oRow(0).ToString.ToUpper
                        strLVAuthType = oRow(1).ToString
                    End If


                    If Not IsNothing(strLVTokenID) Then
                        Dim blnCheckExpiry As Boolean = AuthTokenExpired(strLVTokenID, strLVAuthType)
                        ' An expired token gets a remark and is deactivated, so later checks fail
                        ' even if the timeout setting is raised.
                        If blnCheckExpiry Then
                            ErrorLOGMaintain(strLVTokenID, "Invalid User - Authentication Token Expired", Me.AuthenticationError, strLVAuthType)
                            Dim blnLVRetriveStatus = DeActivateServiceToken(strLVTokenID, ConnString)
                            IsAuthenticated = False
                        Else
                            ' A live token is refreshed, which extends its window. The result is
                            ' whether that refresh ran without a database error.
                            IsAuthenticated = UpdateServiceTokenTimeStamp(strLVTokenID, ConnString)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            objLVLogType = LogType.Error
            IsAuthenticated = False
            TrackMethodException("IsAuthenticated", ex, "AUTH_ME39")
        Finally
            TrackMethodCallValue("IsAuthenticated", "SYS TIME", GetSystemDateTime)
            ' Only batch checks and failed checks write a transaction log entry. Successful
            ' service-token checks produce none.
            If strLVAuthType = "Batch" Or IsAuthenticated = False Then
                LogServiceTransaction(strLVAuthType, strLVMsgId, strLVUserID, strLVTokenID, IsAuthenticated, ConnString, objLVLogType)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one of the named sections (comma-separated names) is granted to
    ''' one of the user's groups. A batch token in place of the user id is first resolved to the
    ''' batch's user. Every call is logged, whatever the outcome.
    ''' </summary>
    Friend Function IsAuthorized(ByVal UserID As String, ByVal Section As String, ByVal Context As String, ByVal ConnString As String) As Boolean
        Dim strLVAuthorized As Boolean
        Dim objLVLogType As LogType
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVQuery As String

        objLVLogType = LogType.Info

        StartAuthenticationTrack()
        TrackMethodCallParams("IsAuthorized", UserID)
        CheckInitializeConnection(ConnString)

        ' A batch token is replaced by the user id registered for its batch. If no user id is
        ' found, the id becomes blank and the check below leaves the result False.
        If Not IsNothing(UserID) AndAlso UserID.StartsWith(BATCH_IDENTIFIER_STRING) Then
            UserID = GetBatchUserID(UserID, ConnString)
        End If

        Try
            If Not IsNothing(UserID) AndAlso Not IsNothing(Section) AndAlso Not UserID.Trim = "" AndAlso Not Section.Trim = "" Then
                UserID = UserID.Trim.ToUpper
                ' Worked example: " quotes,claims, " becomes "QUOTES,CLAIMS". Outer spaces and
                ' commas are trimmed, single quotes removed and the rest upper-cased. Entries are
                ' not trimmed one by one, so a space after a comma stays part of the compared
                ' name.
                Section = Section.Trim.Trim(",").Replace("'", "").ToUpper

                ' The query counts privilege-type 'P' nodes that are shown in the module map and
                ' granted to any of the user's groups. It excludes nodes listed in
                ' cnfgtr_dir_prod_map and products listed for those groups in
                ' cnfgtr_priv_grp_prod_mop. The final condition on node name is appended below.
                strLVQuery = "SELECT count(1) FROM confsys.cnfgtr_node_mstr a, confsys.cnfgtr_priv_grp b, confsys.cnfgtr_mod_node_map c " +
                  "WHERE a.nodeindx = b.priv_indx AND b.priv_type = 'P' AND a.nodeindx = c.nodeindx AND c.show_product = 1 " +
                  "AND a.nodeindx NOT IN (SELECT nodeindx FROM cnfgtr_dir_prod_map) AND a.nodeindx NOT IN (SELECT prodindx FROM cnfgtr_priv_grp_prod_mop " +
                  "WHERE grpid IN (SELECT grpid FROM cnfgtr_grp_user WHERE userid = '" & SQLSafe(UserID) & "')) " +
                  "AND b.grpid IN (SELECT grpid FROM cnfgtr_grp_user WHERE userid = '" & SQLSafe(UserID) & "') AND"

                If Not Section.Contains(",") Then
                    strLVQuery += " upper(a.nodename) = '" & Section & "'"
                Else
                    ' Worked example: "QUOTES,CLAIMS" becomes "'QUOTES','CLAIMS'" for the IN list,
                    ' so a count above 0 for any one listed section authorises the call.
                    Section = "'" & Section.Replace(",", "','") & "'"
                    strLVQuery += " upper(a.nodename) IN (" & Section & ")"
                End If

                oRow = oDB.getSQLDataRow(strLVQuery)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("IsAuthorized", "Permission", oDB.ErrorMessage, "AUTH-DB13")
                End If
                If Not IsNothing(oRow) AndAlso oRow(0) > 0 Then
                    strLVAuthorized = True
                End If
            End If

        Catch ex As Exception
            objLVLogType = LogType.Error
            TrackMethodException("IsAuthorized", ex, "AUTH_ME14")

        Finally
            TrackMethodCallReturn("IsAuthorized", strLVAuthorized)
            LogServiceTransaction(Context, "IsAuthorized", UserID, "NA", strLVAuthorized, ConnString, objLVLogType)
            oDB.Dispose()

        End Try

        Return strLVAuthorized

    End Function

    ''' <summary>
    ''' Returns the user behind a token: batch tokens through GetBatchUserID, other tokens through
    ''' GetServiceUserID. A Nothing token returns Nothing.
    ''' </summary>
    Friend Function GetAuthenticatedUser(ByVal AuthToken As String, ByVal ConnString As String) As String
        StartAuthenticationTrack()
        TrackMethodCallParams("GetAuthenticatedUser")
        Dim objLVLogType As LogType = LogType.Info
        Try
            ' Returning here still runs Finally, which traces "NULL" and logs a failed "NA"
            ' transaction with a Nothing token.
            If IsNothing(AuthToken) Then
                Return Nothing
            End If

            CheckInitializeConnection(ConnString)
            If AuthToken.StartsWith(BATCH_IDENTIFIER_STRING) Then
                GetAuthenticatedUser = GetBatchUserID(AuthToken, ConnString)
            Else
                GetAuthenticatedUser = GetServiceUserID(AuthToken, ConnString)
            End If

        Catch ex As Exception
            objLVLogType = LogType.Error
            TrackMethodException("GetAuthenticatedUser", ex, "AUTH_ME15")

        Finally
            TrackMethodCallReturn("GetAuthenticatedUser", IIf(IsNothing(GetAuthenticatedUser), "NULL", GetAuthenticatedUser))
            ' Batch lookups are always logged, with success meaning the result is not Nothing.
            ' Both lookup helpers return "" rather than Nothing when they find no user, so that
            ' flag does not distinguish a found user from a missing one.
            If Not IsNothing(AuthToken) AndAlso AuthToken.StartsWith(BATCH_IDENTIFIER_STRING) Then
                LogServiceTransaction("Batch", "GetAuthenticatedUser", "NA", AuthToken, (Not IsNothing(GetAuthenticatedUser)), ConnString, objLVLogType)
            ElseIf IsNothing(GetAuthenticatedUser) Then
                LogServiceTransaction("NA", "GetAuthenticatedUser", "NA", AuthToken, False, ConnString, objLVLogType)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Takes the batch id from a batch token and returns the upper-cased user id of its active
    ''' registration, or "" when none is found.
    ''' </summary>
    Private Function GetBatchUserID(ByVal AuthToken As String, ByVal ConnString As String) As String
        TrackMethodCallParams("GetBatchUserID")
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim strLVBatchId, strLVUserId As String

        GetBatchUserID = ""

        Try
            ' Worked example: "BATCH-CONF-B42-Q9z" gives "B42". IsAuthorized also passes plain
            ' prefixed strings, and the same split applies to them.
            strLVBatchId = AuthToken.Replace(BATCH_IDENTIFIER_STRING, "").Split("-")(0)
            strLVSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(strLVBatchId) & "' AND NUM_IS_ACTIVE=1"
            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("GetBatchUserID", "FetchUserID", oDB.ErrorMessage, "AUTH-DB14")
            End If
            If Not IsNothing(oRow) And Not IsDBNull(oRow(0)) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strCVAuthenticatinUserId = strLVUserId
                GetBatchUserID = strLVUserId
            End If

        Catch ex As Exception
            TrackMethodException("GetBatchUserID", ex, "AUTH_ME16")

        Finally
            TrackMethodCallReturn("GetBatchUserID", GetBatchUserID)
            oDB.Dispose()

        End Try
    End Function

#End Region

#Region "User Identity Validation"

    ''' <summary>
    ''' A user is a valid batch user only when exactly one Cnfgtr_User_Mstr row has that id, with
    ''' today inside its start and end dates (inclusive) and a status of ACTIVE in any case. A
    ''' Nothing or blank id skips the query and returns the default False.
    ''' </summary>
    Private Function BatchUserIsValid(ByVal UserID As String, ByVal ConnString As String) As Boolean
        TrackMethodCallParams("BatchUserIsValid", UserID)
        Dim ovLVDB As DataObjectClass
        Dim strLVSQL As String
        Dim oRowLV As DataRow

        If Not IsNothing(UserID) AndAlso Not UserID.Trim = "" Then
            ovLVDB = New DataObjectClass(ConnString)
            oRowLV = Nothing
            Try
                strLVSQL = "SELECT COUNT(1) FROM Confsys.Cnfgtr_User_Mstr WHERE USERID='" & SQLSafe(UserID) & "' AND STARTDATE <= sysdate AND ENDDATE >= sysdate AND upper(STATUS)='ACTIVE'"

                oRowLV = ovLVDB.getSQLDataRow(strLVSQL)
                If Not ovLVDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("BatchUserIsValid", "CountActiveUsers", ovLVDB.ErrorMessage, "AUTH-DB15")
                End If

                ' The count is compared as text, so only "1" passes. A count of 2 fails just like
                ' 0.
                If Not IsNothing(oRowLV) AndAlso oRowLV(0).ToString() = "1" Then
                    Return True
                End If

                Return False

            Catch ex As Exception
                TrackMethodException("BatchUserIsValid", ex, "AUTH_ME17")
                Return False

            Finally
                ovLVDB.Dispose()

            End Try
        End If

    End Function

#End Region

#Region "Operations: Unchanged for Service as well as Batch Authentication"

    ' PURPOSE: To activate the Batch Service Access Token (in BATCH_SERVICE_AUTH) for the given Batch ID.
    ' INPUTS:  BatchID (String), ConnString (String)
    ' LOGIC:   1.  Generates a random GUID, which takes care of the possible clash of values
    '              while generating the Batch Service Access Token.
    '          2.  The GUID is hashed with the MD5 hash generator of the shared password utility library
    '              to get the Batch Service Access Token.
    '          3.  Obtains an SQL query to update the BATCH_SERVICE_AUTH table fields - TXT_AUTH_TOKEN,
    '              NUM_IS_ACTIVE for the given Batch ID.
    '          4.  (3) is successful/unsuccessful in updating the requested record in the
    '              BATCH_SERVICE_AUTH table, the function returns TRUE or FALSE.
    ' RETURN:  True / False          
    ' THROWN:  NONE
    Private Function ActivateBatchService(ByVal BatchID As String, ByVal ConnString As String) As Boolean
        TrackMethodCallParams("ActivateBatchService", BatchID)
        Dim oDB As New DataObjectClass(ConnString)
        ' A new GUID per activation means each registration gets a different access token.
        Dim strLVAuthToken As String = Guid.NewGuid.ToString
        Dim intLVRows As Integer
        Dim strLVSQL, strLVEncryptedAuthToken As String

        Try
            ' The stored TXT_AUTH_TOKEN is this hash of the GUID. Clients only ever see it
            ' encrypted, through RetrieveBatchToken.
            strLVEncryptedAuthToken = New passwordUtility.Class1().GenerateMD5Hash(strLVAuthToken)
            ' Matching on batch id alone also sets the row active. RegisterBatchService relies on
            ' this step to turn its inactive insert or update into a usable registration.
            strLVSQL = "UPDATE INS.BATCH_SERVICE_AUTH SET TXT_AUTH_TOKEN='" & strLVEncryptedAuthToken & "', NUM_IS_ACTIVE=1 WHERE TXT_BATCH_ID='" & SQLSafe(BatchID) & "'"
            intLVRows = oDB.ExecuteSQL(strLVSQL)
            ' Zero updated rows counts as failure, so activating a batch id that has no row
            ' returns False.
            If intLVRows = 0 Or Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("ActivateBatchService", "Activating Batch Service Token", oDB.ErrorMessage, "AUTH-DB21")
                Exit Function
            End If
            ActivateBatchService = True

        Catch ex As Exception
            TrackMethodException("Authenticate", ex, "AUTH_ME19")

        Finally
            oDB.Dispose()

        End Try

    End Function

    ' PURPOSE: To deactivate the registered Batch Service for the given Batch ID and User ID,
    '          when both the Batch Hash Token and the Batch Service Access Token match.
    ' RETURN:  True / False          
    ' THROWN:  NONE
    Friend Function DeactivateBatchService(ByVal BatchId As String, ByVal UserId As String, ByVal BatchToken As String, ByVal AuthToken As String, ByVal ConnString As String) As Boolean
        ' Deactivates a batch only when the caller proves both secrets: the hash credential from
        ' registration and the current access token. Exactly one row must exist for the batch and
        ' user pair. Returns True only if the update touched a row without a database error.
        TrackMethodCallParams("ActivateBatchService", BatchId, UserId)
        CheckInitializeConnection(ConnString)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim intLVRows As Integer

        Try
            ' And is used inside the first group, so all Nothing tests finish before AndAlso
            ' allows Trim. AuthToken is not among the tested values.
            If (Not IsNothing(BatchId) And Not IsNothing(UserId) And Not IsNothing(BatchToken)) AndAlso (Not BatchId.Trim = "" And Not UserId.Trim = "") Then
                BatchId = BatchId.Trim
                UserId = UserId.Trim.ToUpper

                strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND TXT_USER_ID='" & SQLSafe(UserId) & "'"
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("DeactivateBatchService", "Count Batch Service Token", oDB.ErrorMessage, "AUTH-DB22")
                End If

                ' AndAlso order matters: the cheap count check runs first, then the hash match,
                ' then the token match, and each of the latter two runs its own queries.
                If Not IsNothing(oRow) AndAlso oRow("CNT") = 1 AndAlso BatchHashTokenMatches(BatchId, BatchToken, ConnString) AndAlso BatchAuthTokenMatches(AuthToken, ConnString) Then
                    strLVSQL = "UPDATE INS.BATCH_SERVICE_AUTH SET NUM_IS_ACTIVE=0 WHERE TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND TXT_USER_ID='" & SQLSafe(UserId) & "'"
                    intLVRows = oDB.ExecuteSQL(strLVSQL)
                    If intLVRows = 0 Or Not oDB.ErrorMessage = "" Then
                        TrackMethodCallDBErr("DeactivateBatchService", "Deactivate Batch Service", oDB.ErrorMessage, "AUTH-DB23")
                    Else
                        DeactivateBatchService = True
                    End If
                End If
            End If

        Catch ex As Exception
            TrackMethodException("DeactivateBatchService", ex, "AUTH_ME20")

        Finally
            oDB.Dispose()

        End Try

    End Function

    ' PURPOSE: To delete the registered Batch Service for the given Batch ID and User ID,
    '          when both the Batch Hash Token and the Batch Service Access Token match.
    ' RETURN:  True / False          
    ' THROWN:  NONE
    Friend Function UnregisterBatchService(ByVal BatchId As String, ByVal UserId As String, ByVal BatchToken As String, ByVal AuthToken As String, ByVal ConnString As String) As Boolean
        ' Deletes the batch registration under the same proof as DeactivateBatchService: exactly
        ' one row for the batch and user, plus matching hash credential and access token.
        TrackMethodCallParams("UnregisterBatchService", BatchId, UserId)
        CheckInitializeConnection(ConnString)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim intLVRows As Integer

        Try
            If (Not IsNothing(BatchId) And Not IsNothing(UserId) And Not IsNothing(BatchToken)) AndAlso (Not BatchId.Trim = "" And Not UserId.Trim = "") Then
                BatchId = BatchId.Trim
                UserId = UserId.Trim.ToUpper

                strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND TXT_USER_ID='" & SQLSafe(UserId) & "'"
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("UnregisterBatchService", "Count Batch Service Token", oDB.ErrorMessage, "AUTH-DB24")
                End If

                If Not IsNothing(oRow) AndAlso oRow("CNT") = 1 AndAlso BatchHashTokenMatches(BatchId, BatchToken, ConnString) AndAlso BatchAuthTokenMatches(AuthToken, ConnString) Then
                    strLVSQL = "DELETE FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(BatchId) & "' AND TXT_USER_ID='" & SQLSafe(UserId) & "'"
                    intLVRows = oDB.ExecuteSQL(strLVSQL)
                    ' Zero deleted rows with no database error returns False without writing any
                    ' trace entry.
                    If intLVRows = 0 Or Not oDB.ErrorMessage = "" Then
                        If Not oDB.ErrorMessage = "" Then
                            TrackMethodCallDBErr("UnregisterBatchService", "Deleting Batch Service Tokens", oDB.ErrorMessage, "AUTH-DB25")
                        End If
                    Else
                        UnregisterBatchService = True
                    End If
                End If
            End If

        Catch ex As Exception
            TrackMethodException("UnregisterBatchService", ex, "AUTH_ME21")

        Finally
            oDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Like the hash check in ValidateBatchUser, but with no active filter and no user-status
    ''' check, so it also matches deactivated registrations. That lets DeactivateBatchService and
    ''' UnregisterBatchService act on inactive batches.
    ''' </summary>
    Private Function BatchHashTokenMatches(ByVal BatchID As String, ByVal BatchToken As String, ByVal ConnString As String) As Boolean
        TrackMethodCallParams("BatchHashTokenMatches", BatchID)
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVHashToken, strLVSQL, strLVUserId As String

        Try
            strLVSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(BatchID) & "'"
            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("BatchHashTokenMatches", "Get Userid From Batch ID", oDB.ErrorMessage, "AUTH-DB26")
            End If

            If Not IsNothing(oRow) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strLVHashToken = DecryptBatchHashCode(BatchID, strLVUserId, BatchToken.Replace(BATCH_IDENTIFIER_STRING, ""))

                strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(BatchID) & "' AND TXT_HASH_VALUE='" & SQLSafe(strLVHashToken) & "'"

                oRow = Nothing
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("BatchHashTokenMatches", "Count Batch Service Token", oDB.ErrorMessage, "AUTH-DB27")
                End If

                BatchHashTokenMatches = Not (IsNothing(oRow) OrElse Not (oRow("CNT") = 1))
            End If

        Catch ex As Exception
            TrackMethodException("BatchHashTokenMatches", ex, "AUTH_ME22")

        Finally
            oDB.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Parses the token exactly as ValidateBatchToken does, but with no active filter, so it also
    ''' matches the token of a deactivated registration.
    ''' </summary>
    Private Function BatchAuthTokenMatches(ByVal AuthToken As String, ByVal ConnString As String) As Boolean
        TrackMethodCallParams("BatchHashTokenMatches")
        Dim oDB As New DataObjectClass(ConnString)
        Dim oRow As DataRow
        Dim strLVSQL As String
        Dim strLVAuthToken, strLVEncryptedAuthToken, strLVBatchId, strLVUserId As String

        Try
            strLVAuthToken = AuthToken.Replace(BATCH_IDENTIFIER_STRING, "")
            strLVBatchId = strLVAuthToken.Split("-")(0)
            strLVEncryptedAuthToken = AuthToken.Replace(BATCH_IDENTIFIER_STRING, "").Replace(strLVBatchId & "-", "")

            strLVSQL = "SELECT TXT_USER_ID FROM INS.BATCH_SERVICE_AUTH WHERE TXT_BATCH_ID='" & SQLSafe(strLVBatchId) & "'"
            oRow = oDB.getSQLDataRow(strLVSQL)
            If Not oDB.ErrorMessage = "" Then
                TrackMethodCallDBErr("BatchAuthTokenMatches", "Get UserId From Batch Id", oDB.ErrorMessage, "AUTH-DB28")
            End If

            If Not IsNothing(oRow) Then
                strLVUserId = oRow(0).ToString.ToUpper
                strLVEncryptedAuthToken = DecryptBatchToken(strLVBatchId, strLVUserId, strLVEncryptedAuthToken)

                strLVSQL = "SELECT count(1) CNT FROM INS.BATCH_SERVICE_AUTH where TXT_BATCH_ID='" & SQLSafe(strLVBatchId) & "' AND NOT TXT_AUTH_TOKEN IS NULL AND TXT_AUTH_TOKEN='" & SQLSafe(strLVEncryptedAuthToken) & "'"

                oRow = Nothing
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("BatchAuthTokenMatches", "Count Batch Service Token", oDB.ErrorMessage, "AUTH-DB29")
                End If

                BatchAuthTokenMatches = Not (IsNothing(oRow) OrElse Not (oRow("CNT") = 1))
            End If

        Catch ex As Exception
            TrackMethodException("BatchAuthTokenMatches", ex, "AUTH_ME23")

        Finally
            oDB.Dispose()

        End Try

    End Function


#End Region

#Region "Operations: Encryption and Decryption of Batch Hash Token Code"

    ''' <summary>
    ''' Encrypts with two keys: the configured BatchSecretKey1 and a key derived from the user id.
    ''' Decryption only succeeds when it uses the same user id casing, which is why callers
    ''' upper-case the id. Returns "" on an exception.
    ''' </summary>
    Private Function EncryptBatchHashCode(ByVal BatchId As String, ByVal UserId As String, ByVal HashCodeToEncrypt As String) As String
        Try
            Dim strLVSecretKey1 As String = GetBatchSecretKey1(BatchId, UserId)
            Dim strLVSecretKey2 As String = GetBatchSecretKey2(BatchId, UserId)
            Return New passwordUtility.Class1().EncryptText(strLVSecretKey1, strLVSecretKey2, HashCodeToEncrypt)
        Catch ex As Exception
            TrackMethodException("EncryptBatchHashCode", ex, "AUTH_ME24")
        Finally
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Inverse of EncryptBatchHashCode, using the same two keys. Returns "" on an exception, and an
    ''' empty hash never equals a stored TXT_HASH_VALUE.
    ''' </summary>
    Private Function DecryptBatchHashCode(ByVal BatchId As String, ByVal UserId As String, ByVal EncryptedHashCode As String) As String
        Try
            Dim strLVSecretKey1 As String = GetBatchSecretKey1(BatchId, UserId)
            Dim strLVSecretKey2 As String = GetBatchSecretKey2(BatchId, UserId)
            Return New passwordUtility.Class1().DecryptText(strLVSecretKey1, strLVSecretKey2, EncryptedHashCode)
        Catch ex As Exception
            TrackMethodException("DecryptBatchHashCode", ex, "AUTH_ME25")
        Finally
        End Try
        Return ""
    End Function

#End Region

#Region "Operations: Encryption and Decryption of Batch Service Access Token"

    ''' <summary>
    ''' The hash-code and access-token encryptions share the same key derivation. They differ only
    ''' in which value is encrypted and in their trace ids.
    ''' </summary>
    Private Function EncryptBatchToken(ByVal BatchId As String, ByVal UserId As String, ByVal TokenToEncrypt As String) As String
        Try
            Dim strLVSecretKey1 As String = GetBatchSecretKey1(BatchId, UserId)
            Dim strLVSecretKey2 As String = GetBatchSecretKey2(BatchId, UserId)
            Return New passwordUtility.Class1().EncryptText(strLVSecretKey1, strLVSecretKey2, TokenToEncrypt)
        Catch ex As Exception
            TrackMethodException("EncryptBatchToken", ex, "AUTH_ME26")
        Finally
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Inverse of EncryptBatchToken. Returns "" on an exception.
    ''' </summary>
    Private Function DecryptBatchToken(ByVal BatchId As String, ByVal UserId As String, ByVal EncryptedToken As String) As String
        Try
            Dim strLVSecretKey1 As String = GetBatchSecretKey1(BatchId, UserId)
            Dim strLVSecretKey2 As String = GetBatchSecretKey2(BatchId, UserId)
            Return New passwordUtility.Class1().DecryptText(strLVSecretKey1, strLVSecretKey2, EncryptedToken)
        Catch ex As Exception
            TrackMethodException("DecryptBatchToken", ex, "AUTH_ME27")
        Finally
        End Try
        Return ""
    End Function

#End Region

#Region "Operations: Common encryption Key generation for Batch Hash Token AND Batch Service Access Tokens"
    ' PURPOSE: To get the first Secret Key used by the Batch Token encryption functions.
    ' INPUTS:  BatchID (String), UserID (String)
    ' LOGIC:   1.  Reads the "BatchSecretKey1" value from the web.config.
    '          2.  Checks the validity of the value for the correctness on the length of the key (=8).
    ' RETURN:  SecretKey            
    ' THROWN:  NONE
    Private Function GetBatchSecretKey1(ByVal BatchId As String, ByVal UserId As String) As String
        Try
            ' The trace checks that the configured key exists, is non-blank and is 8 characters
            ' long, and records problems in SERVICE_TRANSACTION_LOG. The value is returned whether
            ' or not those checks pass.
            TrackConfigDependency("GetBatchSecretKey1", "BatchSecretKey1", ConfigurationManager.AppSettings("BatchSecretKey1"))
            Return ConfigurationManager.AppSettings("BatchSecretKey1")
        Catch ex As Exception
            TrackMethodException("GetBatchSecretKey1", ex, "AUTH_ME28")
        Finally
        End Try
        Return ""
    End Function

    ' PURPOSE: To get the second Secret Key used by the Batch Token encryption functions.
    ' INPUTS:  BatchID (String), UserID (String)
    ' LOGIC:   1.  Suffixes the User ID with a fixed 8 character string.
    '          2.  The first 8 characters of the concatenated string in (1) are returned as the
    '              BatchSecretKey2.
    ' RETURN:  SecretKey            
    ' THROWN:  NONE
    Private Function GetBatchSecretKey2(ByVal BatchId As String, ByVal UserId As String) As String
        Try
            ' Worked example: user "AB" gives "ABXXXXXX"; "LONGUSERNAME" gives "LONGUSER". A
            ' Nothing user id throws, and the Catch returns "".
            Return (UserId.Trim & "XXXXXXXX").Substring(0, 8)
        Catch ex As Exception
            TrackMethodException("GetBatchSecretKey2", ex, "AUTH_ME29")
        Finally
        End Try
        Return ""
    End Function

#End Region

#Region "Audit Logging"

    ''' <summary>
    ''' Forwards to the GenLogging singleton together with this instance's current trace and first
    ''' recorded error. SkipTracking is declared String, and the Boolean values callers pass are
    ''' converted to text such as "True".
    ''' </summary>
    Public Sub LogServiceTransaction(ByVal Context As String, ByVal Method As String, ByVal UserId As String, ByVal TokenId As String, ByVal SkipTracking As String, ByVal ConnString As String, Optional ByVal LoggingType As LogType = LogType.Info)
        Dim oLVLogger As GenLogging = GenLogging.Instance()
        oLVLogger.LogServiceTransaction(Context, Method, UserId, TokenId, SkipTracking, ConnString, Me.AuthenticationTrack, Me.AuthenticationError, LoggingType)
    End Sub

#End Region

#Region "Common Functions"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' "it's" becomes "it''s". Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SQLSafe(ByVal Value As String) As String
        If IsNothing(Value) Then
            Return Value
        End If
        Return Value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' When a shared connection string exists, only a blank ConnString is filled from it; a
    ''' non-blank caller value is kept. Otherwise a new string is built with GetConnString and
    ''' stored both in ConnString (ByRef) and in the shared ConnectionString. Exceptions are traced,
    ''' not thrown.
    ''' </summary>
    Private Sub CheckInitializeConnection(ByRef ConnString As String)
        Dim strLVConnString As String
        Try
            If Not IsNothing(ConnectionString) AndAlso Not ConnectionString = "" Then
                If IsNothing(ConnString) OrElse ConnString = "" Then
                    ConnString = ConnectionString
                End If
            Else
                strLVConnString = GetConnString(ConfigurationManager.AppSettings("con"))
                If Not IsNothing(strLVConnString) AndAlso Not strLVConnString = "" Then
                    ConnString = strLVConnString
                    ConnectionString = strLVConnString
                End If
            End If
        Catch ex As Exception
            TrackMethodException("CheckInitializeConnection", ex, "AUTH_ME31")
        Finally
        End Try

    End Sub

    Private Sub LogAuthenticationDetails(ByVal userid As String, ByVal strTokenId As String, ByVal authContext As String)
        Dim strLVSessionid As String = ""
        Dim dtLVAuthTransDate As Date
        Dim strLVContext As String = ""
        Dim oDB As New DataObjectClass
        ' The session is logged only once per token. A token reused by RegisterServiceToken
        ' already has a row, so nothing new is written for it.
        Dim oRow As DataRow = oDB.getSQLDataRow("select Count(*) from cnfgtr_user_log where TOKENID ='" & SQLSafe(strTokenId) & "'")
        Dim intLVRecords As Integer = Convert.ToInt32(oRow(0))
        If intLVRecords = 0 Then
            If (authContext <> "") Then
                strLVContext = authContext
            Else
                strLVContext = "EXT"
            End If
            ' The Context object receives authContext as given. The separately passed strLVContext
            ' substitutes "EXT" for a blank context.
            Dim ContextInstantiate As New Context(authContext, userid, strTokenId, "Authenticate")
            ' The new audit session id comes from the database function and becomes
            ' AuthenticationSessionID.
            oRow = oDB.getSQLDataRow("select INS.FUNC_NEW_AUDIT_SESSION_ID  from dual")
            If (Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) AndAlso Not IsNothing(oRow(0))) Then
                strLVSessionid = oRow(0).ToString
                strCVAuthenticationSessionId = strLVSessionid
            End If
            ' The round trip through a 12-hour format with AM/PM yields the database time
            ' truncated to whole seconds.
            oRow = oDB.getSQLDataRow("select to_date(to_char(sysdate,'DD/MM/YYYY HH:MI:SS AM'),'DD/MM/YYYY HH:MI:SS AM')  FROM DUAL")
            If (Not IsNothing(oRow)) Then
                dtLVAuthTransDate = oRow(0)
            End If
            Dim oLVLogger As GenLogging = GenLogging.Instance()
            oLVLogger.LogTransAuthentication(dtLVAuthTransDate, strCVIP, strLVSessionid, "0", strCVClientIP, strLVContext, ContextInstantiate, LogType.Info)
        End If
    End Sub

    ''' <summary>
    ''' Builds the main connection string. The database password is obtained from the password web
    ''' service at the configured ConPwdServiceURL, using Secretkey1 and Secretkey2. Returns "" on
    ''' any failure, so callers then keep their existing string.
    ''' </summary>
    Friend Function GetConnString(ByVal ConfigConnString As String) As String
        Dim ovCON As OracleConnection = Nothing
        Dim ovcom As OracleCommand = Nothing
        Dim strSecKey1, strSec2Key As String
        Dim strLVFilePath, strLVServiceURL, strLVPassword As String
        strSecKey1 = ""
        strSec2Key = ""
        strLVFilePath = ""
        strLVServiceURL = ""
        strLVPassword = ""

        Dim strLVMaxpool As String = "100"
        Dim strLVConnString As String = ""

        Try
            strSecKey1 = ConfigurationManager.AppSettings.Get("Secretkey1")
            TrackConfigDependency("GetEncryptedPassword", "Secretkey1", strSecKey1)

            strSec2Key = ConfigurationManager.AppSettings.Get("Secretkey2")
            TrackConfigDependency("GetEncryptedPassword", "Secretkey2", strSec2Key)

            strLVServiceURL = ConfigurationManager.AppSettings.Get("ConPwdServiceURL")
            TrackConfigDependency("GetEncryptedPassword", "ConPwdServiceURL", strLVServiceURL)


            Dim client As New Service1
            client.Url = strLVServiceURL
            TrackMethodCallValue("GetEncryptedPassword", "ConPwdServiceURL", strLVServiceURL)
            strLVPassword = client.DecryptPasswordOnly(strSecKey1, strSec2Key)
            blnCVConnStringInitiated = True

            ' A missing maxpool key returns Nothing, and in VB Nothing = "" is True, so both
            ' missing and empty values fall back to 100. Example: "200" gives "max pool size=200".
            strLVMaxpool = IIf(ConfigurationManager.AppSettings.Get("maxpool") = "", strLVMaxpool, ConfigurationManager.AppSettings.Get("maxpool"))
            strLVConnString = "User ID=ins;Password=" & strLVPassword & ";Data Source=conf;max pool size=" & strLVMaxpool
            Return strLVConnString
        Catch ex As Exception
            TrackMethodException("GetConnString", ex, "AUTH_ME32")
        Finally
        End Try

        Return ""

    End Function

    Private Function UseEncryptedPassword() As Boolean
        Try
            Dim strLVUseEncrPwd As String = ConfigurationManager.AppSettings.Get("UseEncryptedPassword")
            ' "y" and "Y" both enable the file-based password; any other value or a missing key
            ' disables it.
            If Not IsNothing(strLVUseEncrPwd) AndAlso strLVUseEncrPwd.ToUpper = "Y" Then
                Return True
            End If
        Catch ex As Exception
            TrackMethodException("GetConnString", ex, "AUTH_ME33")
        End Try
        Return False
    End Function

    Private Function GetEncryptedPassword() As String
        ' Returns Nothing when the feature is off or when decryption throws.
        If UseEncryptedPassword() Then
            Try
                Dim strLVSecretKey1, strLVSecretKey2 As String
                strLVSecretKey1 = ConfigurationManager.AppSettings.Get("Secretkey1")
                TrackConfigDependency("GetEncryptedPassword", "Secretkey1", strLVSecretKey1)
                strLVSecretKey2 = ConfigurationManager.AppSettings.Get("Secretkey2")
                TrackConfigDependency("GetEncryptedPassword", "Secretkey2", strLVSecretKey2)
                Dim strLVFilePath As String
                strLVFilePath = ConfigurationManager.AppSettings.Get("Secretfilepath")
                TrackMethodCallValue("GetEncryptedPassword", "Secretfilepath", strLVFilePath)
                TrackConfigDependency("GetEncryptedPassword", "Secretfilepath", strLVFilePath)

                Dim ovClass1 As New Class1()
                Return ovClass1.Decrypted_password(strLVSecretKey1, strLVSecretKey2, strLVFilePath)
            Catch ex As Exception
                TrackMethodException("GetEncryptedPassword", ex, "AUTH_ME34")
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    Private Function AuthTokenExpired(ByVal UserKey As String, ByVal IdentifierKey As String) As Boolean
        ' UserKey is a batch id when IdentifierKey is "Batch" and a service token otherwise. True
        ' means the caller must treat the token as unusable.
        TrackMethodCallParams("AuthTokenExpired", UserKey)
        Dim oDB As New DataObjectClass
        Dim oRow As DataRow
        Dim strLVSQL As String
        Try
            strLVSQL = ""
            If IdentifierKey = "Batch" Then
                TrackMethodCallValue("AuthTokenExpired", "User Type", "Batch")
                ' SIGN(sysdate - expiry) gives 1 when now is past DAT_EXPIRY_DATE. Example: an
                ' expiry one day ago gives 1, so True; an expiry equal to now gives 0, so False.
                strLVSQL = " SELECT SIGN(TO_DATE (TO_CHAR (SYSDATE, 'dd/mm/yyyy HH24:MI:SS'),'dd/mm/yyyy HH24:MI:SS') "
                strLVSQL = strLVSQL & "       - TO_DATE((SELECT TO_CHAR (dat_expiry_date, 'dd/mm/yyyy HH24:MI:SS') "
                strLVSQL = strLVSQL & "         FROM ins.batch_service_auth  WHERE txt_batch_id = '" & SQLSafe(UserKey) & "'),'dd/mm/yyyy HH24:MI:SS')) a "
                strLVSQL = strLVSQL & "  FROM DUAL "
                oRow = oDB.getSQLDataRow(strLVSQL)
                If Not oDB.ErrorMessage = "" Then
                    TrackMethodCallDBErr("AuthTokenExpired", "ExpiryCheck", oDB.ErrorMessage, "AUTH-DB34")
                End If
                If Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) AndAlso Not IsNothing(oRow(0)) Then
                    If oRow(0) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' A missing batch row or a NULL expiry is treated as expired.
                    Return True
                End If
            Else
                If Not IdentifierKey = "Designer" Then
                    TrackMethodCallValue("AuthTokenExpired", "User Type", "Rem/Wcf")
                    TrackMethodCallValue("AuthTokenExpired", "LoggedUserTimeOut", System.Configuration.ConfigurationManager.AppSettings.Get("LoggedUserTimeOut"))
                    TrackConfigDependency("AuthTokenExpired", "LoggedUserTimeOut", System.Configuration.ConfigurationManager.AppSettings.Get("LoggedUserTimeOut"))
                    ' Default timeout is 1440 minutes; a configured "30" gives 30. A non-numeric
                    ' value makes Convert.ToInt32 throw, the Catch sets False, and the token is
                    ' then treated as not expired.
                    Dim intLVTimeout As Integer = 24 * 60 '24 hours
                    If Not IsNothing(System.Configuration.ConfigurationManager.AppSettings.Get("LoggedUserTimeOut")) Then
                        intLVTimeout = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings.Get("LoggedUserTimeOut"))
                    End If
                    Dim strLVDBDateTime As String = ""
                    ' Only active tokens are read. DAT_MODIFY_DATE moves forward with each
                    ' UpdateServiceTokenTimeStamp, so the timeout counts from the last refresh,
                    ' not from creation.
                    strLVSQL = "SELECT TO_DATE (TO_CHAR (DAT_MODIFY_DATE, 'dd/mm/yyyy HH24:MI:SS'),'dd/mm/yyyy HH24:MI:SS') FROM INS.SERVICE_USER_AUTH WHERE NUM_IS_ACTIVE=1 AND TXT_AUTH_TOKEN='" & SQLSafe(UserKey) & "'"
                    oRow = oDB.getSQLDataRow(strLVSQL)

                    If Not oDB.ErrorMessage = "" Then
                        TrackMethodCallDBErr("AuthTokenExpired", "Get Modify Date", oDB.ErrorMessage, "AUTH-DB35")
                    End If
                    If Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) AndAlso Not IsNothing(oRow(0)) Then
                        strLVDBDateTime = Convert.ToDateTime(oRow(0)).ToString("dd/MM/yyyy HH:mm:ss")
                    End If
                    If strLVDBDateTime <> "" Then
                        ' The database function receives the modify date as dd/MM/yyyy HH:mm:ss
                        ' text and the timeout in minutes. A positive result is read as expired.
                        strLVSQL = "SELECT INS.LOG_TIME_DIFFER('" & strLVDBDateTime & "',0," & intLVTimeout & ") FROM DUAL"
                        oRow = oDB.getSQLDataRow(strLVSQL)
                        If Not oDB.ErrorMessage = "" Then
                            TrackMethodCallDBErr("AuthTokenExpired", "ExpiryCheck", oDB.ErrorMessage, "AUTH-DB36")
                        End If
                        If Not IsNothing(oRow) AndAlso Not IsDBNull(oRow(0)) AndAlso Not IsNothing(oRow(0)) Then
                            If oRow(0) > 0 Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return True
                        End If
                    End If
                    ' Reached when no active row or date was found, so unknown or deactivated
                    ' service tokens count as expired.
                    Return True
                ElseIf IdentifierKey = "Designer" Then

                    TrackMethodCallValue("AuthTokenExpired", "User Type", "Designer")
                    ' Designer tokens never expire here, regardless of age or timeout setting.
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Any exception reports "not expired", the opposite of the missing-row cases above.
            AuthTokenExpired = False
            TrackMethodException("AuthTokenExpired", ex, "AUTH_ME35")
        Finally
            If AuthTokenExpired = True Then
                TrackMethodCallValue("AuthTokenExpired", "SYS TIME", GetSystemDateTime)
            End If
            TrackMethodCallReturn("AuthTokenExpired", AuthTokenExpired)
        End Try

    End Function

    ''' <summary>
    ''' Returns the database clock as dd/mm/yyyy HH24:MI:SS text, or Nothing when the query fails.
    ''' Authenticate uses it as a check that the database is reachable.
    ''' </summary>
    Private Function GetSystemDateTime() As String
        Dim ovLVDB As New DataObjectClass
        Dim ovLVRow As DataRow
        Try
            Dim strLVSQL As String = "select to_char(sysdate, 'dd/mm/YYYY HH24:MI:SS') from dual"
            ovLVRow = ovLVDB.getSQLDataRow(strLVSQL)
            If Not IsNothing(ovLVRow) AndAlso Not IsDBNull(ovLVRow(0)) Then
                Return ovLVRow(0).ToString
            Else
                TrackMethodCallDBErr("GetSystemDateTime", "SYSDATE", "database sysdate fetch failed!", "AUTH-DB37")
                Return Nothing
            End If
        Catch ex As Exception
            TrackMethodException("GetSystemDateTime", ex, "AUTH_ME36")
            Return Nothing
        Finally
            ovLVDB = Nothing
            ovLVRow = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Writes "message-dd/mm/yyyy hh24:mi:ss" into REMARKS of the batch row (TokenID is a batch id)
    ''' or of the service token row. When a row is updated, ErrorMSG is set ByRef to the alert
    ''' message. Callers pass the AuthenticationError property, which VB writes back after the call,
    ''' replacing the stored error.
    ''' </summary>
    Private Function ErrorLOGMaintain(ByVal TokenID As String, ByVal Message As String, ByRef ErrorMSG As String, ByVal AuthType As String) As Boolean
        TrackMethodCallParams("ErrorLOGMaintain", Message, AuthType)

        Dim oDB As New DataObjectClass
        Dim intLVRowCnt As Integer = 0
        Try

            strCVAuthSQL.Length = 0
            If AuthType = "Batch" Then


                strCVAuthSQL.Append("UPDATE INS.BATCH_SERVICE_AUTH SET REMARKS= '" & SQLSafe(Message.Trim) & "' || '-' || ")
                strCVAuthSQL.Append("to_char((select to_char(sysdate,'DD/MM/YYYY HH24:MI:SS') from dual)) ")
                strCVAuthSQL.Append(" WHERE TXT_BATCH_ID='" & SQLSafe(TokenID) & "'")
            Else

                strCVAuthSQL.Append("UPDATE INS.SERVICE_USER_AUTH SET REMARKS= '" & SQLSafe(Message.Trim) & "' || '-' || ")
                strCVAuthSQL.Append("to_char((select to_char(sysdate,'DD/MM/YYYY HH24:MI:SS') from dual)) ")
                strCVAuthSQL.Append(" WHERE TXT_AUTH_TOKEN='" + SQLSafe(TokenID) & "'")
            End If
            intLVRowCnt = oDB.ExecuteSQL(strCVAuthSQL.ToString)
            ' The row count is used as a Boolean, so any non-zero count selects the alert message.
            If intLVRowCnt Then

                Dim oLVConf As New DbUtility.clsConfExHandlingBL
                ErrorMSG = oLVConf.cfGetAlertMessage("", Message, "", "AUTH_EL1 -" + "", "")
            Else
                TrackMethodCallDBErr("ErrorLOGMaintain", "Updating Service Authentication Table", oDB.ErrorMessage, "AUTH-DB37")
            End If

        Catch ex As Exception
            TrackMethodException("ErrorLOGMaintain", ex, "AUTH_ME37")
        End Try

    End Function


#End Region

#Region "Tracking"

    ''' <summary>
    ''' Appends one "CALL" line. Example: ("Authenticate", "U1", "Wcf") gives "CALL : Authenticate
    ''' &gt; PARAM (U1 / Wcf)". Nothing and "" arguments appear as "Nothing" and "Blank". Exceptions
    ''' are swallowed so tracing never breaks the caller.
    ''' </summary>
    Public Sub TrackMethodCallParams(ByVal methodName As String, ByVal ParamArray arrParams As Object())
        Try
            Dim strLVParam As String = ""
            Dim strLVActualParam As String


            If Not IsNothing(arrParams) Then
                ' The loop variable is a String, so each argument is converted to text as it is
                ' read.
                For Each strLVActualParam In arrParams
                    If IsNothing(strLVActualParam) Then
                        strLVParam &= "Nothing / "
                    ElseIf strLVActualParam = "" Then
                        strLVParam &= "Blank / "
                    Else
                        strLVParam &= strLVActualParam.ToString & " / "
                    End If
                Next
                ' Removes the separator left after the last parameter.
                strLVParam = strLVParam.Trim.Trim("/").Trim
            End If

            Me.AuthenticationTrack = "CALL : " + methodName + " > PARAM (" + strLVParam + ")"

        Catch ex As Exception

        End Try
    End Sub

    Public Sub TrackMethodCallReturn(ByVal methodName As String, ByVal returnValue As Object)
        Try

            If IsNothing(returnValue) Then
                returnValue = "Nothing"
            End If

            Me.AuthenticationTrack = "RET  : " + methodName + " < " + returnValue.ToString

        Catch ex As Exception
        End Try

    End Sub

    Public Sub TrackMethodCallError(ByVal methodName As String, ByVal context As String, ByVal errMsg As String, Optional ByVal ErrMsgId As String = "")
        Try
            If IsNothing(errMsg) Then
                errMsg = "Nothing"
            End If
            Dim oLvConfig As New DbUtility.clsConfExHandlingBL
            ErrMsgId &= " - "

            ' Only the first error of a call is kept in AuthenticationError, because later errors
            ' find it non-empty. They still appear in the trace.
            If Me.AuthenticationError = "" Then
                Me.AuthenticationError = oLvConfig.cfGetAlertMessage("", errMsg, "", ErrMsgId, "", "")
            End If

            Me.AuthenticationTrack = "ERR  : " + methodName + " > " + context + " : " + errMsg

        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Sub TrackMethodCallDBErr(ByVal methodName As String, ByVal context As String, ByVal errMsg As String, Optional ByVal ErrMsgId As String = "")
        Try
            If IsNothing(errMsg) Then
                errMsg = "Nothing"
            End If
            Dim oLvConfig As New DbUtility.clsConfExHandlingBL

            ErrMsgId &= " - "

            ' Same first-error rule as TrackMethodCallError. The trace line is marked "DB ERROR".
            If Me.AuthenticationError = "" Then
                Me.AuthenticationError = oLvConfig.cfGetAlertMessage("", errMsg, "", ErrMsgId, "", "")
            End If

            Me.AuthenticationTrack = "ERR  : DB ERROR " + methodName + " > " + context + " : " + errMsg

        Catch ex As Exception
        End Try
    End Sub


    Public Sub TrackMethodCallValue(ByVal methodName As String, ByVal context As String, ByVal value As String)
        Try
            If IsNothing(value) Then
                value = "Nothing"
            End If
            ' An empty value is traced as blank text; only Nothing is shown as "Nothing".
            Me.AuthenticationTrack = "VAL  : " + methodName + " > " + context + " : " + value

        Catch ex As Exception
        End Try
    End Sub

    Public Sub TrackMethodException(ByVal methodName As String, ByVal ex As Exception, Optional ByVal MsgId As String = "")
        Try

            If IsNothing(ex) Then
                Exit Sub
            End If

            Dim oLvConfig As New DbUtility.clsConfExHandlingBL
            MsgId &= " - "
            ' The alert text is built from ex.Message and, as with the other error helpers, is
            ' stored only if no earlier error was recorded.
            If Me.AuthenticationError = "" Then
                Me.AuthenticationError = oLvConfig.cfGetAlertMessage("", ex.Message, "", MsgId, "", "")
            End If

            Me.AuthenticationTrack = "EXCP : " + methodName + " [" + ex.Message + "] "

        Catch newException As Exception

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Checks a configuration value by key and inserts one row into SERVICE_TRANSACTION_LOG when it
    ''' is missing, blank or invalid. Keys not listed in the Select are never reported.
    ''' </summary>
    Private Sub TrackConfigDependency(ByVal methodName As String, ByVal configKey As String, ByVal value As String)
        Dim oLVDB As New DataObjectClass
        Dim strLVInsertSQL As String
        Dim intLVRows As Integer

        Try
            Dim strLVDetails As String = Nothing

            Select Case configKey
                Case "ConPwdServiceURL"
                    If IsNothing(value) Then
                        strLVDetails = "web.config ConPwdServiceURL key undefined!"
                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config ConPwdServiceURL value missing!"
                    End If

                Case "BatchSecretKey1"
                    If IsNothing(value) Then
                        strLVDetails = "web.config BatchSecretKey1 key undefined!"
                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config BatchSecretKey1 value missing!"
                    ElseIf value.Length <> 8 Then
                        strLVDetails = "web.config BatchSecretKey1 length invalid!"
                    End If

                Case "Secretkey1"
                    If IsNothing(value) Then
                        strLVDetails = "web.config Secretkey1 key is undefined!"

                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config Secretkey1 value is missing!"
                    End If


                Case "Secretkey2"
                    If IsNothing(value) Then
                        strLVDetails = "web.config Secretkey2 key is undefined!"

                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config Secretkey2 value is missing!"
                    End If

                Case "Secretfilepath"
                    If IsNothing(value) Then
                        strLVDetails = "web.config Secretfilepath key is undefined!"

                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config Secretfilepath value is missing!"
                    End If

                Case "LoggedUserTimeOut"
                    If IsNothing(value) Then
                        strLVDetails = "web.config LoggedUserTimeOut key is undefined!"

                    ElseIf value.Trim = "" Then
                        strLVDetails = "web.config LoggedUserTimeOut value is missing!"

                    ElseIf Not IsNumeric(value) Then
                        strLVDetails = "web.config LoggedUserTimeOut value invalid (non-numeric)!"

                    ElseIf CDbl(value) < 0 Then
                        strLVDetails = "web.config LoggedUserTimeOut value invalid (less than 0)!"

                    End If

            End Select

            ' In VB, Nothing = "" is True, so both tests are False for Nothing, and the And (which
            ' evaluates both sides) raises no exception. An insert happens only when a problem
            ' text was set.
            If Not IsNothing(strLVDetails) And Not strLVDetails = "" Then
                strLVInsertSQL = "INSERT INTO INS.SERVICE_TRANSACTION_LOG(ServiceContext,ServiceMethod,ServiceUserID,ServiceTokenID,ServiceLogDtls) VALUES('NA','" & methodName & "','NA','NA','" & strLVDetails & "')"
                intLVRows = oLVDB.ExecuteSQL(strLVInsertSQL)
            End If

        Catch ex As Exception
            TrackMethodException("TrackConfigDependency", ex, "AUTH_ME38")

        Finally
            oLVDB.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Builds the reins connection string. The password comes from the service's
    ''' DecryptPasswordForRI, which also receives Secretfilepath. There is no Try block, so a
    ''' failure propagates through CheckInitializeConnectionRI to Authenticate's Catch, which then
    ''' returns False.
    ''' </summary>
    Friend Function GetConnStringForRI(ByVal ConfigConnString As String) As String
        TrackMethodCallParams("GetConnString", ConfigConnString)
        Dim ovCON As OracleConnection = Nothing
        Dim ovcom As OracleCommand = Nothing
        Dim strSecretKey1, strSecretKey2, strServiceURL, strPassword As String
        Dim strLVFilePath As String
        Dim strLVMaxpool As String = ""
        strSecretKey1 = ""
        strSecretKey2 = ""
        strServiceURL = ""
        strPassword = ""

        strLVMaxpool = "100"


        strSecretKey1 = ConfigurationManager.AppSettings.Get("Secretkey1")
        TrackConfigDependency("GetEncryptedPassword", "Secretkey1", strSecretKey1)
        strSecretKey2 = ConfigurationManager.AppSettings.Get("Secretkey2")
        TrackConfigDependency("GetEncryptedPassword", "Secretkey2", strSecretKey2)
        strServiceURL = ConfigurationManager.AppSettings.Get("ConPwdServiceURL")
        TrackConfigDependency("GetEncryptedPassword", "ConPwdServiceURL", strServiceURL)
        Dim client As New Service1
        client.Url = strServiceURL
        TrackMethodCallValue("GetEncryptedPassword", "ConPwdServiceURL", strServiceURL)
        strLVFilePath = ConfigurationManager.AppSettings("Secretfilepath")
        strPassword = client.DecryptPasswordForRI(strSecretKey1, strSecretKey2, strLVFilePath)

        blnCVConnStringInitiated = True
        ' Same maxpool fallback as GetConnString: a missing or empty value gives 100.
        strLVMaxpool = IIf(ConfigurationManager.AppSettings.Get("maxpool") = "", strLVMaxpool, ConfigurationManager.AppSettings.Get("maxpool"))
        Return "User ID=reins;Password=" & strPassword & ";Data Source=conf;max pool size=" & strLVMaxpool

    End Function
    ''' <summary>
    ''' Same seeding rules as CheckInitializeConnection, but uses the reins builder and lets
    ''' exceptions reach the caller.
    ''' </summary>
    Private Sub CheckInitializeConnectionRI(ByRef ConnString As String)
        If Not IsNothing(ConnectionString) AndAlso Not ConnectionString = "" Then
            If IsNothing(ConnString) OrElse ConnString = "" Then
                ConnString = ConnectionString
            End If
        Else
            Dim strLVConnString As String = GetConnStringForRI(ConfigurationManager.AppSettings("con"))
            If Not IsNothing(strLVConnString) AndAlso Not strLVConnString = "" Then
                ConnString = strLVConnString
                ConnectionString = strLVConnString
            End If
        End If
    End Sub
#End Region

End Class
