' Maps production rules, with parameter rows as the third and fourth table aliases. It adds two
' reads that return parameter rows under the same DataSet and table name, one filtered by rule and
' one not, so either result has the same shape.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base

Namespace Production
    Public Class ProductionRule
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionRule"
            TableAlias2 = "ProductionRule_Meta"
            TableAlias3 = "ProductionRuleParameter"
            TableAlias4 = "ProductionRuleParameter_Meta"
            TableAliasSearch = "ProductionRule"

            StoredProcInsert = "p_obj_productionrule_insert"
            StoredProcUpdate = "p_obj_productionrule_update"
            StoredProcDelete = "p_obj_productionrule_delete"
            StoredProcSearch = "p_obj_productionrule_search"
            StoredProcGetByID = "p_obj_productionrule_getbyid"
            StoredProcDeleteByID = "p_obj_productionrule_deletebyid"

        End Sub

        Public Function GetProductionRuleParametersByProductionRuleID(ByVal pWorkstationID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_productionruleparameters_getbyproductionruleid", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@productionruleid", pWorkstationID)
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            ' Only the first result table is renamed; any further result sets keep the names they
            ' came back with.
            objData.DataSetName = "ProductionRuleParameter"
            objData.Tables(0).TableName = "ProductionRuleParameter"
            Return objData
        End Function

        Public Function GetProductionRuleParameters() As DataSet
            Dim objDatabase As New Database("p_obj_productionruleparameters_getall", ConnectString, True)
            objDatabase.Add("@username", UserName)
            ' Sends only the user name, so which parameters come back depends entirely on the
            ' procedure.
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objData.DataSetName = "ProductionRuleParameter"
            objData.Tables(0).TableName = "ProductionRuleParameter"
            Return objData
        End Function

    End Class
End Namespace
