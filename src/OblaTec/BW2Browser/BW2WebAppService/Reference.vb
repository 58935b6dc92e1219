' Acts as a SOAP client for a remote web service with five operations: Ping, HandleRequest,
' FilterIP, ClearLog and HandleFunctionRequest. Every operation has a blocking method that goes
' through SoapHttpClientProtocol.Invoke. Every operation also has a pair of XxxAsync overloads
' that pass a cached SendOrPostCallback to InvokeAsync. That callback later turns the
' InvokeCompletedEventArgs into a typed completion event. The endpoint comes from application
' settings. A private flag records whether the caller chose the credential mode, so that moving
' off a localhost endpoint only clears credentials the class turned on itself.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.OblaTec.BW2Browser.BW2WebAppService
    
    ''' <summary>
    ''' Proxy for the service binding. Sync callers read return values directly. Async callers
    ''' subscribe to the XxxCompleted events before calling XxxAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BW2WebAppServiceSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class BW2WebAppService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' These completion callbacks stay Nothing until the first async call of their operation.
        ''' After that, one delegate is reused for every later call.
        ''' </summary>
        Private PingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HandleRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FilterIPOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ClearLogOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HandleFunctionRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller, or the constructor for a non-local endpoint, has fixed the
        ''' credential mode. While it is False, the Url setter may switch default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowed Url setter below, not straight to the base
            ' property.
            Me.Url = My.MySettings.Default.SolmeTia_BW2WebAppService_BW2WebAppService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the shadowed property marks the flag True, which is why the next line
                ' must run after it.
                Me.UseDefaultCredentials = true
                ' Resets the flag so that the credentials turned on here count as automatic and
                ' can be dropped if Url later points elsewhere.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set True, so later Url changes never touch
                ' UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the constructor uses a localhost address on port 8080, so credentials
                ' are on and the flag is False. Assigning a remote host then meets all three
                ' tests, and credentials are turned off before the switch. If the caller had set
                ' UseDefaultCredentials in between, the flag would be True and nothing changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property so the flag stays False and is not counted as a
                    ' caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed only to record that the caller made an explicit choice, which stops the Url
        ''' setter from overriding it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The completion events below are raised only when a handler is attached at completion
        ''' time.
        ''' </summary>
        Public Event PingCompleted As PingCompletedEventHandler
        
        Public Event HandleRequestCompleted As HandleRequestCompletedEventHandler
        
        Public Event FilterIPCompleted As FilterIPCompletedEventHandler
        
        Public Event ClearLogCompleted As ClearLogCompletedEventHandler
        
        Public Event HandleFunctionRequestCompleted As HandleFunctionRequestCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Ping", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Ping() As String
            ' An empty argument array matches the parameterless operation. The service's return
            ' value is the first element of the results array.
            Dim results() As Object = Me.Invoke("Ping", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub PingAsync()
            Me.PingAsync(Nothing)
        End Sub
        
        Public Overloads Sub PingAsync(ByVal userState As Object)
            ' Lazy creation means the handler is bound once per proxy instance, however many calls
            ' are started.
            If (Me.PingOperationCompleted Is Nothing) Then
                Me.PingOperationCompleted = AddressOf Me.OnPingOperationCompleted
            End If
            ' Returns at once. The outcome, including any error or cancellation, arrives later
            ' through the callback.
            Me.InvokeAsync("Ping", New Object(-1) {}, Me.PingOperationCompleted, userState)
        End Sub
        
        Private Sub OnPingOperationCompleted(ByVal arg As Object)
            ' With no subscriber the completion is dropped, so errors from this async call go
            ' unseen.
            If (Not (Me.PingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies results, error, cancel flag and user state into the typed args, whose
                ' Result getter rethrows the error.
                RaiseEvent PingCompleted(Me, New PingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/HandleRequest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HandleRequest(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal b() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Dim results() As Object = Me.Invoke("HandleRequest", New Object() {b})
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub HandleRequestAsync(ByVal b() As Byte)
            Me.HandleRequestAsync(b, Nothing)
        End Sub
        
        Public Overloads Sub HandleRequestAsync(ByVal b() As Byte, ByVal userState As Object)
            If (Me.HandleRequestOperationCompleted Is Nothing) Then
                Me.HandleRequestOperationCompleted = AddressOf Me.OnHandleRequestOperationCompleted
            End If
            ' The request array is handed over as is, not copied, before the asynchronous send.
            Me.InvokeAsync("HandleRequest", New Object() {b}, Me.HandleRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnHandleRequestOperationCompleted(ByVal arg As Object)
            If (Not (Me.HandleRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HandleRequestCompleted(Me, New HandleRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FilterIP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub FilterIP(ByVal ip As String)
            ' The operation has no return value, so the results array from Invoke is ignored.
            Me.Invoke("FilterIP", New Object() {ip})
        End Sub
        
        Public Overloads Sub FilterIPAsync(ByVal ip As String)
            Me.FilterIPAsync(ip, Nothing)
        End Sub
        
        Public Overloads Sub FilterIPAsync(ByVal ip As String, ByVal userState As Object)
            If (Me.FilterIPOperationCompleted Is Nothing) Then
                Me.FilterIPOperationCompleted = AddressOf Me.OnFilterIPOperationCompleted
            End If
            Me.InvokeAsync("FilterIP", New Object() {ip}, Me.FilterIPOperationCompleted, userState)
        End Sub
        
        Private Sub OnFilterIPOperationCompleted(ByVal arg As Object)
            If (Not (Me.FilterIPCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' FilterIP returns nothing, so plain AsyncCompletedEventArgs carries only error,
                ' cancel flag and state.
                RaiseEvent FilterIPCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ClearLog", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ClearLog()
            Me.Invoke("ClearLog", New Object(-1) {})
        End Sub
        
        Public Overloads Sub ClearLogAsync()
            Me.ClearLogAsync(Nothing)
        End Sub
        
        Public Overloads Sub ClearLogAsync(ByVal userState As Object)
            If (Me.ClearLogOperationCompleted Is Nothing) Then
                Me.ClearLogOperationCompleted = AddressOf Me.OnClearLogOperationCompleted
            End If
            Me.InvokeAsync("ClearLog", New Object(-1) {}, Me.ClearLogOperationCompleted, userState)
        End Sub
        
        Private Sub OnClearLogOperationCompleted(ByVal arg As Object)
            If (Not (Me.ClearLogCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Like FilterIP, ClearLog completes without a result, so no typed args class is
                ' needed.
                RaiseEvent ClearLogCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/HandleFunctionRequest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HandleFunctionRequest(ByVal [text] As String, ByVal pguid As String, ByVal uguid As String, ByVal fn As String, ByVal paramnames() As String, ByVal paramvalues() As String) As String
            ' The array order must match the parameter order of the service operation. The two
            ' string arrays go out as separate lists, and nothing here checks that they have equal
            ' length.
            Dim results() As Object = Me.Invoke("HandleFunctionRequest", New Object() {[text], pguid, uguid, fn, paramnames, paramvalues})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub HandleFunctionRequestAsync(ByVal [text] As String, ByVal pguid As String, ByVal uguid As String, ByVal fn As String, ByVal paramnames() As String, ByVal paramvalues() As String)
            Me.HandleFunctionRequestAsync([text], pguid, uguid, fn, paramnames, paramvalues, Nothing)
        End Sub
        
        Public Overloads Sub HandleFunctionRequestAsync(ByVal [text] As String, ByVal pguid As String, ByVal uguid As String, ByVal fn As String, ByVal paramnames() As String, ByVal paramvalues() As String, ByVal userState As Object)
            If (Me.HandleFunctionRequestOperationCompleted Is Nothing) Then
                Me.HandleFunctionRequestOperationCompleted = AddressOf Me.OnHandleFunctionRequestOperationCompleted
            End If
            ' The same six values go out in the same order as the blocking call, plus the caller's
            ' state object.
            Me.InvokeAsync("HandleFunctionRequest", New Object() {[text], pguid, uguid, fn, paramnames, paramvalues}, Me.HandleFunctionRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnHandleFunctionRequestOperationCompleted(ByVal arg As Object)
            If (Not (Me.HandleFunctionRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers read the returned string through Result, which throws if the call
                ' failed or was cancelled.
                RaiseEvent HandleFunctionRequestCompleted(Me, New HandleFunctionRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' To cancel a pending call, pass the same userState object that was given to its XxxAsync
        ''' method.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Example: localhost on port 8080 gives True. Localhost on port 80 gives False because the
        ''' port is below 1024. Any other host text gives False, since the name is compared
        ''' case-insensitively as text, not resolved.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A missing URL counts as not local, so the constructor leaves the flag True.
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw, and the
            ' exception propagates to the Url setter or constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries the Ping reply to PingCompleted subscribers. It holds the raw results array until
    ''' Result is read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds these args from a completed invocation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so the cast below runs only on a
                ' successful result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the byte array returned by HandleRequest to asynchronous subscribers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HandleRequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                ' The returned array is the one deserialized from the response, without a further
                ' copy here.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the string returned by HandleFunctionRequest to asynchronous subscribers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HandleFunctionRequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Signature for PingCompleted handlers. The sender is the proxy instance that raised the
    ''' event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub PingCompletedEventHandler(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub HandleRequestCompletedEventHandler(ByVal sender As Object, ByVal e As HandleRequestCompletedEventArgs)
    
    ''' <summary>
    ''' The two operations without results take handlers with the base AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub FilterIPCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub ClearLogCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Signature for HandleFunctionRequestCompleted handlers, which read the reply through
    ''' e.Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub HandleFunctionRequestCompletedEventHandler(ByVal sender As Object, ByVal e As HandleFunctionRequestCompletedEventArgs)
End Namespace
