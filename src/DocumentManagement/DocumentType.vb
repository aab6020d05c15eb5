' Sets up document types on the base business object: after the base constructor runs with the
' user and connection, it names the type tables and a stored procedure for every base operation,
' including export and import.
Namespace DocumentManagement
Public Class DocumentType
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        'Define base properties.
        TableAlias1 = "DocumentType"
        TableAlias2 = "DocumentType_Meta"
        TableAliasSearch = "DocumentType"

        StoredProcInsert = "p_obj_document_type_insert"
        StoredProcUpdate = "p_obj_document_type_update"
        StoredProcDelete = "p_obj_document_type_delete"
        StoredProcSearch = "p_obj_document_type_search"
        StoredProcGetByID = "p_obj_document_type_getbyid"

        ' This is kept separate from the Delete procedure.
        StoredProcDeleteByID = "p_obj_document_type_deletebyid"
        StoredProcExport = "p_obj_document_type_export"
        StoredProcImport = "p_obj_document_type_import"
    End Sub

End Class
End Namespace
