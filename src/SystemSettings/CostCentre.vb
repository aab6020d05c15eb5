' Configures the cost centre object by setting its table aliases and naming the stored procedures
' for insert, update, delete, search, get by ID, import, export and delete by ID. It adds no
' methods of its own, so all of its behaviour is inherited.
Imports VelveTra.Base

Namespace SystemSettings
Public Class CostCentre
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "CostCentre"
        Me.TableAlias2 = "CostCentre_Meta"
        Me.TableAliasSearch = "CostCentre"

        Me.StoredProcInsert = "p_obj_CostCentre_insert"
        Me.StoredProcUpdate = "p_obj_CostCentre_update"
        Me.StoredProcDelete = "p_obj_CostCentre_delete"
        Me.StoredProcSearch = "p_obj_CostCentre_search"
        Me.StoredProcGetByID = "p_obj_CostCentre_getbyid"

        Me.StoredProcImport = "p_obj_costcentre_import"
        Me.StoredProcExport = "p_obj_costcentre_export"

        Me.StoredProcDeleteByID = "p_obj_costcentre_deletebyid"
    End Sub

End Class
End Namespace
