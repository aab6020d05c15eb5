Imports System.Net
Imports System.Net.Sockets
Imports VelveTra.Support
Imports Xunit

' BASE-01 and BASE-02: a stored-procedure call through Database, over the remote-connection service.
Public Class DatabaseTests
    Inherits StandInTest

    <Fact>
    Public Sub BASE01_CallReadsDataSetScalarAndXml()
        ' T takes a table name, its comma-separated columns, then the values row after row, so
        ' this registers a Stock table with rows IPE200/3/True and HEA100/4/False.
        Given("p_stock_get", T("Stock", "Name,Qty,Held", "IPE200", 3, True, "HEA100", 4, False))
        Dim db As New Database("p_stock_get", Url)
        db.Add("@Name", "HEA100")
        Dim rows As DataSet = CType(db.Execute(Database.ResultType.DataSet), DataSet)
        ' Single requires exactly one row, so the test expects only the HEA100 row to come back
        ' for @Name = HEA100, with Qty 4.
        Assert.Equal(4, rows.Tables("Stock").Rows.Cast(Of DataRow)().Single()("Qty"))

        db = New Database("p_stock_get", Url)
        db.Add("@Held", True)
        db.AddVarchar("@Note", "x")
        db.Add("@Skipped", CStr(Nothing))
        ' Scalar is expected to give the first column of the first row, IPE200.
        Assert.Equal("IPE200", db.Execute(Database.ResultType.Scalar))
        Assert.Equal({"1", "x", Nothing}, {LastCall("p_stock_get")("Held"), LastCall("p_stock_get")("Note"), LastCall("p_stock_get")("Skipped")})

        Given("p_stock_xml", T("X", "Fragment", "<a n=""1""/>", "<b/>"))
        ' Xml is expected to join the Fragment value of every row, in order, inside one root
        ' element.
        Assert.Equal("<root><a n=""1""/><b/></root>", New Database("p_stock_xml", Url).Execute(Database.ResultType.Xml))
        ' Asking for a DataReader result is expected to throw.
        Assert.Throws(Of Exception)(Function() New Database("p_stock_get", Url).Execute(Database.ResultType.DataReader))
    End Sub

    <Fact>
    Public Sub BASE01_ProcedureErrorBecomesTheMessage()
        ' An answer whose table is named Error is expected to raise an Exception carrying the
        ' Message column as its message.
        Given("p_stock_take", T("Error", "Message", "Stock too low"))
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New Database("p_stock_take", Url).Execute(Database.ResultType.Scalar))
        Assert.Equal("Stock too low", ex.Message)
    End Sub

    ''' <summary>A SqlException as SQL Server raises it, with one error of the given message.</summary>
    Private Shared Function SqlError(ByVal message As String) As SqlClient.SqlException
        ' SqlError, SqlErrorCollection and the exception factory are not public, so each is
        ' reached by reflection with these flags.
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Picks the non-public constructor that takes eight arguments; the argument order has to
        ' match that constructor.
        Dim sqlErr As Object = GetType(SqlClient.SqlError).GetConstructors(flags).First(Function(c) c.GetParameters().Length = 8).Invoke(New Object() {50000, CByte(1), CByte(16), "db", message, "p_stock_take", 1, Nothing})
        ' Passing True allows the non-public parameterless constructor.
        Dim errors As Object = Activator.CreateInstance(GetType(SqlClient.SqlErrorCollection), True)
        GetType(SqlClient.SqlErrorCollection).GetMethod("Add", flags).Invoke(errors, New Object() {sqlErr})
        ' The second argument of CreateException is a server version string.
        Return CType(GetType(SqlClient.SqlException).GetMethod("CreateException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing,
                     New Type() {GetType(SqlClient.SqlErrorCollection), GetType(String)}, Nothing).Invoke(Nothing, New Object() {errors, "11.0"}), SqlClient.SqlException)
    End Function

    <Fact>
    Public Sub BASE01_SqlErrorKeepsTheCodeAtTheEndOfItsMessage()
        ' The code is read only from a "~[n]" suffix at the end of the message, here 50012.
        Assert.Equal(50012, New SQLExceptionWithErrorCode("Stock too low", SqlError("Stock too low ~[50012]")).SQLErrorCode)
        ' Without the "~", the same bracket gives no code, so SQLErrorCode stays 0.
        Assert.Equal(0, New SQLExceptionWithErrorCode("Stock too low", SqlError("Stock too low [50012]")).SQLErrorCode)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BASE02_RemoteCallTakesTheCompressionTheServiceAsks(ByVal compressed As Boolean)
        StandIn.UseCompression = compressed
        Given("p_stock_get", T("Stock", "Name,Qty", "IPE200", 3))
        Dim db As New Database("p_stock_get", Url)
        db.Add("@Qty", 3)
        Assert.Equal("IPE200", CType(db.Execute(Database.ResultType.DataSet), DataSet).Tables(0).Rows(0)("Name"))
        Assert.Equal(compressed, Database.UseWebServiceCompression.Value)
    End Sub

    <Fact>
    Public Sub BASE02_ServiceReachedOnlyThroughTheProxy()
        Given("p_stock_get", T("Stock", "Name", "IPE200"))
        Dim proxy As TcpListener = StartProxy()
        ' Routes the call through the proxy. The Finally block turns this back off so that later
        ' tests connect directly.
        [Shared].UseProxy = True
        [Shared].ProxyServer = "http://127.0.0.1:" & CType(proxy.LocalEndpoint, IPEndPoint).Port
        Try
            ' Nothing listens at 0.0.0.0:1: only the proxy reaches the service.
            Dim db As New Database("p_stock_get", "http://0.0.0.0:1/StruMISRemoteConnection.asmx")
            Assert.Equal("IPE200", CType(db.Execute(Database.ResultType.DataSet), DataSet).Tables(0).Rows(0)("Name"))
            ' The call that went through the proxy is expected to leave compression off.
            Assert.False(Database.UseWebServiceCompression.Value)
        Finally
            [Shared].UseProxy = False
            proxy.Stop()
        End Try
    End Sub

    ''' <summary>An HTTP proxy on a free loopback port that hands each request for 0.0.0.0:1 on to the stand-in.</summary>
    Private Function StartProxy() As TcpListener
        Dim proxy As New TcpListener(IPAddress.Loopback, 0)
        proxy.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        ' Once proxy.Stop runs, AcceptTcpClient throws a SocketException, which
                        ' ends this loop.
                        Dim client As TcpClient = proxy.AcceptTcpClient()
                        ' Each connection gets its own thread, so a connection kept open between
                        ' requests does not hold up new ones.
                        Dim relay As New Threading.Thread(Sub() RelayRequests(client))
                        relay.IsBackground = True
                        relay.Start()
                    Loop
                Catch ex As SocketException
                    ' The proxy was stopped.
                End Try
            End Sub)
        accept.IsBackground = True
        accept.Start()
        Return proxy
    End Function

    ''' <summary>Sends each request on the caller's connection to the stand-in on a connection of its own, and keeps the caller's connection open for the next one.</summary>
    Private Sub RelayRequests(ByVal client As TcpClient)
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Dim caller As NetworkStream = client.GetStream()
        Using client
            Do
                Dim head As String = ""
                ' Reads one byte at a time until the blank line that ends the headers. If the
                ' caller closes, Return leaves and Using disposes the client.
                Do Until head.EndsWith(vbCrLf & vbCrLf)
                    Dim read As Integer = caller.ReadByte()
                    If read < 0 Then Return
                    head &= ChrW(read)
                Loop
                ' The caller waits for 100 Continue before sending the body.
                If head.Contains("Expect: 100-continue") Then
                    Dim goOn As Byte() = latin1.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    caller.Write(goOn, 0, goOn.Length)
                End If
                Dim length As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(head, "Content-Length: (\d+)")
                ' With no Content-Length header the bound is -1, an empty array. Content-Length:
                ' 512 gives body(511), 512 bytes.
                Dim body(If(length.Success, CInt(length.Groups(1).Value), 0) - 1) As Byte
                Dim done As Integer = 0
                Do While done < body.Length
                    Dim read As Integer = caller.Read(body, done, body.Length - done)
                    ' A read of 0 means the caller closed in the middle of the body.
                    If read = 0 Then Return
                    done += read
                Loop
                ' Only the first request carries Proxy-Connection, so every request asks the stand-in to close, which ends the answer.
                head = head.Replace("http://0.0.0.0:1/", "http://127.0.0.1:1/").Replace("Proxy-Connection: keep-alive" & vbCrLf, "").Replace("Expect: 100-continue" & vbCrLf, "")
                ' Length - 2 is just before the final CRLF, so the header goes last among the
                ' headers.
                head = head.Insert(head.Length - 2, "Connection: close" & vbCrLf)
                Using server As New TcpClient("127.0.0.1", StandIn.Port), answer As New IO.MemoryStream()
                    server.GetStream().Write(latin1.GetBytes(head), 0, head.Length)
                    server.GetStream().Write(body, 0, body.Length)
                    server.GetStream().CopyTo(answer)
                    ' Takes Connection: close out of the answer so that the caller keeps its
                    ' connection open for the next request.
                    Dim reply As Byte() = latin1.GetBytes(latin1.GetString(answer.ToArray()).Replace("Connection: close" & vbCrLf, ""))
                    caller.Write(reply, 0, reply.Length)
                End Using
            Loop
        End Using
    End Sub

End Class
