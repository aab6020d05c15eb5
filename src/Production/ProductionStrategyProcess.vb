' Maps production strategy processes to stored procedures for the base business object. It covers
' import and export as well as the usual insert, update, delete, search and get-by-ID set.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Net.Mail

Namespace Production
    Public Class ProductionStrategyProcess
        Inherits BaseBusinessObject


        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' Only the main and meta aliases are assigned; the third and fourth aliases are not
            ' set here and keep the base class values.
            TableAlias1 = "ProductionStrategyProcess"
            TableAlias2 = "ProductionStrategyProcess_Meta"

            TableAliasSearch = "ProductionStrategyProcess"

            StoredProcInsert = "p_obj_productionstrategyprocess_insert"
            StoredProcUpdate = "p_obj_productionstrategyprocess_update"
            StoredProcDelete = "p_obj_productionstrategyprocess_delete"
            StoredProcSearch = "p_obj_productionstrategyprocess_search"
            StoredProcGetByID = "p_obj_productionstrategyprocess_getbyid"
            StoredProcImport = "p_obj_productionstrategyprocess_import"
            StoredProcExport = "p_obj_productionstrategyprocess_export"
            StoredProcDeleteByID = "p_obj_productionstrategyprocess_deletebyid"

        End Sub
    End Class
End Namespace
