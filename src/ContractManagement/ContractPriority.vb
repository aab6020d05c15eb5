' Sets up a business object over the ContractPriority, NonPrioritised and Prioritised table
' aliases, with only update and get-by-ID stored procedures. The constructor sets these inherited
' fields, and the class adds no methods.
Namespace ContractManagement

    ' ********************************************************************************
    '
    '	Business Logic Layer Class for ContractPriority
    '
    '	Created:		  24/12/2006 4:42:22 PM
    '
    ' ********************************************************************************
    Public Class ContractPriority
        Inherits VelveTra.Base.BaseBusinessObject

#Region " Construction "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ContractPriority"
            TableAlias2 = "NonPrioritised"
            TableAlias3 = "Prioritised"

            StoredProcUpdate = "p_obj_contractpriority_update"
            StoredProcGetByID = "p_obj_contractpriority_getbyid"

        End Sub

#End Region

    End Class
End Namespace
