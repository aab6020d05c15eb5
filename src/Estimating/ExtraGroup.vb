' Binds the inherited base object to the ExtraGroup tables, with an ExtraGroupExtra child table
' and its meta table, and to the extra group insert, update, delete, search, get, import, export
' and delete-by-ID procedures. It adds no methods of its own, so all behaviour comes from the base
' class.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class ExtraGroup
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "ExtraGroup"
        Me.TableAlias2 = "ExtraGroup_Meta"
        Me.TableAlias3 = "ExtraGroupExtra"
        Me.TableAlias4 = "ExtraGroupExtra_Meta"
        Me.TableAliasSearch = "ExtraGroup"

        Me.StoredProcInsert = "p_obj_extragroup_insert"
        Me.StoredProcUpdate = "p_obj_extragroup_update"
        Me.StoredProcDelete = "p_obj_extragroup_delete"
        Me.StoredProcSearch = "p_obj_extragroup_search"
        Me.StoredProcGetByID = "p_obj_extragroup_getbyid"
        Me.StoredProcImport = "p_obj_extragroup_import"
        Me.StoredProcExport = "p_obj_extragroup_export"
        Me.StoredProcDeleteByID = "p_obj_extragroup_deletebyid"
    End Sub
End Class
End Namespace
