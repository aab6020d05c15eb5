' Binds the inherited base object to the EstimateAssemblyItemExtra tables and to its insert,
' update, delete, search, get, import, export and delete-by-ID procedures. The two aliases match
' the table names that EstimateAssemblyItem.GetExtras gives its result sets, so those DataSets fit
' this object.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class EstimateAssemblyItemExtra
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "EstimateAssemblyItemExtra"
        Me.TableAlias2 = "EstimateAssemblyItemExtra_Meta"
        Me.TableAliasSearch = "EstimateAssemblyItemExtra"

        Me.StoredProcInsert = "p_obj_EstimateAssemblyItemExtra_insert"
        Me.StoredProcUpdate = "p_obj_EstimateAssemblyItemExtra_update"
        Me.StoredProcDelete = "p_obj_EstimateAssemblyItemExtra_delete"
        Me.StoredProcSearch = "p_obj_EstimateAssemblyItemExtra_search"
        Me.StoredProcGetByID = "p_obj_EstimateAssemblyItemExtra_getbyid"
        Me.StoredProcImport = "p_obj_EstimateAssemblyItemExtra_import"
        Me.StoredProcExport = "p_obj_EstimateAssemblyItemExtra_export"
        Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItemExtra_deletebyid"
    End Sub
End Class
End Namespace
