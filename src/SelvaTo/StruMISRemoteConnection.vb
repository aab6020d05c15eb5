' Calls a remote SOAP web service over HTTP and maps each of its eight operations onto .NET types.
' The operations are a compression flag query, three execute operations (DataSet, scalar and XML
' results) each in a string form and a byte-array form, and a status query. Every operation comes
' in three call styles: a blocking call through Invoke, a Begin/End pair built on BeginInvoke and
' EndInvoke, and an event style where InvokeAsync completes through a cached callback that raises
' a Completed event. The endpoint address is read from application settings at construction. A
' private flag ties the Url and UseDefaultCredentials properties together, so credentials turned
' on for a local endpoint are turned off again when the address moves elsewhere, unless the caller
' set them directly.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace SelvaTo
    
    ''' <summary>
    ''' The binding attribute names the SOAP binding and namespace that every method attribute below
    ''' also uses. DebuggerStepThrough makes the debugger step over this class's code, and the base
    ''' class supplies the XML serialization and the HTTP transport.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="StruMISRemoteConnectionSoap", [Namespace]:="http://tempuri@lorvivia.co.uk/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class StruMISRemoteConnection
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks for the event-style calls, one per operation. Each starts as
        ''' Nothing, is created on the first Async call for its operation, and is then reused for
        ''' every later call.
        ''' </summary>
        Private UseCompressionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private StatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credentials choice should be left alone: the constructor sets it for
        ''' non-local endpoints, and every write to UseDefaultCredentials sets it too. It is False
        ''' only after the constructor turned on default credentials for a local endpoint, which
        ''' lets the Url setter turn them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from settings, then picks credentials by whether that endpoint is
        ''' local.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter below rather than straight to the base
            ' property.
            Me.Url = My.MySettings.Default.VelveTra_SelvaTo_StruMISRemoteConnection
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This write goes through the shadowed setter, which sets the flag to True. The
                ' next line must follow it to put the flag back to False; otherwise a later move
                ' to a remote address would keep default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote endpoint leaves credentials at the base default and marks the choice as
                ' settled, so later address changes never touch them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the address can undo credentials that were only
        ''' turned on because the old address was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, credentials were
                ' not set explicitly, and the new address is not local. For example, moving from
                ' localhost port 8080 to another host turns default credentials off. Moving from
                ' localhost port 8080 to localhost port 9090 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller made the choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter never changes credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event is raised by its matching On...OperationCompleted method once an event-style
        ''' call ends, carrying the result or the error.
        ''' </summary>
        Public Event UseCompressionCompleted As UseCompressionCompletedEventHandler
        
        Public Event ExecuteUnCompressedDataSetCompleted As ExecuteUnCompressedDataSetCompletedEventHandler
        
        Public Event ExecuteCompressedDataSetCompleted As ExecuteCompressedDataSetCompletedEventHandler
        
        Public Event ExecuteUnCompressedScalarCompleted As ExecuteUnCompressedScalarCompletedEventHandler
        
        Public Event ExecuteCompressedScalarCompleted As ExecuteCompressedScalarCompletedEventHandler
        
        Public Event ExecuteUnCompressedXMLCompleted As ExecuteUnCompressedXMLCompletedEventHandler
        
        Public Event ExecuteCompressedXMLCompleted As ExecuteCompressedXMLCompletedEventHandler
        
        Public Event StatusCompleted As StatusCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call asking the service for its compression flag. Invoke serializes the
        ''' arguments under the rules in the attribute, sends the request, and throws if the service
        ''' answers with a SOAP fault. The first element of the results is the return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/UseCompression", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UseCompression() As Boolean
            ' New Object(-1) {} is an empty argument array, because the operation takes no
            ' parameters.
            Dim results() As Object = Me.Invoke("UseCompression", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the call without blocking. The returned IAsyncResult must be passed to
        ''' EndUseCompression to get the value.
        ''' </summary>
        Public Function BeginUseCompression(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UseCompression", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the call started by BeginUseCompression finishes, and surfaces any failure
        ''' of that call here.
        ''' </summary>
        Public Function EndUseCompression(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Event-style call with no user state, so the completed event reports Nothing as its
        ''' UserState.
        ''' </summary>
        Public Overloads Sub UseCompressionAsync()
            Me.UseCompressionAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking; when it ends, the cached callback raises
        ''' UseCompressionCompleted. userState comes back in the event arguments and is the value to
        ''' hand to CancelAsync to cancel this call.
        ''' </summary>
        Public Overloads Sub UseCompressionAsync(ByVal userState As Object)
            ' Creates the delegate once and reuses it, so repeated calls do not build a new
            ' callback each time.
            If (Me.UseCompressionOperationCompleted Is Nothing) Then
                Me.UseCompressionOperationCompleted = AddressOf Me.OnUseCompressionOperationCompleted
            End If
            Me.InvokeAsync("UseCompression", New Object(-1) {}, Me.UseCompressionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the completion from InvokeAsync and forwards its results, error, cancel flag
        ''' and user state to UseCompressionCompleted.
        ''' </summary>
        Private Sub OnUseCompressionOperationCompleted(ByVal arg As Object)
            ' UseCompressionCompletedEvent is the backing delegate that Visual Basic creates for
            ' the event. When no handler is attached, the outcome is dropped.
            If (Not (Me.UseCompressionCompletedEvent) Is Nothing) Then
                ' The argument arrives typed as Object and is cast to the library's completion
                ' arguments to read its four parts.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UseCompressionCompleted(Me, New UseCompressionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends request XML as a string and gets back a DataSet that the serializer rebuilds from
        ''' the response. The Begin/End and Async members below follow the UseCompression pattern,
        ''' with pstrXML as the only argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedDataSet", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedDataSet(ByVal pstrXML As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedDataSet", New Object() {pstrXML})
            ' The cast throws if the deserialized result is not a DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' The same pstrXML must be given here as for the blocking call; the result comes from
        ''' EndExecuteUnCompressedDataSet.
        ''' </summary>
        Public Function BeginExecuteUnCompressedDataSet(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedDataSet", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteUnCompressedDataSet(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedDataSetAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedDataSetAsync(pstrXML, Nothing)
        End Sub
        
        Public Overloads Sub ExecuteUnCompressedDataSetAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedDataSetOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedDataSetOperationCompleted = AddressOf Me.OnExecuteUnCompressedDataSetOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedDataSet", New Object() {pstrXML}, Me.ExecuteUnCompressedDataSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same forwarding as for UseCompression: the event fires only when a handler is attached.
        ''' </summary>
        Private Sub OnExecuteUnCompressedDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedDataSetCompleted(Me, New ExecuteUnCompressedDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Byte-array form of the DataSet call: both argument and result are byte arrays, written
        ''' into the XML as Base64 text because of the base64Binary attributes. Turning the returned
        ''' bytes back into data is left to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedDataSet", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedDataSet(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Dim results() As Object = Me.Invoke("ExecuteCompressedDataSet", New Object() {parrXML})
            Return CType(results(0),Byte())
        End Function
        
        Public Function BeginExecuteCompressedDataSet(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedDataSet", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedDataSet(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub ExecuteCompressedDataSetAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedDataSetAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback and userState handling as the other event-style calls, with the byte
        ''' array as the only argument.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedDataSetAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedDataSetOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedDataSetOperationCompleted = AddressOf Me.OnExecuteCompressedDataSetOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedDataSet", New Object() {parrXML}, Me.ExecuteCompressedDataSetOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCompressedDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedDataSetCompleted(Me, New ExecuteCompressedDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the first result as Object with no cast, so its runtime type is whatever the
        ''' serializer produced from the response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedScalar", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedScalar(ByVal pstrXML As String) As Object
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedScalar", New Object() {pstrXML})
            Return results(0)
        End Function
        
        Public Function BeginExecuteUnCompressedScalar(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedScalar", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteUnCompressedScalar(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedScalarAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedScalarAsync(pstrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completes through ExecuteUnCompressedScalarCompleted; its event arguments carry the
        ''' untyped result.
        ''' </summary>
        Public Overloads Sub ExecuteUnCompressedScalarAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedScalarOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedScalarOperationCompleted = AddressOf Me.OnExecuteUnCompressedScalarOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedScalar", New Object() {pstrXML}, Me.ExecuteUnCompressedScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteUnCompressedScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedScalarCompleted(Me, New ExecuteUnCompressedScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a byte array but returns Object, unlike the other byte-array calls, which return
        ''' bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedScalar", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedScalar(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As Object
            Dim results() As Object = Me.Invoke("ExecuteCompressedScalar", New Object() {parrXML})
            Return results(0)
        End Function
        
        Public Function BeginExecuteCompressedScalar(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedScalar", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedScalar(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
        
        Public Overloads Sub ExecuteCompressedScalarAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedScalarAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same pattern as the other event-style calls, keyed by userState.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedScalarAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedScalarOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedScalarOperationCompleted = AddressOf Me.OnExecuteCompressedScalarOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedScalar", New Object() {parrXML}, Me.ExecuteCompressedScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCompressedScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedScalarCompleted(Me, New ExecuteCompressedScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' String in and string out. The response text is returned as is, not parsed into a
        ''' document.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedXML", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedXML(ByVal pstrXML As String) As String
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedXML", New Object() {pstrXML})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginExecuteUnCompressedXML(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedXML", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteUnCompressedXML(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedXMLAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedXMLAsync(pstrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completes through ExecuteUnCompressedXMLCompleted with the response string in its
        ''' results.
        ''' </summary>
        Public Overloads Sub ExecuteUnCompressedXMLAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedXMLOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedXMLOperationCompleted = AddressOf Me.OnExecuteUnCompressedXMLOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedXML", New Object() {pstrXML}, Me.ExecuteUnCompressedXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteUnCompressedXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedXMLCompleted(Me, New ExecuteUnCompressedXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Byte array both ways, carried as Base64 in the SOAP message.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedXML", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedXML(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            Dim results() As Object = Me.Invoke("ExecuteCompressedXML", New Object() {parrXML})
            Return CType(results(0),Byte())
        End Function
        
        Public Function BeginExecuteCompressedXML(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedXML", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedXML(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub ExecuteCompressedXMLAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedXMLAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback and userState handling, with the byte array as the only argument.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedXMLAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedXMLOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedXMLOperationCompleted = AddressOf Me.OnExecuteCompressedXMLOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedXML", New Object() {parrXML}, Me.ExecuteCompressedXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCompressedXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedXMLCompleted(Me, New ExecuteCompressedXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments and returns the response content as an XmlNode, which the caller
        ''' reads as raw XML.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/Status", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Status() As System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("Status", New Object(-1) {})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Uses an empty argument array like the blocking form; pair it with EndStatus.
        ''' </summary>
        Public Function BeginStatus(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Status", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndStatus(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub StatusAsync()
            Me.StatusAsync(Nothing)
        End Sub
        
        Public Overloads Sub StatusAsync(ByVal userState As Object)
            If (Me.StatusOperationCompleted Is Nothing) Then
                Me.StatusOperationCompleted = AddressOf Me.OnStatusOperationCompleted
            End If
            Me.InvokeAsync("Status", New Object(-1) {}, Me.StatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the status completion to StatusCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.StatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent StatusCompleted(Me, New StatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base CancelAsync and forwards to it. userState picks which pending
        ''' event-style call to cancel, so it should match the value given to that call's Async
        ''' method.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty addresses are not local, and returning here skips Uri parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws on a string that is not an absolute URI, so a malformed
            ' settings value fails here, inside the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port gives the scheme's default port when the address names none. For http that
            ' is 80, which is below 1024, so an address with no port is never local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
