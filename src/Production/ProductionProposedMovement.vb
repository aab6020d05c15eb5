' Manages proposed production movements and their items; the constructor sets aliases and
' procedure names for the inherited header operations. The item members pass a caller-built
' DataSet as XML to a dedicated procedure, so the XML determines which rows are added, deleted or
' fetched. GetMovementItems and GetProcessesToAdd rename result tables to the names callers look
' up.
Imports VelveTra.Base.BaseBusinessObject

Namespace Production
Public Class ProductionProposedMovement
    Inherits VelveTra.Base.BaseBusinessObject


    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "ProductionProposedMovement"
        TableAlias2 = "ProductionProposedMovement_Meta"
        TableAlias3 = "ProductionProposedMovementItem"
        TableAlias4 = "ProductionProposedMovementItem_Meta"

        TableAliasSearch = "ProductionProposedMovement"

        StoredProcInsert = "p_obj_production_proposed_movement_insert"
        StoredProcUpdate = "p_obj_production_proposed_movement_update"
        StoredProcDelete = "p_obj_production_proposed_movement_delete"
        StoredProcSearch = "p_obj_production_proposed_movement_search"
        StoredProcGetByID = "p_obj_production_proposed_movement_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = ""

    End Sub
#Region " Public Methods "
    Public Sub DeleteMovementItems(pobjDataSet As DataSet)

        Dim objDB As New VelveTra.Support.Database("p_obj_production_proposed_movement_delete_items", ConnectString, True)
        objDB.Add("@username", UserName)
        ' Removes the items described by the DataSet's XML in one call rather than row by row.
        objDB.Add("@xml", pobjDataSet.GetXml)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Function GetMovementItems(pobjDataSet As DataSet, DisplayInstances As Boolean) As DataSet

        Dim objDB As New VelveTra.Support.Database("p_obj_production_proposed_movement_items_get", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@xml", pobjDataSet.GetXml)
        ' DisplayInstances goes as a separate flag; only the first table is renamed, to the item
        ' alias ProductionProposedMovementItem.
        objDB.Add("@DisplayInstances", DisplayInstances)

        GetMovementItems = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        GetMovementItems.Tables(0).TableName = "ProductionProposedMovementItem"

    End Function

    Public Function GetProcessesToAdd(pobjDataSet As DataSet) As DataSet

        Dim objDB As New VelveTra.Support.Database("p_obj_production_proposed_movement_getprocesses_toadd", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@xml", pobjDataSet.GetXml)

        GetProcessesToAdd = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        ' Four tables are named here in the order the procedure returns them; fewer than four
        ' makes this throw, and any extra tables keep their default names.
        GetProcessesToAdd.Tables(0).TableName = "ProductionProposedMovementItem"
        GetProcessesToAdd.Tables(1).TableName = "ProductionProposedMovementDocuments"
        GetProcessesToAdd.Tables(2).TableName = "ProductionWorkOrderProcesses"
        GetProcessesToAdd.Tables(3).TableName = "ProductionWorkOrderProcessesOnDocuments"

    End Function

    Public Sub AddMovementItems(pobjDataSet As DataSet)

        Dim objDB As New VelveTra.Support.Database("p_obj_production_proposed_movement_items_add", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@xml", pobjDataSet.GetXml)

        ' The Execute result is kept in a local and never read; the call is made for its effect in
        ' the database.
        Dim ds As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)


    End Sub
#End Region
    End Class
End Namespace
