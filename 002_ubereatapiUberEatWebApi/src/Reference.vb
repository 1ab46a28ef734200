' Wraps three SOAP operations of a remote web service, HelloWorld, update_menu and get_store_menu,
' in a SoapHttpClientProtocol subclass, and offers each one as a blocking call and as an
' event-based asynchronous call. The blocking methods pass their arguments in order to Invoke and
' cast the first element of the reply array to String. The asynchronous methods give InvokeAsync a
' callback that is cached on first use. When the call finishes, that callback wraps the results,
' error, cancellation flag and user state in an event args class for that operation and raises the
' matching Completed event. The class also records whether the caller set default credentials, so
' that moving Url away from a local endpoint turns off credentials that were only enabled
' automatically.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="UberWebApiSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class UberWebApi
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Each operation's SendOrPostCallback field is created on the first async call for that
    ''' operation and reused after that, and InvokeAsync posts the completion to it.
    ''' </summary>
    Private HelloWorldOperationCompleted As System.Threading.SendOrPostCallback
    
    Private update_menuOperationCompleted As System.Threading.SendOrPostCallback
    
    Private get_store_menuOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' False only while default credentials were enabled automatically for a local endpoint, and
    ''' only then does the Url setter reset them.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' The base Url is still Nothing at this point, so the shadowed setter's credential reset
        ' cannot fire on this first assignment.
        Me.Url = My.MySettings.Default.ubereat_api_UberEat_UberWebApi
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            ' This must come after the assignment above, because the shadowed
            ' UseDefaultCredentials setter has just marked the flag True.
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Credentials are cleared only when all three conditions hold. For example, a
            ' localhost URL on port 8080 with automatic credentials, replaced by a remote host,
            ' ends with UseDefaultCredentials False, while credentials the caller set are left
            ' alone.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' This writes MyBase directly so the explicit flag stays False.
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Any assignment, even False, counts as explicit and stops the Url setter from
            ' changing the value later.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    '''<remarks/>
    Public Event HelloWorldCompleted As HelloWorldCompletedEventHandler
    
    '''<remarks/>
    Public Event update_menuCompleted As update_menuCompletedEventHandler
    
    '''<remarks/>
    Public Event get_store_menuCompleted As get_store_menuCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/HelloWorld", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function HelloWorld() As String
        ' HelloWorld takes no parameters, so the argument array is empty. Invoke returns the reply
        ' elements in order, and element 0 holds the string return value.
        Dim results() As Object = Me.Invoke("HelloWorld", New Object(-1) {})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub HelloWorldAsync()
        ' Forwards with Nothing as user state, so this call cannot later be singled out by
        ' CancelAsync.
        Me.HelloWorldAsync(Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub HelloWorldAsync(ByVal userState As Object)
        ' The delegate is bound once and then reused for every later HelloWorld async call on this
        ' instance.
        If (Me.HelloWorldOperationCompleted Is Nothing) Then
            Me.HelloWorldOperationCompleted = AddressOf Me.OnHelloWorldOperationCompleted
        End If
        Me.InvokeAsync("HelloWorld", New Object(-1) {}, Me.HelloWorldOperationCompleted, userState)
    End Sub
    
    Private Sub OnHelloWorldOperationCompleted(ByVal arg As Object)
        ' HelloWorldCompletedEvent is the event's hidden backing field. With no handler attached,
        ' the completion, including any error, is silently dropped.
        If (Not (Me.HelloWorldCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent HelloWorldCompleted(Me, New HelloWorldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/update_menu", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function update_menu(ByVal store_id As String, ByVal new_menu_json As String) As String
        ' Arguments go in the order the operation declares them, store_id then new_menu_json, and
        ' the menu travels as a plain string.
        Dim results() As Object = Me.Invoke("update_menu", New Object() {store_id, new_menu_json})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub update_menuAsync(ByVal store_id As String, ByVal new_menu_json As String)
        ' Same as the overload below, with no user state.
        Me.update_menuAsync(store_id, new_menu_json, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub update_menuAsync(ByVal store_id As String, ByVal new_menu_json As String, ByVal userState As Object)
        If (Me.update_menuOperationCompleted Is Nothing) Then
            Me.update_menuOperationCompleted = AddressOf Me.Onupdate_menuOperationCompleted
        End If
        ' Same flow as HelloWorldAsync, with the lazily bound callback and the two arguments in
        ' declared order.
        Me.InvokeAsync("update_menu", New Object() {store_id, new_menu_json}, Me.update_menuOperationCompleted, userState)
    End Sub
    
    Private Sub Onupdate_menuOperationCompleted(ByVal arg As Object)
        ' The result is delivered only to attached update_menuCompleted handlers.
        If (Not (Me.update_menuCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent update_menuCompleted(Me, New update_menuCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/get_store_menu", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function get_store_menu(ByVal store_id As String) As String
        ' The single store_id argument is sent, and element 0 of the reply is returned as the menu
        ' string.
        Dim results() As Object = Me.Invoke("get_store_menu", New Object() {store_id})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub get_store_menuAsync(ByVal store_id As String)
        ' Forwards with Nothing as user state.
        Me.get_store_menuAsync(store_id, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub get_store_menuAsync(ByVal store_id As String, ByVal userState As Object)
        ' Lazily binds the completion callback once per instance, as for the other operations.
        If (Me.get_store_menuOperationCompleted Is Nothing) Then
            Me.get_store_menuOperationCompleted = AddressOf Me.Onget_store_menuOperationCompleted
        End If
        Me.InvokeAsync("get_store_menu", New Object() {store_id}, Me.get_store_menuOperationCompleted, userState)
    End Sub
    
    Private Sub Onget_store_menuOperationCompleted(ByVal arg As Object)
        ' Without a get_store_menuCompleted handler, the finished call is ignored.
        If (Not (Me.get_store_menuCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent get_store_menuCompleted(Me, New get_store_menuCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' The userState must be the same object passed to the async call that should be cancelled.
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Nothing and String.Empty are rejected before New Uri, which throws on them. Any other
        ' string that is not an absolute URI still throws at the next step.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class HelloWorldCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the raw reply array taken from InvokeCompletedEventArgs.Results.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' After a failed call this throws a TargetInvocationException wrapping Error, and
            ' after a cancelled call an InvalidOperationException, so results is indexed only on
            ' success.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class update_menuCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws like HelloWorldCompletedEventArgs.Result when update_menu failed or was
            ' cancelled.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class get_store_menuCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws when get_store_menu failed or was cancelled. Otherwise element 0 is the
            ' returned menu string.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
Public Delegate Sub HelloWorldCompletedEventHandler(ByVal sender As Object, ByVal e As HelloWorldCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
Public Delegate Sub get_store_menuCompletedEventHandler(ByVal sender As Object, ByVal e As get_store_menuCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
Public Delegate Sub update_menuCompletedEventHandler(ByVal sender As Object, ByVal e As update_menuCompletedEventArgs)
