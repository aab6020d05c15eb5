#Region "Imports"
Imports VelveTra.Base
#End Region

Namespace Item

    ''' <summary>
    ''' Adds no methods of its own; it only fills in the table aliases and procedure names that the
    ''' base business object works with.
    ''' </summary>
    Public Class ItemPriceUnit
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        ''' <summary>
        ''' Every procedure name follows p_obj_ItemPriceUnit_&lt;verb&gt;, one for each of the eight
        ''' operations, so renaming the object means changing all eight names together.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "ItemPriceUnit"
            Me.TableAlias2 = "ItemPriceUnit_Meta"

            Me.TableAliasSearch = "ItemPriceUnit"
            Me.StoredProcInsert = "p_obj_ItemPriceUnit_insert"
            Me.StoredProcUpdate = "p_obj_ItemPriceUnit_update"
            Me.StoredProcDelete = "p_obj_ItemPriceUnit_delete"
            Me.StoredProcSearch = "p_obj_ItemPriceUnit_search"
            Me.StoredProcGetByID = "p_obj_ItemPriceUnit_getbyid"
            Me.StoredProcDeleteByID = "p_obj_ItemPriceUnit_deletebyid"
            Me.StoredProcImport = "p_obj_ItemPriceUnit_import"
            Me.StoredProcExport = "p_obj_ItemPriceUnit_export"
        End Sub
#End Region

    End Class
End Namespace
