' Binds the inherited business-object settings to the TaxCode tables and their p_obj_TaxCode
' procedures, adding no behaviour of its own.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class TaxCode
    Inherits BaseBusinessObject

#Region "Constructor"

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "TaxCode"
        TableAlias2 = "TaxCode_Meta"
        TableAliasSearch = "TaxCode"
        StoredProcInsert = "p_obj_TaxCode_insert"
        StoredProcUpdate = "p_obj_TaxCode_update"
        StoredProcDelete = "p_obj_TaxCode_delete"
        StoredProcSearch = "p_obj_TaxCode_search"
        StoredProcGetByID = "p_obj_TaxCode_getbyid"
        ' Export, import and delete-by-ID procedures are set here along with the insert, update,
        ' delete, search and get-by-ID ones.
        StoredProcExport = "p_obj_TaxCode_export"
        StoredProcImport = "p_obj_TaxCode_import"
        StoredProcDeleteByID = "p_obj_TaxCode_deletebyid"
    End Sub

#End Region

End Class
End Namespace
