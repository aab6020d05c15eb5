' Reads the processes of a production template, but its base CRUD uses the template's aliases and
' procedures. Insert, update, delete, search and get-by-ID therefore work on production templates,
' not on single process rows. It repeats the template's Getrules and SaveAsNew calls against the
' same procedures.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports System.Net.Mail

Namespace Production
    Public Class ProductionTemplateProcess
        Inherits BaseBusinessObject


        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' Identical to the template class's settings when its mode flag is off.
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
            StoredProcGetByID = "p_obj_productiontemplate_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productiontemplate_deletebyid"

        End Sub

        ''' <summary>
        ''' Same procedure and naming as the template class's Getrules, returned under the
        ''' ProductionTemplateCapability name.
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
        ''' The scalar result is implicitly converted to Integer, so a null or non-numeric result
        ''' throws.
        ''' </summary>
        Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
            Dim objDatabase As New Database("p_obj_productiontemplate_save_as_new", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return objDatabase.Execute(Database.ResultType.Scalar)
        End Function

        ''' <summary>
        ''' Filters by template ID, so the result holds the process rows of one template. Only the
        ''' first result table is renamed.
        ''' </summary>
        Public Function GetByProductionTemplateID(pintProductionTemplateID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_productiontemplateprocess_getbyproductiontemplateid", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintProductionTemplateID)
            Dim objData As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objData.DataSetName = "ProductionTemplateProcess"
            objData.Tables(0).TableName = "ProductionTemplateProcess"
            Return objData
        End Function

    End Class
End Namespace
