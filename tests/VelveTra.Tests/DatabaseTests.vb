Imports VelveTra.Support
Imports Xunit

' BASE-01 and BASE-02: a stored-procedure call through Database, over the remote-connection service.
Public Class DatabaseTests
    Inherits StandInTest

    <Fact>
    Public Sub BASE01_CallReadsDataSetScalarAndXml()
        Given("p_stock_get", T("Stock", "Name,Qty,Held", "IPE200", 3, True, "HEA100", 4, False))
        Dim db As New Database("p_stock_get", Url)
        db.Add("@Name", "HEA100")
        Dim rows As DataSet = CType(db.Execute(Database.ResultType.DataSet), DataSet)
        Assert.Equal(4, rows.Tables("Stock").Rows.Cast(Of DataRow)().Single()("Qty"))

        db = New Database("p_stock_get", Url)
        db.Add("@Held", True)
        db.AddVarchar("@Note", "x")
        db.Add("@Skipped", CStr(Nothing))
        Assert.Equal("IPE200", db.Execute(Database.ResultType.Scalar))
        Assert.Equal({"1", "x", Nothing}, {LastCall("p_stock_get")("Held"), LastCall("p_stock_get")("Note"), LastCall("p_stock_get")("Skipped")})

        Given("p_stock_xml", T("X", "Fragment", "<a n=""1""/>", "<b/>"))
        Assert.Equal("<root><a n=""1""/><b/></root>", New Database("p_stock_xml", Url).Execute(Database.ResultType.Xml))
        Assert.Throws(Of Exception)(Function() New Database("p_stock_get", Url).Execute(Database.ResultType.DataReader))
    End Sub

    <Fact>
    Public Sub BASE01_ProcedureErrorBecomesTheMessage()
        Given("p_stock_take", T("Error", "Message", "Stock too low"))
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New Database("p_stock_take", Url).Execute(Database.ResultType.Scalar))
        Assert.Equal("Stock too low", ex.Message)
    End Sub

    ''' <summary>A SqlException as SQL Server raises it, with one error of the given message.</summary>
    Private Shared Function SqlError(ByVal message As String) As SqlClient.SqlException
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim sqlErr As Object = GetType(SqlClient.SqlError).GetConstructors(flags).First(Function(c) c.GetParameters().Length = 8).Invoke(New Object() {50000, CByte(1), CByte(16), "db", message, "p_stock_take", 1, Nothing})
        Dim errors As Object = Activator.CreateInstance(GetType(SqlClient.SqlErrorCollection), True)
        GetType(SqlClient.SqlErrorCollection).GetMethod("Add", flags).Invoke(errors, New Object() {sqlErr})
        Return CType(GetType(SqlClient.SqlException).GetMethod("CreateException", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static, Nothing,
                     New Type() {GetType(SqlClient.SqlErrorCollection), GetType(String)}, Nothing).Invoke(Nothing, New Object() {errors, "11.0"}), SqlClient.SqlException)
    End Function

    <Fact>
    Public Sub BASE01_SqlErrorKeepsTheCodeAtTheEndOfItsMessage()
        Assert.Equal(50012, New SQLExceptionWithErrorCode("Stock too low", SqlError("Stock too low ~[50012]")).SQLErrorCode)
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

End Class
