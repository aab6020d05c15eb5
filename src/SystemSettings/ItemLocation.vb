' Maps item location data onto the inherited business-object operations: the constructor only
' names the tables and the stored procedures that the inherited insert, update, delete, search,
' get-by-ID, export and import calls run.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class ItemLocation
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ItemLocation"
            TableAlias2 = "ItemLocation_Meta"

            TableAliasSearch = "ItemLocation"

            StoredProcInsert = "p_obj_ItemLocation_insert"
            StoredProcUpdate = "p_obj_ItemLocation_update"
            StoredProcDelete = "p_obj_ItemLocation_delete"
            StoredProcSearch = "p_obj_ItemLocation_search"
            StoredProcGetByID = "p_obj_ItemLocation_getbyid"
            StoredProcExport = "p_obj_ItemLocation_export"
            StoredProcImport = "p_obj_ItemLocation_import"
        End Sub

    End Class

End Namespace
