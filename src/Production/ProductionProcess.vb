' Defines the production process business object. Its constructor sets eight table aliases
' covering processes, roles, CAM cross references and sequences, plus the procedure names that the
' inherited standard operations use. Two extra queries call their own procedures directly: one is
' keyed by a required task strategy, and the other by a PWOC ID and a note ID for barcode RF use.
Imports VelveTra.Base.BaseBusinessObject

Namespace Production
Public Class ProductionProcess
    Inherits VelveTra.Base.BaseBusinessObject


    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "ProductionProcess"
        TableAlias2 = "ProductionProcess_Meta"
        TableAlias3 = "ProductionProcessRole"
        TableAlias4 = "ProductionProcessRole_Meta"
        TableAlias5 = "ProductionProcessCamXRef"
        TableAlias6 = "ProductionProcessCamXRef_Meta"
        TableAlias7 = "ProductionProcessSequence"
        TableAlias8 = "ProductionProcessSequence_Meta"

        TableAliasSearch = "ProductionProcess"


        StoredProcInsert = "p_obj_ProductionProcess_insert"
        StoredProcUpdate = "p_obj_ProductionProcess_update"
        StoredProcDelete = "p_obj_ProductionProcess_delete"
        StoredProcSearch = "p_obj_ProductionProcess_search"
        StoredProcGetByID = "p_obj_ProductionProcess_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = "p_obj_ProductionProcess_deletebyid"

    End Sub

#Region " Public Methods "

    ''' <summary>
    ''' This gets a Processes that don't already exist in a task
    ''' </summary>
    Public Function GetByProductionRequiredTaskStrategyID(ByVal tintEntityID As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@ProductionRequiredTaskStrategyID", tintEntityID)

        GetByProductionRequiredTaskStrategyID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        ' Renaming the first table to ProductionProcess matches TableAlias1, so callers can use
        ' the same table name as for standard fetches; a result with no tables throws here.
        GetByProductionRequiredTaskStrategyID.Tables(0).TableName = "ProductionProcess"


    End Function

    Public Function RFGetProcessesForDeliveryNote(ByVal pintPWOCID As Integer, pintNoteID As Integer) As DataSet

        ' Returns the procedure's DataSet as is, with no table renaming; @PWOCID and @NoteID come
        ' straight from the arguments.
        Dim objDB As New VelveTra.Support.Database("p_obj_barcode_rf_get_processes_for_pwoc", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@PWOCID", pintPWOCID)
        objDB.Add("@NoteID", pintNoteID)

        Return objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

#End Region

End Class
End Namespace
