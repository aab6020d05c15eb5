' Sets up a business object for customer contracts. The constructor points the inherited table
' aliases at the Contract and ContractPhase tables and their meta tables. It also names the stored
' procedures for insert, update, delete, search, get-by-ID and delete-by-ID. The class adds no
' methods.
Namespace ContractManagement.Customer

    Public Class CustomerContract
        Inherits VelveTra.Base.BaseBusinessObject

#Region "Construction"

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "Contract"
            TableAlias2 = "Contract_Meta"
            TableAlias3 = "ContractPhase"
            TableAlias4 = "ContractPhase_Meta"
            TableAlias5 = ""
            TableAlias6 = ""

            TableAliasSearch = "Contract"

            StoredProcInsert = "p_obj_customer_contract_insert"
            StoredProcUpdate = "p_obj_customer_contract_update"
            StoredProcDelete = "p_obj_customer_contract_delete"
            StoredProcSearch = "p_obj_customer_contract_search"
            StoredProcGetByID = "p_obj_customer_contract_getbyid"
            StoredProcDeleteByID = "p_obj_customer_contract_deletebyid"

        End Sub

#End Region

    End Class
End Namespace
