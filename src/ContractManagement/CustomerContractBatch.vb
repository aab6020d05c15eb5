' Configures the customer contract batch object, which names only update and get-by-id procedures;
' every other procedure name and TableAlias3/4 are empty strings, and it adds no methods.
Namespace ContractManagement

    Public Class CustomerContractBatch
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractBatch"
            TableAlias2 = "ContractBatch_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ContractBatch"

            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_customer_contract_batch_update"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_customer_contract_batch_getbyid"
            StoredProcDeleteByID = ""
        End Sub


    End Class

End Namespace
