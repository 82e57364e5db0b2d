' Wraps a remote SOAP password service in a client proxy whose five operations encrypt, decrypt
' and check user credentials. Each operation can be called three ways: synchronously through
' Invoke, as a Begin/End pair through BeginInvoke and EndInvoke, or event-based through
' InvokeAsync. In the event-based path, a cached callback field is bound on first use. When the
' call finishes, the callback wraps the base InvokeCompletedEventArgs in a typed
' CompletedEventArgs class and raises the matching Completed event. Every path reads the return
' value from element 0 of the response array.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/ConfPasswordUtility/Service1")>  _
Partial Public Class Service1
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callbacks for the event-based calls, one per operation; each stays Nothing until
    ''' its first Async call and is then reused for later calls.
    ''' </summary>
    Private EncryptPasswordOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DecryptPasswordOnlyOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DecryptPasswordOperationCompleted As System.Threading.SendOrPostCallback
    
    Private chkAuthenticatedADUserOperationCompleted As System.Threading.SendOrPostCallback
    
    Private DecryptPasswordForRIOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Sets the default endpoint; callers can assign Url before any call to target another server,
    ''' since every Invoke variant reads it at call time.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Url = "http://localhost/ConfPasswordUtility/Service1.asmx"
    End Sub
    
    ''' <summary>
    ''' Raised only for calls started through the matching Async method; Begin/End and synchronous
    ''' calls never raise these events.
    ''' </summary>
    Public Event EncryptPasswordCompleted As EncryptPasswordCompletedEventHandler
    
    Public Event DecryptPasswordOnlyCompleted As DecryptPasswordOnlyCompletedEventHandler
    
    Public Event DecryptPasswordCompleted As DecryptPasswordCompletedEventHandler
    
    Public Event chkAuthenticatedADUserCompleted As chkAuthenticatedADUserCompletedEventHandler
    
    Public Event DecryptPasswordForRICompleted As DecryptPasswordForRICompletedEventHandler
    
    ''' <summary>
    ''' The SOAP action and namespaces must match the server's binding; with literal wrapped style
    ''' the parameter names become the XML element names, so renaming fstkey, sndkey, path or pwd
    ''' changes the request on the wire.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfPasswordUtility/Service1/EncryptPassword", RequestNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", ResponseNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function EncryptPassword(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal pwd As String) As Object
        ' Invoke finds this method by the name string and serializes the array by position, so the
        ' string must equal the method name and the array order must equal the parameter order.
        Dim results() As Object = Me.Invoke("EncryptPassword", New Object() {fstkey, sndkey, path, pwd})
        ' The return is passed on as Object without conversion because the operation's declared
        ' result type is Object.
        Return results(0)
    End Function
    
    ''' <summary>
    ''' The IAsyncResult returned here must be handed to EndEncryptPassword to obtain the result or
    ''' any fault raised by the call.
    ''' </summary>
    Public Function BeginEncryptPassword(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal pwd As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("EncryptPassword", New Object() {fstkey, sndkey, path, pwd}, callback, asyncState)
    End Function
    
    Public Function EndEncryptPassword(ByVal asyncResult As System.IAsyncResult) As Object
        ' EndInvoke blocks until the call finishes and rethrows any SOAP fault or transport error.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return results(0)
    End Function
    
    ''' <summary>
    ''' Starts the call with a Nothing userState, so the call cannot be told apart from others in
    ''' the event or cancelled individually through CancelAsync.
    ''' </summary>
    Public Overloads Sub EncryptPasswordAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal pwd As String)
        Me.EncryptPasswordAsync(fstkey, sndkey, path, pwd, Nothing)
    End Sub
    
    ''' <summary>
    ''' The userState is carried through to the Completed event and is also the key CancelAsync
    ''' matches to cancel this call.
    ''' </summary>
    Public Overloads Sub EncryptPasswordAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal pwd As String, ByVal userState As Object)
        ' The delegate is created lazily and cached so repeated calls share one callback instance.
        If (Me.EncryptPasswordOperationCompleted Is Nothing) Then
            Me.EncryptPasswordOperationCompleted = AddressOf Me.OnEncryptPasswordOperationCompleted
        End If
        ' InvokeAsync returns at once; when the call finishes, the callback runs on the
        ' synchronization context that was current when this method was called.
        Me.InvokeAsync("EncryptPassword", New Object() {fstkey, sndkey, path, pwd}, Me.EncryptPasswordOperationCompleted, userState)
    End Sub
    
    Private Sub OnEncryptPasswordOperationCompleted(ByVal arg As Object)
        ' EncryptPasswordCompletedEvent is the event's implicit backing field; when no handler is
        ' attached, the outcome is discarded without building event args.
        If (Not (Me.EncryptPasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Error and Cancelled are forwarded as they are, so a failed or cancelled call still
            ' raises the event, and reading Result then throws instead of returning a value.
            RaiseEvent EncryptPasswordCompleted(Me, New EncryptPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfPasswordUtility/Service1/DecryptPasswordOnly", RequestNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", ResponseNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DecryptPasswordOnly(ByVal fstkey As String, ByVal sndkey As String) As String
        Dim results() As Object = Me.Invoke("DecryptPasswordOnly", New Object() {fstkey, sndkey})
        ' With Option Strict Off the conversion happens at run time; a nil response element comes
        ' back as Nothing rather than throwing.
        Return CType(results(0),String)
    End Function
    
    Public Function BeginDecryptPasswordOnly(ByVal fstkey As String, ByVal sndkey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same Begin/End contract as EncryptPassword, with only the two keys sent.
        Return Me.BeginInvoke("DecryptPasswordOnly", New Object() {fstkey, sndkey}, callback, asyncState)
    End Function
    
    Public Function EndDecryptPasswordOnly(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub DecryptPasswordOnlyAsync(ByVal fstkey As String, ByVal sndkey As String)
        Me.DecryptPasswordOnlyAsync(fstkey, sndkey, Nothing)
    End Sub
    
    ''' <summary>
    ''' Same lazy-callback pattern as EncryptPasswordAsync, keyed by its own field so each
    ''' operation's completions route to its own event.
    ''' </summary>
    Public Overloads Sub DecryptPasswordOnlyAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal userState As Object)
        If (Me.DecryptPasswordOnlyOperationCompleted Is Nothing) Then
            Me.DecryptPasswordOnlyOperationCompleted = AddressOf Me.OnDecryptPasswordOnlyOperationCompleted
        End If
        Me.InvokeAsync("DecryptPasswordOnly", New Object() {fstkey, sndkey}, Me.DecryptPasswordOnlyOperationCompleted, userState)
    End Sub
    
    Private Sub OnDecryptPasswordOnlyOperationCompleted(ByVal arg As Object)
        ' Skips building event args when nothing is subscribed.
        If (Not (Me.DecryptPasswordOnlyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DecryptPasswordOnlyCompleted(Me, New DecryptPasswordOnlyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfPasswordUtility/Service1/DecryptPassword", RequestNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", ResponseNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DecryptPassword(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String) As String
        ' Sends the two keys plus path in that order, matching the parameter order the server
        ' expects.
        Dim results() As Object = Me.Invoke("DecryptPassword", New Object() {fstkey, sndkey, path})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginDecryptPassword(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("DecryptPassword", New Object() {fstkey, sndkey, path}, callback, asyncState)
    End Function
    
    Public Function EndDecryptPassword(ByVal asyncResult As System.IAsyncResult) As String
        ' Any server fault surfaces here rather than in BeginDecryptPassword.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub DecryptPasswordAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String)
        Me.DecryptPasswordAsync(fstkey, sndkey, path, Nothing)
    End Sub
    
    ''' <summary>
    ''' A userState that is still in use by another pending call on this instance makes InvokeAsync
    ''' throw, so callers running concurrent calls need distinct states.
    ''' </summary>
    Public Overloads Sub DecryptPasswordAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal userState As Object)
        If (Me.DecryptPasswordOperationCompleted Is Nothing) Then
            Me.DecryptPasswordOperationCompleted = AddressOf Me.OnDecryptPasswordOperationCompleted
        End If
        Me.InvokeAsync("DecryptPassword", New Object() {fstkey, sndkey, path}, Me.DecryptPasswordOperationCompleted, userState)
    End Sub
    
    Private Sub OnDecryptPasswordOperationCompleted(ByVal arg As Object)
        ' Reads the backing field for DecryptPasswordCompleted to see whether any handler is
        ' attached.
        If (Not (Me.DecryptPasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DecryptPasswordCompleted(Me, New DecryptPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfPasswordUtility/Service1/chkAuthenticatedADUser", RequestNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", ResponseNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function chkAuthenticatedADUser(ByVal usr As String, ByVal pwd As String) As Boolean
        ' usr and pwd are sent as the two wrapped request elements named after these parameters.
        Dim results() As Object = Me.Invoke("chkAuthenticatedADUser", New Object() {usr, pwd})
        ' CType of a Nothing response element to Boolean yields False, so an empty result reads
        ' the same as a failed check.
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BeginchkAuthenticatedADUser(ByVal usr As String, ByVal pwd As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("chkAuthenticatedADUser", New Object() {usr, pwd}, callback, asyncState)
    End Function
    
    Public Function EndchkAuthenticatedADUser(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' EndInvoke rethrows faults, so a False return means the service itself returned false or
        ' an empty value.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub chkAuthenticatedADUserAsync(ByVal usr As String, ByVal pwd As String)
        Me.chkAuthenticatedADUserAsync(usr, pwd, Nothing)
    End Sub
    
    ''' <summary>
    ''' Uses its own callback field so completions raise chkAuthenticatedADUserCompleted and no
    ''' other event.
    ''' </summary>
    Public Overloads Sub chkAuthenticatedADUserAsync(ByVal usr As String, ByVal pwd As String, ByVal userState As Object)
        If (Me.chkAuthenticatedADUserOperationCompleted Is Nothing) Then
            Me.chkAuthenticatedADUserOperationCompleted = AddressOf Me.OnchkAuthenticatedADUserOperationCompleted
        End If
        Me.InvokeAsync("chkAuthenticatedADUser", New Object() {usr, pwd}, Me.chkAuthenticatedADUserOperationCompleted, userState)
    End Sub
    
    Private Sub OnchkAuthenticatedADUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.chkAuthenticatedADUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The typed args wrap the same four values as the other operations' args.
            RaiseEvent chkAuthenticatedADUserCompleted(Me, New chkAuthenticatedADUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfPasswordUtility/Service1/DecryptPasswordForRI", RequestNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", ResponseNamespace:="http://tempuri.org/ConfPasswordUtility/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function DecryptPasswordForRI(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String) As String
        ' Same argument shape as DecryptPassword but a separate remote operation with its own SOAP
        ' action.
        Dim results() As Object = Me.Invoke("DecryptPasswordForRI", New Object() {fstkey, sndkey, path})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginDecryptPasswordForRI(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("DecryptPasswordForRI", New Object() {fstkey, sndkey, path}, callback, asyncState)
    End Function
    
    Public Function EndDecryptPasswordForRI(ByVal asyncResult As System.IAsyncResult) As String
        ' Converts element 0 to String at run time, as the synchronous form does.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub DecryptPasswordForRIAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String)
        Me.DecryptPasswordForRIAsync(fstkey, sndkey, path, Nothing)
    End Sub
    
    ''' <summary>
    ''' Lazily binds its callback like the other Async methods.
    ''' </summary>
    Public Overloads Sub DecryptPasswordForRIAsync(ByVal fstkey As String, ByVal sndkey As String, ByVal path As String, ByVal userState As Object)
        If (Me.DecryptPasswordForRIOperationCompleted Is Nothing) Then
            Me.DecryptPasswordForRIOperationCompleted = AddressOf Me.OnDecryptPasswordForRIOperationCompleted
        End If
        Me.InvokeAsync("DecryptPasswordForRI", New Object() {fstkey, sndkey, path}, Me.DecryptPasswordForRIOperationCompleted, userState)
    End Sub
    
    Private Sub OnDecryptPasswordForRIOperationCompleted(ByVal arg As Object)
        ' Nothing is raised when no handler is attached to DecryptPasswordForRICompleted.
        If (Not (Me.DecryptPasswordForRICompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DecryptPasswordForRICompleted(Me, New DecryptPasswordForRICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Forwards to the base class, which cancels the pending Async call started with this exact
    ''' userState; that call's Completed event then reports Cancelled as True.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class EncryptPasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The deserialized response values; only element 0, the operation's return value, is read.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend scope means the args are built only inside this assembly, by the completion callback.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Reading Result before checking Error or Cancelled is allowed but throws if either is set.
    ''' </summary>
    Public ReadOnly Property Result() As Object
        Get
            ' Throws a TargetInvocationException wrapping Error when the call failed, or an
            ' InvalidOperationException when it was cancelled, before the array is touched.
            Me.RaiseExceptionIfNecessary
            ' The CType to Object is a no-op kept to match the declared type.
            Return CType(Me.results(0),Object)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class DecryptPasswordOnlyCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the response array passed in by OnDecryptPasswordOnlyOperationCompleted.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' exception, cancelled and userState go to the base class, which exposes them as Error,
    ''' Cancelled and UserState.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Guards the read so a failed call never returns a stale or empty value.
            Me.RaiseExceptionIfNecessary
            ' A nil response element gives Nothing here.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class DecryptPasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the response array for a DecryptPassword call; element 0 is the decrypted string.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' The base constructor stores the failure and cancellation state that
    ''' RaiseExceptionIfNecessary checks later.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Rethrows the call's failure or cancellation instead of returning a result.
            Me.RaiseExceptionIfNecessary
            ' Converts the first response element to String at run time; Nothing passes through
            ' unchanged.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
