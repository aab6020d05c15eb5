Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base

Namespace Production
    ''' <summary>
    ''' Carries no state of its own: the constructor fills settings inherited from
    ''' BaseBusinessObject, and the two fetch methods read the inherited UserName and ConnectString.
    ''' </summary>
    Public Class ProductionStrategy
        Inherits BaseBusinessObject


        ''' <summary>
        ''' User name and connection string go to the base constructor first, because the fetch
        ''' methods later read them back as UserName and ConnectString.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ProductionStrategy"
            TableAlias2 = "ProductionStrategy_Meta"

            TableAliasSearch = "ProductionStrategy"

            StoredProcInsert = "p_obj_productionstrategy_insert"
            StoredProcUpdate = "p_obj_productionstrategy_update"
            StoredProcDelete = "p_obj_productionstrategy_delete"
            StoredProcSearch = "p_obj_productionstrategy_search"
            StoredProcGetByID = "p_obj_productionstrategy_getbyid"
            StoredProcImport = "p_obj_productionstrategy_import"
            StoredProcExport = "p_obj_productionstrategy_export"
            StoredProcDeleteByID = "p_obj_productionstrategy_deletebyid"

        End Sub

        ''' <summary>
        ''' Fetches by mark item ID through its own procedure, not through StoredProcGetByID, and it
        ''' is the only path that adds a dataset name and table renaming.
        ''' </summary>
        Public Overloads Function GetProductionStrategys(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            ' An empty run-as user, and in VB also Nothing, since Nothing = "" is True, falls back
            ' to this object's UserName.
            If strRunAsUser = "" Then strRunAsUser = UserName

            Dim strSQLText As String = "p_obj_productionstrategy_getbymarkitemid"
            Dim objDatabase As New Database(strSQLText, ConnectString, True)

            objDatabase.Add("@username", strRunAsUser)
            objDatabase.Add("@id", tintEntityID)
            ' When the flag is False the parameter is left out entirely rather than sent as 0.
            If tblnCancelRecentlyUsed Then objDatabase.Add("@CancelRecentlyUsed", 1)

            Dim objResult As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            ' The dataset is named "ProductionStrategyObject" before RenameDataTables runs.
            objResult.DataSetName = TableAlias1 + "Object"
            RenameDataTables(objResult)
            Return objResult
        End Function


        ''' <summary>
        ''' Unlike the mark item fetch, this result is neither named nor renamed here; its tables
        ''' keep the names they were returned with.
        ''' </summary>
        Public Function GetProductionStrategiesByRequiredTaskID(ByVal tintEntityID As Integer) As DataSet
            ' No run-as override exists here, so the call always uses this object's UserName.
            Dim objDatabase As New Database("p_obj_productionstrategy_getbyproductionrequiredtaskid", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ProductionRequiredTaskID", tintEntityID)
            Dim objResult As DataSet = objDatabase.Execute(Database.ResultType.DataSet)
            Return objResult
        End Function


    End Class
End Namespace
