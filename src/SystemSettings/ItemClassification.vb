' Maps item classification data onto the inherited business-object operations: the constructor
' only names the tables and the stored procedures that the inherited insert, update, delete,
' search, get-by-ID, export and import calls run.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

Public Class ItemClassification
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemClassification"
        TableAlias2 = "ItemClassification_Meta"

        TableAliasSearch = "ItemClassification"

        StoredProcInsert = "p_obj_ItemClassification_insert"
        StoredProcUpdate = "p_obj_ItemClassification_update"
        StoredProcDelete = "p_obj_ItemClassification_delete"
        StoredProcSearch = "p_obj_ItemClassification_search"
        StoredProcGetByID = "p_obj_ItemClassification_getbyid"
        StoredProcExport = "p_obj_ItemClassification_export"
        StoredProcImport = "p_obj_ItemClassification_import"
    End Sub

End Class

End Namespace
