' Represents roles as a business object. Its constructor sets five table aliases and eight
' procedure names, and its GetByID override links role objects to their actions after the base
' class loads the data.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class Role
    Inherits BaseBusinessObject

    ''' <summary>
    ''' GetByID looks tables up by these names, so the RoleObject and RoleObjectAction constants
    ''' must match the names of the returned tables.
    ''' </summary>
    Const TABLE_ALIAS_3 As String = "RoleObject"
    Const TABLE_ALIAS_4 As String = "RoleObjectAction"
    Const TABLE_ALIAS_5 As String = "RoleReport"
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "Role"
        TableAlias2 = "Role_Meta"
        TableAlias3 = TABLE_ALIAS_3
        TableAlias4 = TABLE_ALIAS_4
        TableAlias5 = TABLE_ALIAS_5

        ' -- Search Alias 
        TableAliasSearch = "Role"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_role_insert"
        StoredProcUpdate = "p_obj_role_update"
        StoredProcDelete = "p_obj_role_delete"
        StoredProcSearch = "p_obj_role_search"
        StoredProcGetByID = "p_obj_role_getbyid"
        StoredProcImport = "p_obj_role_import"
        StoredProcExport = "p_obj_role_Export"
        StoredProcDeleteByID = "p_obj_role_deletebyid"

    End Sub
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet

        Dim tdstResults As DataSet

        tdstResults = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
        ' The relation is added only when there are four or more tables; with fewer, the DataSet
        ' is returned unchanged. Relations.Add also creates a unique constraint on
        ' RoleObject.SystemObjectID and a foreign key, so it throws on a duplicate parent ID or on
        ' an action whose SystemObjectID has no RoleObject row.
        If tdstResults.Tables.Count >= 4 Then
            tdstResults.Relations.Add("RoleObjectAction", tdstResults.Tables("RoleObject").Columns("SystemObjectID"), tdstResults.Tables("RoleObjectAction").Columns("SystemObjectID"))

        End If

        Return tdstResults
    End Function
End Class
End Namespace
