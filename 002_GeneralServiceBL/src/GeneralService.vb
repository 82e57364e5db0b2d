Imports System.Xml
Imports ConfiguratorWorkFlowBL
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

''' <summary>
''' This class holds per-caller state between calls: the pending token, the session id, the
''' connection strings and the last error. Most calls overwrite part of that state, so sharing one
''' instance between callers mixes their tokens and errors.
''' </summary>
Public Class GeneralService
    'Global variables are suffixed with "CV"
    Dim strCVAuthenticationToken As String = "-1"
    Dim strCVConfigCNString As String = Nothing
    Dim strCVActualCNString As String = Nothing
    Dim strAuthenticationError As String = ""
    Dim objCVGenServiceParam As GeneralServiceParam
    ''' <summary>
    ''' This stays "-1" until one of the Authenticate overloads succeeds, and AuthenticateRI never
    ''' sets it.
    ''' </summary>
    Dim strCVAuthenticationSessionId As String = "-1"
    Private strMethodExcep As String = ""
    Private strTransactionID As String = ""

    ''' <summary>
    ''' Get the transaction id of the last logged service transaction. 
    ''' Client can call this only after calling Function LogTransaction(SourceType As String, Method As String, UserId As String, TokenId As String, SkipTracking As String, ConnString As String, strCallStack As String, strResultError As String) .
    ''' </summary>
    ''' <value>This property can only be read by the client</value>
    ''' <returns>Transaction id of the last logged service transaction.</returns>
    ''' <remarks>If Transaction id is not available the it will return empty string.</remarks>
    Public ReadOnly Property TransactionID() As String
        Get
            ' This is set only by the instance LogTransaction sub, so it may hold an older id or
            ' "".
            Return strTransactionID
        End Get
    End Property
    
   
    ''' <summary>
    ''' Get the error name if there is any problem during the execution of Function LogTransaction(SourceType As String, Method As String, UserId As String, TokenId As String, SkipTracking As String, ConnString As String, strCallStack As String, strResultError As String).
    ''' </summary>
    ''' <value>This property can only be read by the client</value>
    ''' <returns>return empty string id successful otherwise returns error name.</returns>
    ''' <remarks>If error is not available the it will return empty string.</remarks>
    Public Property MethodException() As String
        Get
            ' This is also overwritten by TrackMethodException and TrackMethodCallError, so it
            ' reflects whichever of these ran last.
            Return strMethodExcep
        End Get

        Private Set(ByVal value As String)
            strMethodExcep = value
        End Set
    End Property

    ''' <summary>
    ''' Initializes a new instances of the service with default values.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This changes the culture of the calling thread, not only this object. Every later date
        ' and number formatting on that thread uses en-US with a day-first short date. Passing
        ' False ignores user overrides of the machine's regional settings.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", False)
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

        objCVGenServiceParam = New GeneralServiceParam()
        ' Values come straight from appSettings, and a missing key leaves the matching field
        ' Nothing.
        objCVGenServiceParam.SystemMailSender = System.Configuration.ConfigurationManager.AppSettings("systemMailSender")
        objCVGenServiceParam.SystemMailServer = System.Configuration.ConfigurationManager.AppSettings("systemMailServer")
        objCVGenServiceParam.SystemSMSServer = System.Configuration.ConfigurationManager.AppSettings("systemSMSServer")
        objCVGenServiceParam.SystemSMSUserID = System.Configuration.ConfigurationManager.AppSettings("systemSMSUserID")
        objCVGenServiceParam.SystemSMSUserPWD = System.Configuration.ConfigurationManager.AppSettings("systemSMSUserPWD")
        objCVGenServiceParam.BaseCurrencySymbol = System.Configuration.ConfigurationManager.AppSettings("BaseCurrencySymbol")
        objCVGenServiceParam.ClusterSize = System.Configuration.ConfigurationManager.AppSettings("ClusterSize")
        objCVGenServiceParam.EscalationMailSender = System.Configuration.ConfigurationManager.AppSettings("EscalationMailSender")
        objCVGenServiceParam.EmailAuthPassword = System.Configuration.ConfigurationManager.AppSettings("systemMailPassword")
        objCVGenServiceParam.EmailPort = System.Configuration.ConfigurationManager.AppSettings("systemMailPort")
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the service with the values passed in the parameters.
    ''' </summary>
    ''' <param name="objLVGeneralServiceParam">Object of the parameter class which holds the values that would be used by the object in it's operations</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal objLVGeneralServiceParam As GeneralServiceParam)

        ' This makes the same thread-wide culture change as the parameterless constructor, so both
        ' ways of building the service format dates alike.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", False)
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"

        ' A null parameter gives an empty GeneralServiceParam. Unlike the parameterless
        ' constructor, no app settings are read here, so the mail, SMS and currency settings stay
        ' unset.
        If IsNothing(objLVGeneralServiceParam) Then
            objCVGenServiceParam = New GeneralServiceParam()
        Else
            objCVGenServiceParam = objLVGeneralServiceParam
        End If

    End Sub

    ''' <summary>
    ''' This is shared, delegates to AuthenticationBL.Initialize, and needs no instance.
    ''' </summary>
    Public Shared Sub Initialize()
        AuthenticationBL.Initialize()
    End Sub

    Friend ReadOnly Property GenServiceParam() As GeneralServiceParam
        Get
            Return objCVGenServiceParam
        End Get
    End Property

    ''' <summary>
    '''    Used to obtain the service token if the last call to an authenticate function succeeded.
    '''    This token should be used in all subsequent calls to functions under services which
    '''   seek authentication.
    ''' </summary>
    ''' <value>This property can only be read by the client</value>
    ''' <returns>A string containing the token if the last authenticate/logout operation data on service was successful,
    '''         otherwise an empty string ("") is returned.</returns>
    ''' <remarks> If the token is passed to any function which expects an authentication token then the provided function is
    ''' available as per the definition of that function. The token is valid for a certain time as decided by the implementing class.
    ''' After this time the token expires from the system and the functions dependent on it will return failure that
    ''' the token has expired.
    ''' </remarks>
    Public ReadOnly Property AuthenticationToken() As String
        Get
            ' Reading the token also clears it to "-1", so only the first read after a successful
            ' Authenticate returns the token. Read it once and keep it.
            Dim strLVAuthenticationToken As String = strCVAuthenticationToken
            Me.strCVAuthenticationToken = "-1"

            Return strLVAuthenticationToken
        End Get
    End Property

    ''' <summary>
    ''' Used to obtain the next error state if the previous call to an a function returns a failure state.
    ''' </summary>
    ''' <value>This property can be set and read by the client</value>
    ''' <returns>A string containing the error state if the data operation was unsuccessful,
    ''' otherwise an empty string ("") is returned</returns>
    ''' <remarks>This provides a complementary piece of information, which informs the user of the 
    ''' reason for failure. The set function should only be invoked to enter a state. Reading it at any
    ''' other time is not useful. Entering a state while no error is present, will store the state,
    ''' and when failure happens, and the property is called to retrieve the state, it will fetch the
    ''' stored state (last state stored). In case no failure happens, and the user stores a state, it will lie
    ''' there till a fetch is invoked. The behaviour in this case is such that, the state which was fetched
    ''' at the last instance will be returned, even if it is the earlier state fetched. The state is defacto
    ''' only fetched and available if a failure operation has happened before it. Otherwise the last data
    ''' will be returned.
    ''' </remarks>
    ''' <exception cref="System.ArgumentException">Thrown if the error state data is not found in the database.
    ''' The exceptions above are typically thrown when the conditions for data persistence are not met
    ''' </exception>
    Public Property AuthenticationError() As String
        Get
            Dim strLVData As String = Me.strAuthenticationError
            Return strLVData
        End Get
        Set(ByVal value As String)
            ' The stored error is the handler's UnFormattedErrorMessage after
            ' csSetParamValuesForMessage, not the raw value. The text read back can therefore
            ' differ from what was assigned.
            Dim objLVExHandling As New DbUtility.clsConfExHandlingBL
            objLVExHandling.csSetParamValuesForMessage(value, "")
            Me.strAuthenticationError = objLVExHandling.UnFormattedErrorMessage
        End Set
    End Property

    ''' <summary>
    '''    Used to obtain the service session ID if the last call to an authenticate function succeeded.
    '''    This token should be used in all subsequent calls to functions under services which
    '''   seek authentication.
    ''' </summary>
    ''' <value>This property can only be read by the client</value>
    ''' <returns>A string containing the token if the last authenticate/logout operation data on service was successful,
    '''         otherwise an empty string ("") is returned.</returns>
    ''' <remarks> This session id can be used for getting the number of current users at any point of time. The session id will be 
    ''' valid till the user logs out or the session expires.
    ''' </remarks>
    Public ReadOnly Property AuthenticationSessionID() As String
        Get
            Return Me.strCVAuthenticationSessionId
        End Get
    End Property

    ''' <summary>
    ''' Property which sets the authentication token for all functions in this service. This can be used by outside
    ''' Processing function to set the authentication token once. After this all functions in it's scope which seek the
    ''' token for authentication can be invoked without having to fetch the token separately by invoking the `Authenticate`
    ''' function explicitly. In case the token, passed by function, is at variance with this, the passed function takes 
    ''' precedence.
    ''' </summary>
    ''' <value>A string containing a valid token, which can be used in all functions under the service. Setting a null or ""
    ''' value is taken as a reset signal.</value>
    Private Property PrivateAuthToken() As String
        Get
            ' "-1" is the "no token" value. Null or blank stored values are normalised to it on
            ' read, as the setter does on write.
            If IsNothing(Me.strCVAuthenticationToken) OrElse Me.strCVAuthenticationToken.Trim() = "" Then
                Me.strCVAuthenticationToken = "-1"
            End If
            Return Me.strCVAuthenticationToken
        End Get
        Set(ByVal value As String)
            If IsNothing(value) OrElse value.Trim() = "" Then
                Me.strCVAuthenticationToken = "-1"
            Else
                Me.strCVAuthenticationToken = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Property which sets and retrieves the Primary Connection String. This is usually as mentioned in
    ''' the configuration file. This is usually the Meta Data connection string. From this the actual
    ''' connection string to be used for the business functionality is fetched and used. 
    ''' The `ActualConnString` property can be used to get/change the actual connection string, to be
    ''' used explicitly by the user. If both the `ConfigConnString` and `ActualConnString` are set
    ''' then the `ActualConnString` will take precedence.
    ''' </summary>
    ''' <value>A string containing a valid connection string</value>
    ''' <returns> A string containing a valid connection string or "" in
    ''' case the property has not been set with a valid connection string.
    ''' Setting a "" will reset the property.</returns>
    Public Property ConfigConnString() As String
        Get
            Return strCVConfigCNString
        End Get
        Set(ByVal value As String)
            strCVConfigCNString = value
        End Set
    End Property

    ''' <summary>
    ''' Property which sets and retrieves the Actual Connection String. The usage of this property is
    ''' not recommended and is provided only for backward compatibility. 
    ''' The `ConfigConnString` property should be set, and allowed to derive the actual connection to
    ''' be used. If both the `ConfigConnString` and `ActualConnString` are set
    ''' then the `ActualConnString` will take precedence.
    ''' </summary>
    ''' <value>A string containing a valid connection string</value>
    ''' <returns> A string containing a valid connection string or "" in
    ''' case the property has not been set with a valid connection string.
    ''' Setting a null will reset the property.</returns>
    ''' <remarks>New services should not use this property, use `ConfigConnString` instead as mentioned above</remarks>
    Public Property ActualConnString() As Object
        Get
            Return strCVActualCNString
        End Get
        Set(ByVal value As Object)
            ' The property is typed Object, so the Trim calls made on it elsewhere are resolved at
            ' run time.
            strCVActualCNString = value
        End Set
    End Property

    ''' <summary>
    ''' This is write-only, and only RegisterBatchService reads the value.
    ''' </summary>
    Public WriteOnly Property BatchValidityDays() As Integer
        Set(ByVal value As Integer)
            intBatchValidityDays = value
        End Set
    End Property

    Public WriteOnly Property BatchValidityMins() As Integer
        Set(ByVal value As Integer)
            intBatchValidityMins = value
        End Set
    End Property

    Public Function DeActivateServiceToken(ByVal TokenId As String) As Boolean
        Dim blnLVResult As Boolean
        Dim strLVConnString As String = ""
        blnLVResult = False
        ' A null TokenId returns without touching AuthenticationError. An empty string still goes
        ' on to the lookup.
        If IsNothing(TokenId) Then
            Return False
        End If
        Try
            Dim objLVAuthBL As New AuthenticationBL()

            ' ActualConnString takes precedence. Unlike Authenticate, this resolves
            ' ConfigConnString on every call and does not store the result.
            If (Not IsNothing(ActualConnString) AndAlso Not (ActualConnString.Trim() = "")) Then
                strLVConnString = ActualConnString
            ElseIf Not IsNothing(ConfigConnString) AndAlso ConfigConnString.Trim() <> "" Then
                Dim strLVActualConnString As String
                strLVActualConnString = objLVAuthBL.GetConnString(ConfigConnString)
                strLVConnString = strLVActualConnString
            End If
            ' With no usable connection string this returns False and leaves AuthenticationError
            ' as it was.
            If strLVConnString = "" Then
                Return False
            End If
            blnLVResult = objLVAuthBL.DeActivateServiceToken(TokenId, strLVConnString)
            ' AuthenticationError is overwritten on success too, so it always reflects this call.
            Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Catch ex As Exception
            ' A failure here also discards any token an earlier Authenticate left unread.
            Me.PrivateAuthToken = "-1"
            Me.AuthenticationError = "Exception : " & ex.ToString()
            blnLVResult = False
        End Try
        Return blnLVResult
    End Function

    ''' <summary>
    ''' Logs a user into the system. User passed is checked both for Authentication and authorization.
    ''' User context is set based on the context passed to the function. User needs to specify a
    ''' valid context. Only one user can login with a particular context at any point of time.
    ''' On successfully authenticating the user a authentication token is generated and logged in the table.
    ''' This token is used in all functions following Authenticate, which expect a `token` as one of its parameters.
    ''' User should retrieve this token at this point as, if not it will need to be fetched using the AuthenticationToken
    ''' property of this service.
    ''' </summary>
    ''' <param name="UserID">The userID of the user to be logged in.</param>
    ''' <param name="Password">The password for the user</param>
    ''' <param name="Context">The context in which the user is to be logged in. This can be `PRD`, `TST`, `DEV` or `CFG` mode.</param>
    ''' <returns>Returns a boolean `true` indicating successful authentication and a longstring token
    ''' if successful else returns false. If user is already logged in in a particular context, then it fails</returns>
    ''' <remarks>Please note that User ID and context are not case sensitive</remarks>
    Public Function Authenticate(ByVal UserID As String, ByVal Password As String, ByVal Context As String) As Boolean
        ' The token is reset before any check, so a rejected or failed attempt never leaves an
        ' earlier token readable.
        PrivateAuthToken = "-1"
        ' Or evaluates all three IsNothing calls. The Trim calls below run only once all three
        ' values are known to be non-null.
        If (IsNothing(UserID) Or IsNothing(Password) Or IsNothing(Context)) Then
            Return False
        End If
        If ((UserID.Trim() = "") Or (Password.Trim() = "") Or (Context.Trim() = "")) Then
            Return False
        End If
        ' Passwords lose leading and trailing spaces, and user IDs are upper-cased before the
        ' lookup. Context is passed unchanged.
        Password = Password.Trim()
        UserID = UserID.Trim().ToUpper()
        Try
            Dim objLVAuthBL As New AuthenticationBL()

            If (Not IsNothing(ActualConnString) AndAlso Not (ActualConnString.Trim() = "")) Then
                If (objLVAuthBL.Authenticate(UserID, Password, Context, ActualConnString)) Then
                    Me.PrivateAuthToken = objLVAuthBL.AuthenticationToken
                    strCVAuthenticationSessionId = objLVAuthBL.AuthenticationSessionID
                    Return True
                Else
                    Me.AuthenticationError = objLVAuthBL.AuthenticationError
                End If
            ElseIf Not IsNothing(ConfigConnString) AndAlso ConfigConnString.Trim() <> "" Then
                Dim strLVActualConnString As String
                strLVActualConnString = objLVAuthBL.GetConnString(ConfigConnString)
                If (objLVAuthBL.Authenticate(UserID, Password, Context, strLVActualConnString)) Then
                    ' The resolved string is stored in ActualConnString. Later calls then take the
                    ' first branch, and the methods that read ActualConnString alone reach the
                    ' same database.
                    ActualConnString = strLVActualConnString
                    Me.PrivateAuthToken = objLVAuthBL.AuthenticationToken
                    strCVAuthenticationSessionId = objLVAuthBL.AuthenticationSessionID
                    Return True
                Else
                    Me.AuthenticationError = objLVAuthBL.AuthenticationError
                End If
            End If
            ' This is reached when authentication fails or when neither connection string is set.
            ' In the second case AuthenticationError keeps its earlier value.
            Return False
        Catch ex As Exception
            Me.PrivateAuthToken = "-1"
            ' The full exception text, stack trace included, is passed through the
            ' AuthenticationError setter.
            Me.AuthenticationError = ex.ToString()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Logs a user into the system. User passed is checked both for Authentication and authorization.
    ''' User context is set based on the context passed to the function. User needs to specify a
    ''' valid context. Only one user can login with a particular context at any point of time.
    ''' On successfully authenticating the user a authentication token is generated and logged in the table.
    ''' This token is used in all functions following Authenticate, which expect a `token` as one of its parameters.
    ''' User should retrieve this token at this point as, if not it will need to be fetched using the AuthenticationToken
    ''' property of this service.
    ''' </summary>
    ''' <param name="UserID">The userID of the user to be logged in.</param>
    ''' <param name="Password">The password for the user</param>
    ''' <param name="Context">The context in which the user is to be logged in. This can be `PRD`, `TST`, `DEV` or `CFG` mode.</param>
    ''' <returns>Returns a boolean `true` indicating successful authentication and a longstring token
    ''' if successful else returns false. If user is already logged in in a particular context, then it fails</returns>
    ''' <remarks>Please note that User ID and context are not case sensitive</remarks>
    Public Function Authenticate(ByVal UserID As String, ByVal Password As String, ByVal Context As String, ByVal ConnString As String, ByVal LoggedOn As String, ByVal OfficeCode As String, ByVal IP As String, ByVal ClientIP As String) As Boolean
        PrivateAuthToken = "-1"
        ' A null or blank Context becomes "EXT", so the Context null test below can no longer
        ' fail.
        If (IsNothing(Context) OrElse Context.Trim() = "") Then
            Context = "EXT"
        End If
        If (IsNothing(UserID) Or IsNothing(Password) Or IsNothing(Context)) Then
            Return False
        End If
        If ((UserID.Trim() = "") Or (Password.Trim() = "")) Then
            Return False
        End If
        Password = Password.Trim()
        UserID = UserID.Trim().ToUpper()
        Try
            Dim objLVAuthBL As New AuthenticationBL()

            ' This overload uses only the ConnString argument. ActualConnString and
            ' ConfigConnString are neither read nor updated.
            If (objLVAuthBL.Authenticate(UserID, Password, Context, ConnString, LoggedOn, OfficeCode, IP, ClientIP)) Then
                Me.PrivateAuthToken = objLVAuthBL.AuthenticationToken
                strCVAuthenticationSessionId = objLVAuthBL.AuthenticationSessionID
                Return True
            Else
                Me.AuthenticationError = objLVAuthBL.AuthenticationError
                Return False
            End If
            
        Catch ex As Exception
            Me.PrivateAuthToken = "-1"
            Me.AuthenticationError = ex.ToString()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs out a user onto the system from a particular context.
    ''' </summary>
    ''' <param name="strLVUserID">The userID of the user to be logged out.</param>
    ''' <param name="strLVContext">The context in which the user is to be logged out. This can be `PRD`, `TST`, `DEV` or `CFG` mode.</param>
    ''' <remarks>Please note that User ID and context are not case sensitive</remarks>
    Public Function LogOutUser(ByVal strLVUserID As String, ByVal strLVContext As String, Optional ByVal strLVTokenId As String = "") As Boolean
        ' These checks do not trim, so a user ID or context made only of spaces passes through.
        If (Not IsNothing(strLVUserID) AndAlso Not IsNothing(strLVContext) AndAlso strLVUserID <> "" AndAlso strLVContext <> "") Then
            Dim objLVAuthBL As New AuthenticationBL()
            Dim strLVConnString As String = ""
            ' Only ConfigConnString is consulted, and ActualConnString is ignored. If
            ' ConfigConnString is unset, an empty connection string is passed on.
            If Not IsNothing(ConfigConnString) AndAlso ConfigConnString.Trim() <> "" Then
                strLVConnString = objLVAuthBL.GetConnString(ConfigConnString)
            End If
            objLVAuthBL.LogOutUser(strLVUserID, strLVContext, strLVTokenId, strLVConnString)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Checks if the user is authenticated based on the input provided in the hash table. This method
    ''' checks only if the user is authenticated or not. It does not check for authorization. The function
    ''' validates if the user has logged into the system using the authenticate function before. It also
    ''' validates if the logged in user is the one who is logging using the parameters that are submitted
    ''' in the hashtable. It does not authorize the user to execute a specific functionality.
    ''' </summary>
    ''' <param name="AuthParams">Hashtable containing all the input that are to be validated for
    ''' authentication. If empty then it returns failure. The minimum input for authentication is
    ''' usually a userid and the token. The token should have been retrieved after
    ''' authentication. If the hashtable contains other parameters which help in authentication they
    ''' will be evaluated.</param>
    ''' <returns>A boolean true is the user condition is authenticated else false.</returns>
    ''' <remarks></remarks>
    Public Function IsAuthenticated(ByVal AuthParams As Hashtable) As Boolean
        Dim blnLVAuthenticated As Boolean
        Dim objLVAuthBL As New AuthenticationBL()
        ' Only ActualConnString is passed, and ConfigConnString is not resolved here.
        ' ActualConnString must already be set, either directly or by a three-argument
        ' Authenticate or AuthenticateRI that went through ConfigConnString.
        blnLVAuthenticated = objLVAuthBL.IsAuthenticated(AuthParams, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return blnLVAuthenticated
    End Function

    ''' <summary>
    ''' Checks if the user is authorized to perform a particular functionality within the given context and
    ''' under a particular section. This is an external organizational division.
    ''' </summary>
    ''' <param name="UserId">The login name of the user on which the authorization check has to be performed on.</param>
    ''' <param name="Section">The name of the logical division created. Passing a null or "" will result in 
    ''' failure</param>
    ''' <param name="Context">The mode in which this check is to be performed. Possible values are 
    ''' "DEV", "TST", "PRD", "CFG". A null or "" value passed in this will render the function useless.</param>
    ''' <returns>Returns a boolean true if the User is authorized to access the 
    ''' functionality under the given domain. Returns false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function IsAuthorized(ByVal UserId As String, ByVal Section As String, ByVal Context As String) As Boolean
        Dim blnLVAuthorized As Boolean
        Dim objLVAuthBL As New AuthenticationBL()
        ' Like IsAuthenticated, this uses ActualConnString only.
        blnLVAuthorized = objLVAuthBL.IsAuthorized(UserId, Section, Context, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return blnLVAuthorized
    End Function

    ''' <summary>
    ''' Function expected to be invoked by a service from other service
    ''' which retrieves the user name associated with an authentication
    ''' token as available in it's database.
    ''' </summary>
    ''' <param name="AuthToken">A valid auth token</param>
    ''' <returns>The User of a valid token. Returns  "" if the token is not valid</returns>
    ''' <remarks>This function should not be called by client services</remarks>
    Public Function GetAuthenticatedUser(ByVal AuthToken As String) As String
        Dim objLVAuthBL As New AuthenticationBL()
        ' This uses ActualConnString only, as IsAuthenticated does.
        Dim strLVAuth As String = objLVAuthBL.GetAuthenticatedUser(AuthToken, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return strLVAuth
    End Function

    'Private variables of BatchValidityDays and BatchValidityMins are added to solve the EIP CRS #31318.
    Dim intBatchValidityDays As Integer = 0
    Dim intBatchValidityMins As Integer = 0

    ''' <summary>
    ''' Registers a batch service. The service validates whether the user
    ''' has the privilege to use the batch service for which he is invoking
    ''' hereby. This is done by calling the `GetAuthenticatedUser` function
    ''' on Authentication service and checking its validity for the batch context.
    ''' </summary>
    ''' <param name="BatchId">Name of the batch service</param>
    ''' <param name="UserId">User Id of the user requesting the authentication
    ''' token.</param>
    ''' <returns>An AuthToken if the request is successful, else "" if it fails</returns>
    Public Function RegisterBatchService(ByVal BatchId As String, ByVal UserId As String) As String
        Dim objLVAuthBL As New AuthenticationBL()
        ' Both values default to 0 and reach AuthenticationBL only here. Set BatchValidityDays and
        ' BatchValidityMins before registering. They stay in place for later registrations on this
        ' instance.
        objLVAuthBL.BatchValidityDays = intBatchValidityDays
        objLVAuthBL.BatchValidityMins = intBatchValidityMins
        ' The batch calls also pass ActualConnString only, so it must be set before they run.
        Dim strLVResponse As String = objLVAuthBL.RegisterBatchService(BatchId, UserId, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return strLVResponse
    End Function

    ''' <summary>
    ''' Deactivate a batch process.
    ''' </summary>
    ''' <param name="BatchId">Login batch id of the user who is calling this batch service.</param>
    ''' <param name="UserId"> UserId to be set as modified by in the batch record</param>
    ''' <param name="BatchToken">BatchToken is the authentication token of the batch process who wants to deactivate its counterpart batch process.</param>
    ''' <param name="AuthToken">ActToken is the authentication token of the batch process which got registered by an other batch process, whom to be deactivated </param>
    ''' <returns>Returns true if the deactivate was successfull else false</returns>
    ''' <remarks></remarks>
    Public Function DeactivateBatchService(ByVal BatchId As String, ByVal UserId As String, ByVal BatchToken As String, ByVal AuthToken As String) As Boolean
        Dim strLVStatus As String
        Dim objLVAuthBL As New AuthenticationBL()
        strLVStatus = objLVAuthBL.DeactivateBatchService(BatchId, UserId, BatchToken, AuthToken, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return strLVStatus
    End Function
    ''' <summary>
    ''' Unregisters a batch process.
    ''' </summary>
    ''' <param name="BatchId">Login batch id of the user who is calling this batch service.</param>
    ''' <param name="UserId"> UserId to be set as modified by in the batch record</param>
    ''' <param name="BatchToken">BatchToken is the authentication token of the batch process who wants to deactivate its counterpart batch process.</param>
    ''' <param name="AuthToken">ActToken is the authentication token of the batch process which got registered by an other batch process, whom to be deactivated </param>
    ''' <returns>Returns true if the deactivate was successfull else false</returns>
    ''' <remarks></remarks>
    Public Function UnregisterBatchService(ByVal BatchId As String, ByVal UserId As String, ByVal BatchToken As String, ByVal AuthToken As String) As Boolean
        Dim strLVStatus As String
        Dim objLVAuthBL As New AuthenticationBL()
        strLVStatus = objLVAuthBL.UnregisterBatchService(BatchId, UserId, BatchToken, AuthToken, ActualConnString)
        Me.AuthenticationError = objLVAuthBL.AuthenticationError
        Return strLVStatus
    End Function
    ''' <summary>
    ''' This function will send a maile to the Receipient.
    ''' </summary>
    ''' <param name="receipient">To whom to be send.</param>
    ''' <param name="fromuser">From whom the message comes. (optional)</param>
    ''' <param name="subject">Subject of the mail</param>
    ''' <param name="mailbody">Message of the mail</param>
    ''' <param name="attachfiles">If there is any attachment</param>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendMailFunc(ByVal receipient As String, ByVal fromuser As String, ByVal subject As String, ByVal mailbody As String, ByVal attachfiles As String, Optional ByVal strCCUser As String = "") As String
        Dim Result As String
        Try
            ' Exceptions come back in the same returned string as a normal result, never as a
            ' throw.
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendMailFunc(receipient, fromuser, subject, mailbody, attachfiles, strCCUser)
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will send a notification mail to the Receipient.
    ''' </summary>
    ''' <param name="receipient">To whom to be send.</param>
    ''' <param name="fromuser">From whom the message comes. (optional)</param>
    ''' <param name="subject">Subject of the mail</param>
    ''' <param name="mailbody">Message of the mail</param>
    ''' <param name="attachfiles">If there is any attachment file names with actual path</param>
    ''' <param name="attachfilesname">If there is any attachment file names</param>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendNotificationMailFunc(ByVal receipient As String, ByVal fromuser As String, ByVal subject As String, ByVal mailbody As String, ByVal attachfiles As String(), ByVal attachfilesname As String(), Optional ByVal strCCUser As String = "") As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendNotificationMail(receipient, fromuser, subject, mailbody, attachfiles, attachfilesname, strCCUser)
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will send a mail to with attachments to the Receipient email id.
    ''' </summary>
    ''' <param name="receipient">To whom to be send.</param>
    ''' <param name="fromuser">From whom the message comes. (optional)</param>
    ''' <param name="subject">Subject of the mail</param>
    ''' <param name="mailbody">Message of the mail</param>
    ''' <param name="attachfiles">File location to attach the file name with actual path</param>
    ''' <param name="attachfilenames">File location to attach the attachment file name</param>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendMailFuncWithAttachment(ByVal receipient As String, ByVal fromuser As String, ByVal subject As String, ByVal mailbody As String, ByVal attachfiles As String(), ByVal attachfilenames As String(), Optional ByVal strCCUser As String = "") As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendMailFuncWithAttachment(receipient, fromuser, subject, mailbody, attachfiles, attachfilenames, strCCUser, False, True)
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function


    ''' <summary>
    ''' This function will send the SMS as per parameters passed.
    ''' </summary>
    ''' <param name="strLVMobileNo">The Mobile No. into which the SMS is to be sent</param>
    ''' <param name="strLVMsg">The Message that is to be sent</param>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendSMS(ByVal strLVMobileNo As String, ByVal strLVMsg As String) As GeneralServiceResult
        Dim objLVResult As New GeneralServiceResult()
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            objLVResult.Result = objLVMessageUtility.SendSMS(strLVMobileNo, strLVMsg)
        Catch exobj As Exception
            ' Result is not assigned when SendSMS throws, so the appended part shows the value it
            ' held before the call.
            objLVResult.ErrorText = exobj.Message & ":objLVResult.Result:" & objLVResult.Result
        End Try
        Return objLVResult
    End Function

    ''' <summary>
    ''' This function will send system mail to the list of persons who has their birthday on that day.
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceBirthDayMail() As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendServiceBirthDayMail()
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will send SMS to the list of persons who has their birthday on that day.
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceBirthDaySMS() As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendServiceBirthDaySMS()
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will send system mail to the list of persons as per the custom message setup
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceCustomMail() As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendServiceCustomMail()
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will send SMS to the list of persons as per the custom message setup
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceCustomSMS() As GeneralServiceResult
        Dim objLVResult As New GeneralServiceResult()
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            ' Failures are reported only in ErrorText, and Result keeps its initial value.
            objLVResult.Result = objLVMessageUtility.SendServiceCustomSMS()
        Catch exobj As Exception
            objLVResult.ErrorText = exobj.Message
        End Try
        Return objLVResult
    End Function


    ''' <summary>
    ''' This function will send SMS to the list of persons For Service General Purpose
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceSMS() As GeneralServiceResult
        Dim objLVResult As New GeneralServiceResult()
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            objLVResult.Result = objLVMessageUtility.SendServiceSMS()
        Catch exobj As Exception
            objLVResult.ErrorText = exobj.Message
        End Try
        Return objLVResult
    End Function

    ''' <summary>
    ''' Thsi function will send system mail to the list of persons for ServiceGeneral Purpose
    ''' </summary>
    ''' <returns>"" if Success or Error Message</returns>
    ''' <remarks></remarks>
    Public Function SendServiceMail() As String
        Dim Result As String
        Try
            Dim objLVMessageUtility As New MessageUtility(Me.GenServiceParam)
            Result = objLVMessageUtility.SendServiceMail()
            Return Result
        Catch exobj As Exception
            Result = exobj.Message
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="SourceType">Type of the UI from where Authentication Function is called</param>
    ''' <param name="Method">By which Method/Function it is called </param>
    ''' <param name="UserId">UserID under which the Method/Function is running</param>
    ''' <param name="TokenId">TokenID for UserID after Authentication</param>
    ''' <param name="SkipTracking">Optional variabke specifying the option not to track this call</param>
    ''' <param name="ConnString">Specifies the connections string </param>
    ''' <param name="strCallStack">Specifies the call params </param>
    ''' <param name="strResultError">Specifies the error  message to log </param>
    ''' <remarks></remarks>
    <Obsolete("Use " & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, ByVal LoggingType As LogType) As LogTransactionResult" & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, ByVal DetailMsg As String, ByVal LoggingType As LogType) As LogTransactionResult" & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, ExpObject As Exception) As LogTransactionResult" & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, objHash As Hashtable, ByVal LoggingType As LogType) As LogTransactionResult" & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, objHash As Hashtable, ByVal DetailMsg As String, ByVal LoggingType As LogType) As LogTransactionResult" & vbCrLf & " LogTransaction(objContext As Context, AuditLogTransactionID As String, CustomMessage As String, MsgId As String, objHash As Hashtable, ExpObject As Exception) As LogTransactionResult" & vbCrLf & "instead.", False)>
    Public Sub LogTransaction(ByVal SourceType As String, ByVal Method As String, ByVal UserId As String, ByVal TokenId As String, ByVal SkipTracking As String, ByVal ConnString As String, ByVal strCallStack As String, ByVal strResultError As String)
        ' Only this instance overload updates MethodException and TransactionID. The shared
        ' overloads return their result instead and leave both untouched.
        Dim objLVContext As New Context(SourceType, UserId, TokenId, Method)
        Dim objLVLog As GenLogging = GenLogging.Instance()
        strMethodExcep = objLVLog.LogServiceTransaction(objLVContext, SkipTracking, strCallStack, strResultError)
        ' TransactionID is read from the shared logger straight after the call, and this is the
        ' only place this instance's TransactionID is set.
        strTransactionID = objLVLog.TransactionID
    End Sub

    ''' <summary>
    ''' This maps a LogType to the matching log4net level check on the shared logger, so disabled
    ''' levels skip LogServiceTransaction entirely.
    ''' </summary>
    Private Shared Function IsLogEnable(ByVal objLog As GenLogging, ByVal LoggingType As LogType) As Boolean
        Dim blnLog As Boolean = False
        Select Case LoggingType
            Case LogType.Debug
                If objLog.log.IsDebugEnabled Then
                    blnLog = True
                End If
            Case LogType.Error
                If objLog.log.IsErrorEnabled Then
                    blnLog = True
                End If
            Case LogType.Fatal
                If objLog.log.IsFatalEnabled Then
                    blnLog = True
                End If
            Case LogType.Info
                If objLog.log.IsInfoEnabled Then
                    blnLog = True
                End If
            Case LogType.Warning
                If objLog.log.IsWarnEnabled Then
                    blnLog = True
                End If
            ' Any LogType not listed above is treated as Error.
            Case Else
                If objLog.log.IsErrorEnabled Then
                    blnLog = True
                End If
        End Select
        Return blnLog
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="LoggingType"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal LoggingType As LogType) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        ' When the level is disabled, the function ends without a Return and yields Nothing.
        ' Callers must handle a null LogTransactionResult.
        If IsLogEnable(objLog, LoggingType) Then
            Return objLog.LogServiceTransaction(objContext, Nothing, CustomMessage, Nothing, MsgId, AuditLogTransactionID, Nothing, LoggingType)
        End If
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="objHash"></param>
    ''' <param name="LoggingType"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal objHash As Hashtable, ByVal LoggingType As LogType) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        If IsLogEnable(objLog, LoggingType) Then
            Return objLog.LogServiceTransaction(objContext, objHash, CustomMessage, Nothing, MsgId, AuditLogTransactionID, Nothing, LoggingType)
        End If
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="objHash"></param>
    ''' <param name="DetailMsg"></param>
    ''' <param name="LoggingType"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal objHash As Hashtable, ByVal DetailMsg As String, ByVal LoggingType As LogType) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        If IsLogEnable(objLog, LoggingType) Then
            Return objLog.LogServiceTransaction(objContext, objHash, CustomMessage, Nothing, MsgId, AuditLogTransactionID, DetailMsg, LoggingType)
        End If
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="DetailMsg"></param>
    ''' <param name="LoggingType"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal DetailMsg As String, ByVal LoggingType As LogType) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        If IsLogEnable(objLog, LoggingType) Then
            Return objLog.LogServiceTransaction(objContext, Nothing, CustomMessage, Nothing, MsgId, AuditLogTransactionID, DetailMsg, LoggingType)
        End If
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="ExpObject"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal ExpObject As Exception) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        ' The exception overloads always log at Error level, whatever level the caller uses
        ' elsewhere.
        If IsLogEnable(objLog, LogType.Error) Then
            Return objLog.LogServiceTransaction(objContext, Nothing, CustomMessage, ExpObject, MsgId, AuditLogTransactionID, Nothing, LogType.Error)
        End If
    End Function

    ''' <summary>
    ''' This function will log the transaction provided.
    ''' </summary>
    ''' <param name="AuditLogTransactionID"></param>
    ''' <param name="CustomMessage"></param>
    ''' <param name="MsgId"></param>
    ''' <param name="objHash"></param>
    ''' <param name="ExpObject"></param>
    ''' <returns>LogTransactionResult</returns>
    ''' <remarks></remarks>
    Public Shared Function LogTransaction(ByVal objContext As Context, ByVal AuditLogTransactionID As String, ByVal CustomMessage As String, ByVal MsgId As String, ByVal objHash As Hashtable, ByVal ExpObject As Exception) As LogTransactionResult
        Dim objLog As GenLogging = GenLogging.Instance()
        If IsLogEnable(objLog, LogType.Error) Then
            Return objLog.LogServiceTransaction(objContext, objHash, CustomMessage, ExpObject, MsgId, AuditLogTransactionID, Nothing, LogType.Error)
        End If
    End Function

    ''' <summary>
    ''' Function purpose is to take the input for any function in any class. 
    ''' This function will generates a custom XML based on the Input. 
    ''' This will helps the developer in identifying the problem easily.
    ''' </summary>
    ''' <param name="methodName">Pass the function name </param>
    ''' <param name="arrParams">Pass the array parameter of a function </param>
    ''' <returns>Returns the Input Request string with the XML Required format </returns>
    ''' <remarks></remarks>
    Public Function TrackMethodCallParams(ByVal methodName As String, ByVal ParamArray arrParams As Object()) As String
        Dim objLVLog As GenLogging = GenLogging.Instance()
        Return objLVLog.TrackMethodCallParams(methodName, arrParams)
    End Function

    ''' <summary>
    ''' Function purpose is to take Exception object for any function in any class. 
    ''' This function will process the Exception and will log it events log or event booking. 
    ''' This will helps the developer in identifying the problem easily.
    ''' </summary>
    ''' <param name="methodName"> Pass the function name </param>
    ''' <param name="ex"> Pass the exception object </param>
    ''' <param name="ExcepMsg">General Service Parameter value</param>
    ''' <param name="MsgId">Message ID</param>
    ''' <returns>Returns the XML format error message and its ID</returns>
    ''' <remarks></remarks>
    Public Function TrackMethodException(ByVal methodName As String, ByVal ex As Exception, ByRef ExcepMsg As String, Optional ByVal MsgId As String = "") As String
        Dim objLVLog As GenLogging = GenLogging.Instance()
        ' ExcepMsg is ByRef, so the value copied into MethodException is the one left after
        ' TrackMethodException has run.
        Dim strLVResult As String = objLVLog.TrackMethodException(methodName, ex, ExcepMsg, MsgId)
        strMethodExcep = ExcepMsg
        Return strLVResult
    End Function

    ''' <summary>
    ''' Function purpose is to write an error message in the eventlogger based on the Function and Error Message
    ''' </summary>
    ''' <param name="methodName">Pass the function name</param>
    ''' <param name="context">Pass the context name</param>
    ''' <param name="errMsg">error message </param>
    ''' <param name="ErrMsgId">Message ID</param>
    ''' <returns>Returns the error message and its ID in the XML format</returns>
    ''' <remarks></remarks>
    Public Function TrackMethodCallError(ByVal methodName As String, ByVal context As String, ByVal errMsg As String, Optional ByVal ErrMsgId As String = "") As String
        Dim objLVLog As GenLogging = GenLogging.Instance()
        Dim strLVErrorMsgID As String = objLVLog.TrackMethodCallError(methodName, context, errMsg, ErrMsgId)
        ' MethodException takes errMsg exactly as passed.
        strMethodExcep = errMsg
        Return strLVErrorMsgID
    End Function


    ''' <summary>
    ''' This function will generate the escalation mail for AES.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EscalateApprovalDefinition()
        Dim objLVMsgUtil As New MessageUtility(Me.GenServiceParam)
        objLVMsgUtil.EscalateApprovalAuthority()
    End Sub

    Public Function SetWorkFlowStates(ByVal strLVTransactionNo As String, ByVal dicLVWFParams As Dictionary(Of String, String)) As GeneralServiceResult
        ' A new helper is created per call, so no workflow state is kept on this service between
        ' calls.
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.SetWorkFlowStates(strLVTransactionNo, dicLVWFParams)
    End Function

    Public Function GetWorkFlowPossibleStates(ByVal strLVWorkFlowName As String, ByVal strLVWFSystemID As String, ByVal strLVWorkFlowStates As String) As String
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.GetWorkFlowPossibleStates(strLVWorkFlowName, strLVWFSystemID, strLVWorkFlowStates)
    End Function

    Public Function GetWorkFlowModeOfOperation(ByVal strLVGroupID As String, ByVal strLVProductIndex As String) As String
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.GetWorkFlowModeOfOpeartion(strLVGroupID, strLVProductIndex)
    End Function

    ''' <summary>
    ''' This goes through ConfWFHelper and returns a plain string. GetProposalStatus uses
    ''' GeneralServiceBL and returns a GeneralServiceResult.
    ''' </summary>
    Public Function GetProposalStatusForProposalNumber(ByVal strLVProposalNumber As String) As String
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.GetProposalStatus(strLVProposalNumber)
    End Function

    Public Function GetWorkFlow_LinkIDAppMsg(ByVal strLVWorkFlowID As String) As GeneralServiceResult
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.GetWorkFlow_LinkIDAppMsg(strLVWorkFlowID)
    End Function

    ''' <summary>
    ''' This function will retrieve the current proposal status information from the SistemProposal table for a given proposal no. 
    ''' </summary>
    ''' <param name="strProposalNo">Proposal no that is to be sent for getting the proposal status.</param>
    ''' <returns>The result will keep the product specific message xml to be formatted by the consumers or the individual services 
    ''' will return in their own way in case of error.If it is success then it will return 'Success' and result object will keep the proposal status</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetProposalStatus(ByVal strProposalNo As String) As GeneralServiceResult
        ' This uses this instance's settings, so the values from the constructor apply, whether
        ' from app settings or the passed parameter.
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetProposalStatus(strProposalNo)
    End Function

    ''' <summary>
    ''' This function will retrieve the current proposal premium information from the Premium_X table for a given proposal no. 
    ''' </summary>
    ''' <param name="strProposalNo">Proposal no that is to be sent for getting the proposal premium information.</param>
    ''' <returns>The result will keep the product specific message xml to be formatted by the consumers or the individual services 
    ''' will return in their own way in case of error.If it is success then it will return 'Success' and result object will keep the proposal premium information</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetPremium(ByVal strProposalNo As String) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetPremium(strProposalNo)
    End Function

    ''' <summary>
    ''' This function will retrieve the base currency symbol for the system
    ''' </summary>
    ''' <returns>The result will cantain the base currency symbol if successful else null</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetBaseCurrencySymbol() As String
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetBaseCurrencySymbol()
    End Function

    ''' <summary>
    ''' This function will retrieve the base currency display symbol for the system
    ''' </summary>
    ''' <returns>The result will cantain the base currency display symbol if successful else null</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetBaseCurrencyDisplaySymbol() As String
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetBaseCurrencyDisplaySymbol()
    End Function

    ''' <summary>
    ''' This function will retrieve the Currency object
    ''' </summary>
    ''' <returns>The result will returns the Currency object</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetCurrencyObject() As Currency
        ' Each call returns a new Currency with nothing filled in, and no settings or database are
        ' involved.
        Dim objCurrency As New Currency
        Return objCurrency
    End Function

    ''' <summary>
    ''' This function will convert a group of values from one currency to the other based upon the current exchange rate
    ''' </summary>
    ''' <param name="objBaseCurrency">The currency in which the target currency value is existing</param>
    ''' <param name="objCurrency">The currency to which the currency value has to be converted</param>
    ''' <param name="dblCurrencyAmount">Currency value</param>
    ''' <param name="boolTargetToBase">This parameter decides wheather the currency will be converted from Target to Base based on Online
    ''' FOREX rate or ConfigDB FOREX rate</param>
    ''' <returns>The result will keep the converted currency value and operation status</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function ConvertCurrency(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal dblCurrencyAmount As Double, ByVal boolTargetToBase As Boolean) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.ConvertCurrency(objBaseCurrency, objCurrency, dblCurrencyAmount, boolTargetToBase)
    End Function

    ''' <summary>
    ''' This function will convert the given currency value from one currency to the other base currency based upon given date
    ''' </summary>
    ''' <param name="objBaseCurrency">The currency in which the target currency value is existing</param>
    ''' <param name="objCurrency">The currency to which the currency value has to be converted</param>
    ''' <param name="dblCurrencyAmount">Currency value</param>
    ''' <param name="boolTargetToBase">This parameter decides wheather the currency will be converted from Target to Base based on Online
    ''' FOREX rate or ConfigDB FOREX rate</param>
    ''' <returns>The result will keep the converted currency value and operation status</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function ConvertCurrencyLog(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal dblCurrencyAmount As Double, ByVal boolTargetToBase As Boolean, ByVal objDate As Date) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.ConvertCurrencyLog(objBaseCurrency, objCurrency, dblCurrencyAmount, boolTargetToBase, objDate)
    End Function

    ''' <summary>
    ''' This function will retrieve current exchange rate from online. For backup purpose the function will try to get the latest value from config db or else pick a default value which is there in settings
    ''' </summary>
    ''' <param name="objBaseCurrency">The currency object whose exchnage rate is going to find out</param>
    ''' <param name="objCurrency">The currency which with respect that base currency object rate is going to find out</param>
    ''' <returns>The result will keep the exchange rate value and operation status</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetExchangeRate(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetExchangeRate(objBaseCurrency, objCurrency)
    End Function

    ''' <summary>
    ''' This function will retrieve historic exchange rate from the config db 
    ''' </summary>
    ''' <param name="objBaseCurrency">The currency object whose exchnage rate is going to find out</param>
    ''' <param name="objCurrency">The currency which with respect that base currency object rate is going to find out</param>
    ''' <param name="objDate">Date</param>
    ''' <returns>The result will keep the exchange rate value and operation status</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetExchangeRateLog(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal objDate As Date) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL(Me.GenServiceParam)
        Return objLVGenServiceBL.GetExchangeRateLog(objBaseCurrency, objCurrency, objDate)
    End Function

    ''' <summary>
    ''' This function will retrieve list of exchange rate for the target currency
    ''' </summary>
    ''' <param name="targetcurrency">Target currency</param>
    ''' <returns>Datatable</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetExRateForTargetCurrency(ByVal targetcurrency As String) As DataTable
        ' This builds GeneralServiceBL without GenServiceParam, so settings given to this
        ' service's constructor do not reach it. The same holds for the other calls that use the
        ' parameterless GeneralServiceBL.
        Dim objGenBL As New GeneralServiceBL()
        Return objGenBL.GetCurrencyExRate(targetcurrency)
    End Function

    ''' <summary>
    ''' This function will return LOV details based on productindex
    ''' </summary>
    ''' <param name="productindex">Product Index</param>
    ''' <returns>Array of LOVDetails</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetLOVDetailsForProduct(ByVal productindex As String) As LOVDetails()
        Dim objGenBL As New GeneralServiceBL()
        Return objGenBL.GetLOVDetails(productindex)
    End Function

    ''' <summary>
    ''' This function is used for generating unique Transaction Id 
    ''' </summary>
    ''' <param name="StrLVTransTime">Time on which the id is create. If value passsed is Nothing then the function just returns </param>    
    ''' <returns> Returns Product Index which would be in the format LOB + ProductCode each of 2 digits </returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetTransactionID(ByVal StrLVTransTime As String, ByVal strLVUserID As String, ByVal strLVTransactionType As String, ByRef strErrMsg As String) As String
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetTransactionID(StrLVTransTime, strLVUserID, strLVTransactionType, strErrMsg)
    End Function


    ''' <summary>
    ''' Function to retrieve Policy number for the corresponding proposal number
    ''' </summary>
    ''' <param name="strLVProposalNo">Proposal No </param>    
    ''' <returns>Returns the corresponding Policy no if valid data exists for the respective proposal no else returns Null</returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetProposalPolicyNo(ByVal strLVProposalNo As String) As String
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetProposalPolicyNo(strLVProposalNo)

    End Function

    Public Function InitiateWorkFlow(ByVal dicLVWFParams As Dictionary(Of String, String)) As String
        Dim objLVConfWF As New ConfWFHelper
        Return objLVConfWF.InitiateWorkFlow(dicLVWFParams)
    End Function

    Public Function GetWorkFlowState(ByVal strLVWorkFlowTransID As String) As GeneralServiceResult
        ' Workflow state comes from WorkFlowStateInfo, not from ConfWFHelper like the other
        ' workflow calls.
        Dim objLVConfWF As New WorkFlowStateInfo
        Return objLVConfWF.GetWorkFlowState(strLVWorkFlowTransID)
    End Function

    ''' <summary>
    ''' Funciton to get the Covernote Details for the corresponding proposal no.
    ''' </summary>
    ''' <param name="strLVProposalNO"></param>
    ''' <returns></returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetCovernoteDetails(ByVal strLVProposalNO As String) As GeneralServiceResult
        Dim objLVResult As GeneralServiceResult = New ClsCoverntQuataReport().GetCovernoteDetailBL(strLVProposalNO)
        Return objLVResult
    End Function

    ''' <summary>
    ''' Function to get the Quatation Details for the corresponding proposal no.
    ''' </summary>
    ''' <param name="strLVProposalNO"></param>
    ''' <returns></returns>
    ''' <remarks>OOB service function</remarks>
    Public Function GetQuatationDetails(ByVal strLVProposalNO As String) As GeneralServiceResult
        Dim objLVResult As GeneralServiceResult = New ClsCoverntQuataReport().GetQuatationDetailsBL(strLVProposalNO)
        Return objLVResult
    End Function

    Public Function GetWorkFlowPolicyLOV(ByVal ProductIndex As String, ByVal ProposalNo As String, ByVal ProposalDate As String, ByVal PolicyNo As String) As GeneralServiceResult

        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetWorkFlowPolicyLOV(ProductIndex, ProposalNo, ProposalDate, PolicyNo)

    End Function

    Public Function GetWorkFlowMessageHtml(ByVal WorkFlowGUID As String) As String
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetWorkFlowMessageHtml(WorkFlowGUID)
    End Function

    Public Function GetWorkFlowMessageList(ByVal WorkFlowGUID As String) As GeneralServiceResult
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetWorkFlowMessageList(WorkFlowGUID)
    End Function

    Public Function IsMultiUIEnabled() As Boolean
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.IsMultiUIEnabled()
    End Function

    Public Function GetFormattedProductMessage(ByVal errorString As String) As String
        Dim objLVGenServiceBL As New GeneralServiceBL()
        Return objLVGenServiceBL.GetFormattedProductMessage(errorString)
    End Function

    Public Function AuthenticateRI(ByVal UserID As String, ByVal Password As String, ByVal Context As String) As Boolean
        PrivateAuthToken = "-1"
        If (IsNothing(UserID) Or IsNothing(Password) Or IsNothing(Context)) Then
            Return False
        End If
        If ((UserID.Trim() = "") Or (Password.Trim() = "") Or (Context.Trim() = "")) Then
            Return False
        End If
        Password = Password.Trim()
        UserID = UserID.Trim().ToUpper()
        Try
            Dim objLVAuthBL As New AuthenticationBL()

            If (Not IsNothing(ActualConnString) AndAlso Not (ActualConnString.Trim() = "")) Then
                If (objLVAuthBL.Authenticate(UserID, Password, Context, ActualConnString)) Then
                    ' Unlike Authenticate, this stores no session id. AuthenticationSessionID
                    ' keeps the value of an earlier Authenticate, or "-1".
                    Me.PrivateAuthToken = objLVAuthBL.AuthenticationToken
                    Return True
                Else
                    Me.AuthenticationError = objLVAuthBL.AuthenticationError
                End If
            ElseIf Not IsNothing(ConfigConnString) AndAlso ConfigConnString.Trim() <> "" Then
                Dim strLVActualConnString As String
                ' The RI variant resolves the connection with GetConnStringForRI instead of
                ' GetConnString.
                strLVActualConnString = objLVAuthBL.GetConnStringForRI(ConfigConnString)
                If (objLVAuthBL.Authenticate(UserID, Password, Context, strLVActualConnString)) Then
                    ActualConnString = strLVActualConnString
                    Me.PrivateAuthToken = objLVAuthBL.AuthenticationToken
                    Return True
                Else
                    Me.AuthenticationError = objLVAuthBL.AuthenticationError
                End If
            End If
            Return False
        Catch ex As Exception
            Me.PrivateAuthToken = "-1"
            Me.AuthenticationError = ex.ToString()
            Return False
        End Try
    End Function

    Public Function InitiateTransaction(ByVal RefNo As String) As String
        Dim objLVGenServiceBL As New GeneralServiceBL
        Return objLVGenServiceBL.InitiateTransaction(RefNo)
    End Function

End Class
