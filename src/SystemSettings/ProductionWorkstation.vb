' Configures a production workstation business object: the constructor forwards the user name and
' connection string to the base class, then assigns its inherited table aliases, search alias and
' seven stored procedure names.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class ProductionWorkstation
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        ' The table, meta and search aliases all share the ProductionWorkstation base name.
        TableAlias1 = "ProductionWorkstation"
        TableAlias2 = "ProductionWorkstation_Meta"
        ' -- Search Alias 
        TableAliasSearch = "ProductionWorkstation"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_ProductionWorkstation_insert"
        StoredProcUpdate = "p_obj_ProductionWorkstation_update"
        StoredProcDelete = "p_obj_ProductionWorkstation_delete"
        StoredProcSearch = "p_obj_ProductionWorkstation_search"
        StoredProcGetByID = "p_obj_ProductionWorkstation_getbyid"
        StoredProcExport = "p_obj_ProductionWorkstation_export"
        StoredProcImport = "p_obj_ProductionWorkstation_import"

    End Sub

End Class
End Namespace
