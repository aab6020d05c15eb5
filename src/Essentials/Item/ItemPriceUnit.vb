' Keeps the inherited item price unit behaviour but points its insert, update and import calls at
' Essentials-specific stored procedures.
Namespace Essentials.Item
    Public Class ItemPriceUnit
        Inherits VelveTra.Item.ItemPriceUnit

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            StoredProcInsert = "p_obj_essentials_ItemPriceUnit_insert"
            StoredProcUpdate = "p_obj_essentials_ItemPriceUnit_update"
            StoredProcImport = "p_obj_essentials_ItemPriceUnit_Import"
        End Sub

    End Class
End Namespace
