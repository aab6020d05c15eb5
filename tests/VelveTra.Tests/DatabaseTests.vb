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
