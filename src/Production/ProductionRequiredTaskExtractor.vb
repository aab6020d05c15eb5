' Wraps the required-task extractor table in the shared business-object base and overrides insert
' and update so that each also sends a Script value. It adds a lookup that returns contracts,
' marks and mark items as one DataSet with named tables. Insert and Update read the script from
' the first row of the first table, so callers must pass a filled DataSet that has a Script
' column.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Xml
Imports System.Net.Mail

Namespace Production
    Public Class ProductionRequiredTaskExtractor
        Inherits BaseBusinessObject

        ''' <summary>
        ''' The aliases name the main and meta tables for the base class, and the procedure names
        ''' send base CRUD calls to the extractor procedures.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ProductionRequiredTaskExtractor"
            TableAlias2 = "ProductionRequiredTaskExtractor_Meta"
            TableAliasSearch = "ProductionRequiredTaskExtractor"

            StoredProcInsert = "p_obj_productionrequiredtaskextractor_insert"
            StoredProcUpdate = "p_obj_productionrequiredtaskextractor_update"
            StoredProcDelete = "p_obj_productionrequiredtaskextractor_delete"
            StoredProcSearch = "p_obj_productionrequiredtaskextractor_search"
            StoredProcGetByID = "p_obj_productionrequiredtaskextractor_getbyid"
            StoredProcDeleteByID = "p_obj_productionrequiredtaskextractor_deletebyid"
        End Sub

#Region "CRUD operatiions"

        ''' <summary>
        ''' When no insert procedure is set, the function exits early and returns 0, the Integer
        ''' default. Otherwise the scalar result is converted with CInt and returned, so a null or
        ''' non-numeric result throws.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If StoredProcInsert = "" Then Exit Function

            Dim objDatabase As New Database(StoredProcInsert, ConnectString, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            ' Throws if the first table has no rows or no Script column, even though the whole
            ' DataSet also goes in as XML.
            objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            Return CInt(objDatabase.Execute(Database.ResultType.Scalar, , True))
        End Function
        ''' <summary>
        ''' The parameter is typed Object, so GetXml and Tables are late-bound and a value without
        ''' them fails at run time.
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

        Public Function GetTestItemList(ByVal ContractID As Integer, ByVal MarkID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_productionrequiredtask_gettestitems", ConnectString, True)
            objDatabase.Add("@UserName", UserName)

            ' The filters nest. MarkID is sent only when ContractID is positive, so ContractID 5
            ' with MarkID 3 sends both, while ContractID 0 with MarkID 3 sends neither.
            If ContractID > 0 Then
                objDatabase.Add("@ContractID", ContractID)

                If MarkID > 0 Then
                    objDatabase.Add("@MarkID", MarkID)
                End If
            End If

            ' The procedure must return at least three result sets in this order; naming a table
            ' that is missing throws.
            Dim dstOutput As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            dstOutput.Tables(0).TableName = "Contract"
            dstOutput.Tables(1).TableName = "Mark"
            dstOutput.Tables(2).TableName = "MarkItem"

            Return dstOutput
        End Function
    End Class
End Namespace
