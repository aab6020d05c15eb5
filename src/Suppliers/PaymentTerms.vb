' Business object for supplier payment terms. Its constructor passes the user name and connection
' string to the base class and sets the PaymentTerms and meta aliases. It names the insert,
' update, delete, search, get-by-ID and delete-by-ID procedures.
Namespace Suppliers
    Public Class PaymentTerms
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "PaymentTerms"
            Me.TableAlias2 = "PaymentTerms_Meta"
            Me.TableAliasSearch = "PaymentTerms"

            Me.StoredProcInsert = "p_obj_PaymentTerms_insert"
            Me.StoredProcUpdate = "p_obj_PaymentTerms_update"
            Me.StoredProcDelete = "p_obj_PaymentTerms_delete"
            Me.StoredProcSearch = "p_obj_PaymentTerms_search"
            Me.StoredProcGetByID = "p_obj_PaymentTerms_getbyid"
            Me.StoredProcDeleteByID = "p_obj_PaymentTerms_deletebyid"
        End Sub

    End Class
End Namespace
