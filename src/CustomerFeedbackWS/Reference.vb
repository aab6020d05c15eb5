' Calls a remote SOAP service with two operations: one submits a feedback record and the other
' returns a Boolean reachability check. Each operation comes in three forms: blocking, Begin/End
' pairs built on IAsyncResult, and event-based calls that report completion through an event.
' Every form packs its arguments into an object array in parameter order and passes it, with the
' operation name, to the inherited Invoke, BeginInvoke or InvokeAsync. The service reads these
' arguments by position, so the array order must match its parameter order. The constructor, the
' shadowed Url and UseDefaultCredentials properties and a private flag work together so that
' default credentials follow a local endpoint until a caller sets them explicitly.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CustomerFeedbackWS
    
    ''' <summary>
    ''' The binding name and namespace here, with the SOAP action and namespaces on each operation,
    ''' must match what the service publishes, or requests will not reach the intended operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.261"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CustomerFeedbackSoap", [Namespace]:="http://lorvivia.co.uk/strumis/customerfeedback")>  _
    Public Class CustomerFeedback
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for event-based SendFeedback calls; it is created on first use and
        ''' reused by every later call on this instance.
        ''' </summary>
        Private SendFeedbackOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completion callback for event-based TestConnection calls, created and reused the same
        ''' way.
        ''' </summary>
        Private TestConnectionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the credential setting is automatic. While it is False, moving Url from
        ''' a local address to a non-local one switches default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through Me rather than MyBase runs the shadowed Url setter below.
            Me.Url = "http://172.17.255.107/CustomerService/CustomerService.asmx"
            ' For example, localhost on port 8080 counts as local, while localhost on port 80, or
            ' any other host, does not.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must follow the line above, because the UseDefaultCredentials setter sets
                ' the flag to True. Resetting it keeps the choice automatic, so a later move to a
                ' remote Url can undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' With a non-local starting address the setting counts as already chosen, so the
                ' Url setter never changes credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when the address moves from local to non-local with
                ' no explicit choice made, e.g. from localhost:8080 to a remote host.
                ' Local-to-local changes, and any change after an explicit choice, leave them
                ' alone.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing the base property directly keeps the flag False, so the setting
                    ' stays automatic.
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
                ' Any assignment, even of the current value, counts as an explicit choice and
                ' stops the Url setter from changing credentials.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event SendFeedbackCompleted As SendFeedbackCompletedEventHandler
        
        '''<remarks/>
        Public Event TestConnectionCompleted As TestConnectionCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lorvivia.co.uk/strumis/customerfeedback/SendFeedback", RequestNamespace:="http://lorvivia.co.uk/strumis/customerfeedback", ResponseNamespace:="http://lorvivia.co.uk/strumis/customerfeedback", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SendFeedback(ByVal Name As String, ByVal Company As String, ByVal Reason As Integer, ByVal ClientVersion As String, ByVal ServerVersion As String, ByVal Comments As String, ByVal SystemModule As Integer, ByVal SystemObject As Integer, ByVal Attachment As String, ByVal filename As String)
            ' Blocks until the reply arrives and raises any failure as an exception. The operation
            ' returns nothing, so the results array is discarded.
            Me.Invoke("SendFeedback", New Object() {Name, Company, Reason, ClientVersion, ServerVersion, Comments, SystemModule, SystemObject, Attachment, filename})
        End Sub
        
        '''<remarks/>
        Public Function BeginSendFeedback(ByVal Name As String, ByVal Company As String, ByVal Reason As Integer, ByVal ClientVersion As String, ByVal ServerVersion As String, ByVal Comments As String, ByVal SystemModule As Integer, ByVal SystemObject As Integer, ByVal Attachment As String, ByVal filename As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking; pass the returned IAsyncResult to
            ' EndSendFeedback to finish the call and observe any failure.
            Return Me.BeginInvoke("SendFeedback", New Object() {Name, Company, Reason, ClientVersion, ServerVersion, Comments, SystemModule, SystemObject, Attachment, filename}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub EndSendFeedback(ByVal asyncResult As System.IAsyncResult)
            ' Waits if the call is still running and rethrows any failure from it.
            Me.EndInvoke(asyncResult)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendFeedbackAsync(ByVal Name As String, ByVal Company As String, ByVal Reason As Integer, ByVal ClientVersion As String, ByVal ServerVersion As String, ByVal Comments As String, ByVal SystemModule As Integer, ByVal SystemObject As Integer, ByVal Attachment As String, ByVal filename As String)
            ' Uses Nothing as the user state. CancelAsync identifies a call by its user state, so
            ' a call started this way cannot be singled out for cancellation.
            Me.SendFeedbackAsync(Name, Company, Reason, ClientVersion, ServerVersion, Comments, SystemModule, SystemObject, Attachment, filename, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SendFeedbackAsync(ByVal Name As String, ByVal Company As String, ByVal Reason As Integer, ByVal ClientVersion As String, ByVal ServerVersion As String, ByVal Comments As String, ByVal SystemModule As Integer, ByVal SystemObject As Integer, ByVal Attachment As String, ByVal filename As String, ByVal userState As Object)
            If (Me.SendFeedbackOperationCompleted Is Nothing) Then
                Me.SendFeedbackOperationCompleted = AddressOf Me.OnSendFeedbackOperationCompleted
            End If
            ' Returns at once; OnSendFeedbackOperationCompleted runs when the request ends, and
            ' userState is carried through so handlers can tell overlapping calls apart.
            Me.InvokeAsync("SendFeedback", New Object() {Name, Company, Reason, ClientVersion, ServerVersion, Comments, SystemModule, SystemObject, Attachment, filename}, Me.SendFeedbackOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendFeedbackOperationCompleted(ByVal arg As Object)
            ' SendFeedbackCompletedEvent is the hidden backing field Visual Basic creates for the
            ' event. With no handler attached nothing is raised, and the outcome, including any
            ' error, goes unobserved.
            If (Not (Me.SendFeedbackCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' SendFeedback has no result, so the plain completion type carries only the error,
                ' the cancelled flag and the user state.
                RaiseEvent SendFeedbackCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lorvivia.co.uk/strumis/customerfeedback/TestConnection", RequestNamespace:="http://lorvivia.co.uk/strumis/customerfeedback", ResponseNamespace:="http://lorvivia.co.uk/strumis/customerfeedback", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TestConnection() As Boolean
            ' New Object(-1) {} is a zero-length array, because the operation takes no parameters.
            Dim results() As Object = Me.Invoke("TestConnection", New Object(-1) {})
            ' The Boolean reply is the first and only element of the results.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginTestConnection(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TestConnection", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndTestConnection(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke rethrows any failure before the cast is reached.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub TestConnectionAsync()
            ' Uses Nothing as the user state, so this call cannot be cancelled individually.
            Me.TestConnectionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub TestConnectionAsync(ByVal userState As Object)
            If (Me.TestConnectionOperationCompleted Is Nothing) Then
                Me.TestConnectionOperationCompleted = AddressOf Me.OnTestConnectionOperationCompleted
            End If
            ' OnTestConnectionOperationCompleted runs when the request ends.
            Me.InvokeAsync("TestConnection", New Object(-1) {}, Me.TestConnectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnTestConnectionOperationCompleted(ByVal arg As Object)
            ' As with SendFeedback, the result is dropped when no handler is attached.
            If (Not (Me.TestConnectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole results array is passed on, and the Boolean is read from it only when
                ' a handler reads Result.
                RaiseEvent TestConnectionCompleted(Me, New TestConnectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending event-based call that was started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A null or empty address counts as non-local.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for a string that is not an absolute URI, and the
            ' constructor and Url setter both reach this line.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both conditions must hold, and the host comparison ignores case: for example,
            ' LOCALHOST on port 1024 counts as local, but localhost on port 1023 does not.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.261"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TestConnectionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results of the finished call; only the first element is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws instead of returning when the call failed or was cancelled, so handlers
                ' should check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.261")>  _
    Public Delegate Sub SendFeedbackCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.261")>  _
    Public Delegate Sub TestConnectionCompletedEventHandler(ByVal sender As Object, ByVal e As TestConnectionCompletedEventArgs)
    
End Namespace
