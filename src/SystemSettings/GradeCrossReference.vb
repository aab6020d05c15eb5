' Configures grade cross references for import and export only. The five CRUD procedure names are
' set empty, and only the export and import procedures are named.
Imports VelveTra.Base

Namespace SystemSettings
Public Class GradeCrossReference
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "GradeCrossReference"
        Me.TableAlias2 = "GradeCrossReference_Meta"
        Me.TableAliasSearch = "GradeCrossReference"

        Me.StoredProcInsert = ""
        Me.StoredProcUpdate = ""
        Me.StoredProcDelete = ""
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = ""

        Me.StoredProcExport = "p_obj_gradecrossreference_export"
        Me.StoredProcImport = "p_obj_gradecrossreference_import"
    End Sub

End Class
End Namespace
