' Maps the rule processor table. Like the required-task extractor, it overrides insert and update
' to send the DataSet XML together with a Script value read from the first row of the first table.
' An empty procedure name makes either operation do nothing, and Insert then returns 0.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base

Namespace Production
    Public Class ProductionRuleProcessor
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionRuleProcessor"
            TableAlias2 = "ProductionRuleProcessor_Meta"
            TableAliasSearch = "ProductionRuleProcessor"

            StoredProcInsert = "p_obj_productionruleprocessor_insert"
            StoredProcUpdate = "p_obj_productionruleprocessor_update"
            StoredProcDelete = "p_obj_productionruleprocessor_delete"
            StoredProcSearch = "p_obj_productionruleprocessor_search"
            StoredProcGetByID = "p_obj_productionruleprocessor_getbyid"
            StoredProcDeleteByID = "p_obj_productionruleprocessor_deletebyid"

        End Sub

#Region "CRUD operatiions"

        ''' <summary>
        ''' Returns the insert procedure's scalar result converted with CInt; a null or non-numeric
        ''' result makes the conversion throw.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If StoredProcInsert = "" Then Exit Function

            Dim objDatabase As New Database(StoredProcInsert, ConnectString, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            Return CInt(objDatabase.Execute(Database.ResultType.Scalar, , True))
        End Function
        ''' <summary>
        ''' Late-bound on Object, so a value without GetXml or Tables fails at run time. A first
        ''' table with no rows or no Script column also throws.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)
            If StoredProcUpdate = "" Then Exit Sub

            Dim objDatabase As New Database(StoredProcUpdate, ConnectString, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            objDatabase.Execute(Database.ResultType.Scalar, , True)
        End Sub

#End Region


    End Class
End Namespace
