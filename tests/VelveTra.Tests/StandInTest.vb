Imports DatabaseStandIn
Imports VelveTra.Support
Imports Xunit

' The database stand-in is shared by every test; tests run one at a time so each starts from an empty store.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Base of the tests that run jobs through the database stand-in, as a calling program does:
''' a user name and the stand-in's URL as connect string.</summary>
Public MustInherit Class StandInTest
    Protected Const User As String = "admin"
    Private Shared ReadOnly mServer As New Lazy(Of Server)(AddressOf StartServer)

    Private Shared Function StartServer() As Server
        Dim standIn As New Server(0, False, IO.Path.Combine(IO.Path.GetTempPath(), "velvetra-tests-" & Guid.NewGuid().ToString("N")))
        standIn.Start()
        Return standIn
    End Function

    Protected Sub New()
        StandIn.Store.Reset()
        StandIn.UseCompression = False
        Database.UseWebServiceCompression = Nothing
    End Sub

    Protected ReadOnly Property StandIn() As Server
        Get
            Return mServer.Value
        End Get
    End Property

    Protected ReadOnly Property Url() As String
        Get
            Return StandIn.Url
        End Get
    End Property

    ''' <summary>A table from comma-separated column names and its values row by row; the first row's values type the columns.</summary>
    Protected Shared Function T(ByVal name As String, ByVal columns As String, ByVal ParamArray values() As Object) As DataTable
        Dim table As New DataTable(name)
        Dim names() As String = columns.Split(","c)
        For i As Integer = 0 To names.Length - 1
            Dim type As Type = GetType(String)
            If i < values.Length AndAlso values(i) IsNot Nothing AndAlso Not IsDBNull(values(i)) Then type = values(i).GetType()
            table.Columns.Add(names(i).Trim(), type)
        Next
        For start As Integer = 0 To values.Length - 1 Step names.Length
            table.Rows.Add(values.Skip(start).Take(names.Length).ToArray())
        Next
        Return table
    End Function

    ''' <summary>Result sets as a procedure returns them unnamed: Table, Table1, ... each holding its Position.</summary>
    Protected Shared Function Numbered(ByVal count As Integer) As DataTable()
        Return Enumerable.Range(0, count).Select(Function(i) T("Table" & If(i = 0, "", i.ToString()), "Position", i)).ToArray()
    End Function

    ''' <summary>The names of a data set's tables, in order.</summary>
    Protected Shared Function Names(ByVal data As DataSet) As String()
        Return data.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName).ToArray()
    End Function

    ''' <summary>A user-field definition row of the 40 slots (String1-22, Float1-8, DateTime1-6, Bool1-4), the
    ''' given slots active and the Float slots mandatory; with values, active slots hold one (Floats 1.5).</summary>
    Protected Shared Function UserFieldRow(ByVal withValues As Boolean, ByVal ParamArray active() As String) As DataTable
        Dim table As New DataTable("UserField")
        Dim row As New List(Of Object)
        For Each slot As String In {"String", "Float", "DateTime", "Bool"}
            Dim count As Integer = If(slot = "String", 22, If(slot = "Float", 8, If(slot = "DateTime", 6, 4)))
            For i As Integer = 1 To count
                Dim isActive As Boolean = active.Contains(slot & i)
                table.Columns.Add(slot & i & "Label") : row.Add(If(isActive, slot & i & " label", ""))
                table.Columns.Add(slot & i & "Active", GetType(Boolean)) : row.Add(isActive)
                table.Columns.Add(slot & i & "Mandatory", GetType(Boolean)) : row.Add(slot = "Float")
                If withValues Then table.Columns.Add(slot & i) : row.Add(If(isActive, If(slot = "Float", "1.5", "v-" & slot & i), CObj(DBNull.Value)))
            Next
        Next
        table.Rows.Add(row.ToArray())
        Return table
    End Function

    ''' <summary>Stores the result sets a procedure answers with.</summary>
    Protected Sub Given(ByVal procedure As String, ByVal ParamArray tables() As DataTable)
        Dim data As New DataSet
        For Each table As DataTable In tables
            data.Tables.Add(table)
        Next
        StandIn.Store.Load(procedure, data)
    End Sub

    ''' <summary>A record's data set, as a caller fills one for Insert or Update.</summary>
    Protected Shared Function Data(ByVal ParamArray tables() As DataTable) As DataSet
        Dim result As New DataSet
        For Each table As DataTable In tables
            result.Tables.Add(table)
        Next
        Return result
    End Function

    Protected Function CallsTo(ByVal procedure As String) As List(Of ProcedureCall)
        Dim name As String = ProcedureStore.NormalName(procedure)
        Return StandIn.Store.Calls.Where(Function(c) c.Procedure = name).ToList()
    End Function

    ''' <summary>The last call of a procedure; fails when it was never called.</summary>
    Protected Function LastCall(ByVal procedure As String) As ProcedureCall
        Dim calls As List(Of ProcedureCall) = CallsTo(procedure)
        Assert.True(calls.Count > 0, procedure & " was not called")
        Return calls.Last()
    End Function

End Class
