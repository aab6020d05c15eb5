' Maps production template rules and their rule items to the standard stored procedures, with no
' methods of its own.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Net.Mail

Namespace Production
    Public Class ProductionTemplateRule
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionTemplateRule"
            TableAlias2 = "ProductionTemplateRule_Meta"
            TableAlias3 = "ProductionTemplateRuleItem"
            TableAlias4 = "ProductionTemplateRuleItem_Meta"
            ' The search alias is the template's while StoredProcSearch names the rule search
            ' procedure, so the two refer to different tables.
            TableAliasSearch = "ProductionTemplate"

            StoredProcInsert = "p_obj_productiontemplaterule_insert"
            StoredProcUpdate = "p_obj_productiontemplaterule_update"
            StoredProcDelete = "p_obj_productiontemplaterule_delete"
            StoredProcSearch = "p_obj_productiontemplaterule_search"
            StoredProcGetByID = "p_obj_productiontemplaterule_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productiontemplaterule_deletebyid"


        End Sub

    End Class
End Namespace
