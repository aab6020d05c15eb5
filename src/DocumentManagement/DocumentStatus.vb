' Sets up document status records on the shared base business object: the constructor passes the
' user and connection to the base, then names the status tables and one stored procedure per base
' operation.
Namespace DocumentManagement
Public Class DocumentStatus
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        'Define base properties.
        TableAlias1 = "DocumentStatus"
        TableAlias2 = "DocumentStatus_Meta"
        TableAliasSearch = "DocumentStatus"

        StoredProcInsert = "p_obj_document_status_insert"
        StoredProcUpdate = "p_obj_document_status_update"
        StoredProcDelete = "p_obj_document_status_delete"
        StoredProcSearch = "p_obj_document_status_search"
        StoredProcGetByID = "p_obj_document_status_getbyid"

        ' Export and import get real procedure names here, unlike the transmittal classes, which
        ' leave them empty.
        StoredProcDeleteByID = "p_obj_document_status_deletebyid"
        StoredProcExport = "p_obj_document_status_export"
        StoredProcImport = "p_obj_document_status_import"
    End Sub

End Class
End Namespace
