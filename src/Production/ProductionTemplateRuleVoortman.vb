' Maps template rules and rule parameters to the p_objVM_ procedures for insert, update, delete,
' get-by-ID and delete-by-ID, the same procedure family that the template's VM reads and
' sort-order update use.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Net.Mail

Namespace Production
    Public Class ProductionTemplateRuleVoortman
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' No search alias, search procedure, import or export procedure is assigned, so those
            ' keep the base class values.
            TableAlias1 = "ProductionTemplateRule"
            TableAlias2 = "ProductionTemplateRule_Meta"
            TableAlias3 = "ProductionTemplateRuleParameter"
            TableAlias4 = "ProductionTemplateRuleParameter_Meta"


            StoredProcInsert = "p_objVM_productiontemplaterule_insert"
            StoredProcUpdate = "p_objVM_productiontemplaterule_update"
            StoredProcDelete = "p_objVM_productiontemplaterule_delete"
            StoredProcGetByID = "p_objVM_productiontemplaterule_getbyid"
            StoredProcDeleteByID = "p_objVM_productiontemplaterule_deletebyid"

        End Sub

    End Class
End Namespace
