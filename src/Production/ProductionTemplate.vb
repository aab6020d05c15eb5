' Manages production templates, with processes and process timings as extra table aliases, and
' gives reads and saves that name their result tables. An optional flag chosen at construction
' switches get-by-ID to a p_objVM_ procedure, but the separate VM methods do not depend on that
' flag. GetAll loads templates with workstation, rule, process, location and stage data in one
' call. GetrulesVM links rules to their sub-rules.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Net.Mail

Namespace Production
    Public Class ProductionTemplate
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, Optional ByVal VoortmanMode As Boolean = False)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionTemplate"
            TableAlias2 = "ProductionTemplate_Meta"
            TableAlias3 = "ProductionTemplateProcess"
            TableAlias4 = "ProductionTemplateProcess_Meta"
            TableAlias5 = "ProductionTemplateProcessTiming"
            TableAlias6 = "ProductionTemplateProcessTiming_Meta"
            TableAliasSearch = "ProductionTemplate"


            StoredProcInsert = "p_obj_productiontemplate_insert"
            StoredProcUpdate = "p_obj_productiontemplate_update"
            StoredProcDelete = "p_obj_productiontemplate_delete"
            StoredProcSearch = "p_obj_productiontemplate_search"
            ' The flag affects only get-by-ID; insert, update, delete and search use the same
            ' procedures in both modes.
            If Not VoortmanMode Then
                StoredProcGetByID = "p_obj_productiontemplate_getbyid"
            Else
                StoredProcGetByID = "p_objVM_productiontemplate_getbyid"
            End If
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productiontemplate_deletebyid"

        End Sub

        ''' <summary>
        ''' The process class calls the same procedure and names the result the same way; only the
        ''' first result table is renamed.
        ''' </summary>
        Public Function Getrules(ByVal pintProductionTemplateID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_productiontemplate_getrules", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintProductionTemplateID)
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objData.DataSetName = "ProductionTemplateCapability"
            objData.Tables(0).TableName = "ProductionTemplateCapability"
            Return objData
        End Function


        ''' <summary>
        ''' Expects three result sets in order: rules, sub-rules and rule parameters.
        ''' </summary>
        Public Function GetrulesVM(ByVal pintProductionTemplateID As Integer) As DataSet
            Dim objDatabase As New Database("p_objVM_productiontemplate_getrules", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintProductionTemplateID)
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objData.DataSetName = "ProductionTemplateRule"
            objData.Tables(0).TableName = "ProductionTemplateRule"
            objData.Tables(1).TableName = "ProductionTemplateSubRule"
            objData.Tables(2).TableName = "ProductionTemplateRuleParameter"
            ' Links each sub-rule to its parent so that GetChildRows("SubRule") works. By default
            ' the relation also adds constraints, so rule IDs in the first table must be unique
            ' and every non-null parent ID must match one of them, or the call throws.
            objData.Relations.Add("SubRule", objData.Tables(0).Columns("ProductionTemplateRuleID"), objData.Tables(1).Columns("ParentProductionTemplateRuleID"))
            Return objData
        End Function

        ''' <summary>
        ''' Sends the whole DataSet as XML with no separate key, so everything the procedure needs
        ''' must already be in the rows.
        ''' </summary>
        Public Sub UpdateSortOrder(ByVal RuleData As DataSet)
            Dim objDatabase As New Database("p_objVM_productiontemplaterule_updatesortorder", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", RuleData.GetXml())
            objDatabase.Execute(Database.ResultType.Scalar, , True)
        End Sub

        ''' <summary>
        ''' The scalar result is narrowed to Integer by implicit conversion, so a null or
        ''' non-numeric result throws.
        ''' </summary>
        Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
            Dim objDatabase As New Database("p_obj_productiontemplate_save_as_new", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return objDatabase.Execute(Database.ResultType.Scalar)
        End Function

        ''' <summary>
        ''' Same as SaveAsNew but goes to the p_objVM_ procedure.
        ''' </summary>
        Public Function SaveAsNewVM(ByVal pobjDataSet As DataSet) As Integer
            Dim objDatabase As New Database("p_objVM_productiontemplate_save_as_new", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return objDatabase.Execute(Database.ResultType.Scalar)
        End Function

        ''' <summary>
        ''' Both filters are always sent, including zero, so the procedure decides what 0 means.
        ''' </summary>
        Public Function GetAll(ByVal pintFacilityId As Integer, ByVal pintWorkshopAreaId As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_productiontemplate_getallbyid", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@facilityId", pintFacilityId)
            objDatabase.Add("@workshopAreaId", pintWorkshopAreaId)

            ' The procedure must return at least fourteen result sets in exactly this order. Table
            ' k gets the k-th name, so a reordered result is mislabelled and a shorter one throws
            ' on the missing index.
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objData.DataSetName = "ProductionTemplates"
            objData.Tables(0).TableName = "ProductionTemplate"
            objData.Tables(1).TableName = "ProductionTemplateProcess"
            objData.Tables(2).TableName = "ProductionTemplateRule"
            objData.Tables(3).TableName = "ProductionTemplateRuleParameter"
            objData.Tables(4).TableName = "ProductionTemplateProcessTiming"
            objData.Tables(5).TableName = "ProductionWorkstation"
            objData.Tables(6).TableName = "ProductionWorkstationRule"
            objData.Tables(7).TableName = "ProductionWorkstationRuleParameter"
            objData.Tables(8).TableName = "ProductionRule"
            objData.Tables(9).TableName = "ProductionRuleParameter"
            objData.Tables(10).TableName = "ProductionProcess"
            objData.Tables(11).TableName = "ProductionRequiredTaskProperty"
            objData.Tables(12).TableName = "ItemLocation"
            objData.Tables(13).TableName = "ProductionStage"
            Return objData
        End Function

    End Class
End Namespace
