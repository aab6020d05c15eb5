' Stand-in for the product database's remote-connection web service (SOAP 1.1, the operations of
' src/SelvaTo), answering from a ProcedureStore, and for the customer feedback service of
' src/CustomerFeedbackWS, which keeps each feedback in a folder. Serves on loopback only.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports VelveTra.Support

Public Class Server
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const RemoteNs As String = "http://tempuri@lorvivia.co.uk/"
    Private Const FeedbackNs As String = "http://lorvivia.co.uk/strumis/customerfeedback"
    Private ReadOnly mListener As New HttpListener
    ''' <summary>Where each feedback is kept: a folder feedbackN with feedback.xml and the attachment.</summary>
    Public ReadOnly FeedbackFolder As String
    Private mFeedbackCount As Integer

    Public ReadOnly Store As New ProcedureStore
    ''' <summary>What UseCompression answers, so Database.vb takes that path.</summary>
    Public UseCompression As Boolean
    Public ReadOnly Port As Integer

    ''' <summary>Port 0 takes a free loopback port.</summary>
    Public Sub New(ByVal port As Integer, ByVal compression As Boolean, Optional ByVal feedbackFolder As String = Nothing)
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Me.Port = port
        UseCompression = compression
        Me.FeedbackFolder = feedbackFolder
        mListener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        mListener.Prefixes.Add("http://localhost:" & port & "/")
    End Sub

    Public ReadOnly Property Url() As String
        Get
            Return "http://127.0.0.1:" & Port & "/StruMISRemoteConnection.asmx"
        End Get
    End Property

    ''' <summary>The address UserFeedback takes; it adds CustomerService.asmx itself.</summary>
    Public ReadOnly Property FeedbackUrl() As String
        Get
            Return "http://127.0.0.1:" & Port & "/CustomerService/"
        End Get
    End Property

    Public Sub Start()
        mListener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Sub Serve()
        While mListener.IsListening
            Dim context As HttpListenerContext
            Try
                context = mListener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(context))
        End While
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim reply As String
        Dim status As Integer = 200
        Try
            Dim request As New XmlDocument
            request.Load(context.Request.InputStream)
            ' The operation is taken from the first element in the SOAP body, and the SOAPAction
            ' header is ignored; an ASP.NET web service routes on the SOAPAction header by
            ' default.
            Dim operation As XmlElement = CType(request.GetElementsByTagName("Body", SoapNs)(0).SelectSingleNode("*"), XmlElement)
            If context.Request.Url.AbsolutePath.EndsWith("CustomerService.asmx", StringComparison.OrdinalIgnoreCase) Then
                reply = Envelope(Feedback(operation))
            Else
                reply = Envelope(Remote(operation))
            End If
        Catch ex As Exception
            status = 500
            Dim message As String = ex.Message
            If TypeOf ex Is ProcedureException Then message = "Server was unable to process request. ---> ¦50000¦stand-in¦" & ex.Message & "¦"
            reply = Envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & SecurityElement(message) & "</faultstring></soap:Fault>")
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Shared Function SecurityElement(ByVal text As String) As String
        Return Global.System.Security.SecurityElement.Escape(text)
    End Function

    Private Shared Function Envelope(ByVal body As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNs & """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><soap:Body>" & body & "</soap:Body></soap:Envelope>"
    End Function

    Private Shared Function Response(ByVal operation As String, ByVal ns As String, ByVal result As String) As String
        Return "<" & operation & "Response xmlns=""" & ns & """>" & result & "</" & operation & "Response>"
    End Function

    Private Function Remote(ByVal operation As XmlElement) As String
        Dim name As String = operation.LocalName
        Dim command As String = Nothing
        If operation("pstrXML", RemoteNs) IsNot Nothing Then command = operation("pstrXML", RemoteNs).InnerText
        If operation("parrXML", RemoteNs) IsNot Nothing Then command = Compression.DeCompressToString(Convert.FromBase64String(operation("parrXML", RemoteNs).InnerText))
        Dim result As String
        Select Case name
            Case "UseCompression"
                result = "<UseCompressionResult>" & UseCompression.ToString().ToLower() & "</UseCompressionResult>"
            Case "Status"
                result = "<StatusResult><Status>Running</Status></StatusResult>"
            Case "ExecuteUnCompressedDataSet"
                result = DataSetResult(name, CType(Store.Execute(command, ResultKind.DataSet), DataSet))
            Case "ExecuteCompressedDataSet"
                result = Base64Result(name, Compression.Compress(CType(Store.Execute(command, ResultKind.DataSet), DataSet)))
            Case "ExecuteUnCompressedScalar", "ExecuteCompressedScalar"
                result = ScalarResult(name, Store.Execute(command, ResultKind.Scalar))
            Case "ExecuteUnCompressedXML"
                result = "<" & name & "Result>" & SecurityElement(CStr(Store.Execute(command, ResultKind.Xml))) & "</" & name & "Result>"
            Case "ExecuteCompressedXML"
                result = Base64Result(name, Compression.Compress(CStr(Store.Execute(command, ResultKind.Xml))))
            Case Else
                Throw New InvalidOperationException("Unknown operation " & name)
        End Select
        Return Response(name, RemoteNs, result)
    End Function

    Private Shared Function Base64Result(ByVal name As String, ByVal bytes As Byte()) As String
        Return "<" & name & "Result>" & Convert.ToBase64String(bytes) & "</" & name & "Result>"
    End Function

    ''' <summary>A DataSet goes as its schema followed by a diffgram, as the client's serializer reads it.</summary>
    Private Shared Function DataSetResult(ByVal name As String, ByVal data As DataSet) As String
        Dim text As New StringWriter
        Dim settings As New XmlWriterSettings
        settings.OmitXmlDeclaration = True
        Using writer As XmlWriter = XmlWriter.Create(text, settings)
            writer.WriteStartElement(name & "Result", RemoteNs)
            data.WriteXmlSchema(writer)
            data.WriteXml(writer, XmlWriteMode.DiffGram)
            writer.WriteEndElement()
        End Using
        Return text.ToString()
    End Function

    ''' <summary>A scalar goes with its xsi:type; nothing leaves the result out.</summary>
    Private Shared Function ScalarResult(ByVal name As String, ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Dim xsdType As String
        Dim text As String
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.Int32 : xsdType = "int" : text = XmlConvert.ToString(CInt(value))
            Case TypeCode.Int64 : xsdType = "long" : text = XmlConvert.ToString(CLng(value))
            Case TypeCode.Int16 : xsdType = "short" : text = XmlConvert.ToString(CShort(value))
            Case TypeCode.Byte : xsdType = "unsignedByte" : text = XmlConvert.ToString(CByte(value))
            Case TypeCode.Double : xsdType = "double" : text = XmlConvert.ToString(CDbl(value))
            Case TypeCode.Single : xsdType = "float" : text = XmlConvert.ToString(CSng(value))
            Case TypeCode.Decimal : xsdType = "decimal" : text = XmlConvert.ToString(CDec(value))
            Case TypeCode.Boolean : xsdType = "boolean" : text = XmlConvert.ToString(CBool(value))
            Case TypeCode.DateTime : xsdType = "dateTime" : text = XmlConvert.ToString(CDate(value), XmlDateTimeSerializationMode.RoundtripKind)
            Case Else
                If TypeOf value Is Byte() Then
                    xsdType = "base64Binary" : text = Convert.ToBase64String(CType(value, Byte()))
                Else
                    xsdType = "string" : text = SecurityElement(value.ToString())
                End If
        End Select
        Return "<" & name & "Result xsi:type=""xsd:" & xsdType & """>" & text & "</" & name & "Result>"
    End Function

    ''' <summary>SendFeedback keeps the fields and the decoded attachment in the feedback folder.</summary>
    Private Function Feedback(ByVal operation As XmlElement) As String
        Select Case operation.LocalName
            Case "TestConnection"
                Return Response("TestConnection", FeedbackNs, "<TestConnectionResult>true</TestConnectionResult>")
            Case "SendFeedback"
                Dim number As Integer = Threading.Interlocked.Increment(mFeedbackCount)
                Dim entry As String = Path.Combine(FeedbackFolder, "feedback" & number)
                Directory.CreateDirectory(entry)
                Dim fields As New XmlDocument
                fields.AppendChild(fields.CreateElement("Feedback"))
                For Each field As XmlElement In operation.SelectNodes("*")
                    If field.LocalName <> "Attachment" Then fields.DocumentElement.AppendChild(fields.CreateElement(field.LocalName)).InnerText = field.InnerText
                Next
                fields.Save(Path.Combine(entry, "feedback.xml"))
                Dim attachment As XmlElement = operation("Attachment", FeedbackNs)
                Dim fileName As XmlElement = operation("filename", FeedbackNs)
                If attachment IsNot Nothing AndAlso attachment.InnerText <> "" Then
                    File.WriteAllBytes(Path.Combine(entry, Path.GetFileName(fileName.InnerText)), Convert.FromBase64String(attachment.InnerText))
                End If
                Return Response("SendFeedback", FeedbackNs, "")
            Case Else
                Throw New InvalidOperationException("Unknown operation " & operation.LocalName)
        End Select
    End Function

End Class
