' Sets up transmittal reasons the same way: after the base constructor runs, it names the reason
' table, its metadata table and the search alias, then one stored procedure for each of the eight
' base operations.
Namespace DocumentManagement
Public Class DocumentTransmittalReason
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        'Define base properties.
        TableAlias1 = "DocumentTransmittalReason"
        TableAlias2 = "DocumentTransmittalReason_Meta"
        TableAliasSearch = "DocumentTransmittalReason"

        StoredProcInsert = "p_obj_document_transmittal_reason_insert"
        StoredProcUpdate = "p_obj_document_transmittal_reason_update"
        StoredProcDelete = "p_obj_document_transmittal_reason_delete"
        StoredProcSearch = "p_obj_document_transmittal_reason_search"
        StoredProcGetByID = "p_obj_document_transmittal_reason_getbyid"

        ' DeleteByID has its own procedure, separate from the Delete one set above.
        StoredProcDeleteByID = "p_obj_document_transmittal_reason_deletebyid"
        StoredProcExport = "p_obj_document_transmittal_reason_export"
        StoredProcImport = "p_obj_document_transmittal_reason_import"
    End Sub


End Class
End Namespace
