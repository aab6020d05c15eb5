' Maps production stages to the standard insert, update, delete, search, get-by-ID and
' delete-by-ID procedures and adds no methods of its own.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base

Namespace Production
    Public Class ProductionStage
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionStage"
            TableAlias2 = "ProductionStage_Meta"
            ' The extra aliases are blank and export and import get empty names, unlike the
            ' strategy process object, which maps both.
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionStage"


            StoredProcInsert = "p_obj_productionstage_insert"
            StoredProcUpdate = "p_obj_productionstage_update"
            StoredProcDelete = "p_obj_productionstage_delete"
            StoredProcSearch = "p_obj_productionstage_search"
            StoredProcGetByID = "p_obj_productionstage_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productionstage_deletebyid"

        End Sub

    End Class
End Namespace
