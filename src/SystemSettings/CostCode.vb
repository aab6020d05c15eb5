' Configures the cost code object in the same way as the cost centre. It sets the table aliases
' and all eight procedure names, including import, export and delete by ID, and declares no
' further members.
Imports VelveTra.Base

Namespace SystemSettings
Public Class CostCode
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "CostCode"
        Me.TableAlias2 = "CostCode_Meta"
        Me.TableAliasSearch = "CostCode"

        Me.StoredProcInsert = "p_obj_CostCode_insert"
        Me.StoredProcUpdate = "p_obj_CostCode_update"
        Me.StoredProcDelete = "p_obj_CostCode_delete"
        Me.StoredProcSearch = "p_obj_CostCode_search"
        Me.StoredProcGetByID = "p_obj_CostCode_getbyid"

        Me.StoredProcImport = "p_obj_costcode_import"
        Me.StoredProcExport = "p_obj_costcode_export"

        Me.StoredProcDeleteByID = "p_obj_costcode_deletebyid"
    End Sub

End Class
End Namespace
