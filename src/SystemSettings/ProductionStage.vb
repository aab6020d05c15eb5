' Configures a production stage business object. After the base constructor receives the user name
' and connection string, the constructor assigns the stage table aliases and seven procedure
' names, one for each operation from insert through import.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class ProductionStage
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ProductionStage"
        ' The second alias adds a _Meta suffix to the same base name as the first.
        TableAlias2 = "ProductionStage_Meta"

        ' -- Search Alias 
        TableAliasSearch = "ProductionStage"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_ProductionStage_insert"
        StoredProcUpdate = "p_obj_ProductionStage_update"
        StoredProcDelete = "p_obj_ProductionStage_delete"
        StoredProcSearch = "p_obj_ProductionStage_search"
        StoredProcGetByID = "p_obj_ProductionStage_getbyid"
        StoredProcExport = "p_obj_ProductionStage_export"
        StoredProcImport = "p_obj_ProductionStage_import"

    End Sub
End Class
End Namespace
