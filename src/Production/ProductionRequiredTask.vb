' Defines the production required task business object, with aliases for tasks, their properties,
' strategies and strategy processes. Permission checks and user restriction deletes run with
' TableAlias1 switched to RequiredTask and then restored. Each remaining method calls one stored
' procedure with UserName and an ID or type. These cover the work-order-type wizard, property
' lookups and task instances for production items and mark items.
Imports VelveTra.Base.BaseBusinessObject
Namespace Production
Public Class ProductionRequiredTask
    Inherits VelveTra.Base.BaseBusinessObject


    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "ProductionRequiredTask"
        TableAlias2 = "ProductionRequiredTask_Meta"
        TableAlias3 = "ProductionRequiredTaskProperty"
        TableAlias4 = "ProductionRequiredTaskProperty_Meta"
        TableAlias5 = "ProductionRequiredTaskStrategy"
        TableAlias6 = "ProductionRequiredTaskStrategy_Meta"
        TableAlias7 = "ProductionRequiredTaskStrategyProcess"
        TableAlias8 = "ProductionRequiredTaskStrategyProcess_Meta"

        TableAliasSearch = "ProductionRequiredTask"


        StoredProcInsert = "p_obj_productionrequiredtask_insert"
        StoredProcUpdate = "p_obj_productionrequiredtask_update"
        StoredProcDelete = "p_obj_productionrequiredtask_delete"
        StoredProcSearch = "p_obj_productionrequiredtask_search"
        StoredProcGetByID = "p_obj_productionrequiredtask_getbyid"
        StoredProcDeleteByID = "p_obj_productionrequiredtask_deletebyid"

    End Sub

#Region " Overriden Parent Implementations "

    ''' <summary>
    ''' enuSystemAction can be used unqualified because the file imports BaseBusinessObject.
    ''' </summary>
    Public Overrides Function VerifyUserPermissions1(ByVal pAction As enuSystemAction) As Boolean
        ' The base check runs while TableAlias1 is RequiredTask, and the alias is restored
        ' afterwards so other members use ProductionRequiredTask again.
        TableAlias1 = "RequiredTask"
        VerifyUserPermissions1 = MyBase.VerifyUserPermissions1(pAction)
        TableAlias1 = "ProductionRequiredTask"
    End Function

    Public Overrides Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
        ' Same alias swap as VerifyUserPermissions1, around the base delete of one entity's
        ' restrictions.
        TableAlias1 = "RequiredTask"
        MyBase.DeleteUserRestrictionData(tintEntityID)
        TableAlias1 = "ProductionRequiredTask"
    End Sub

#End Region

#Region " Public Methods "

    Public Function RequiredTasksGetWizard(ByVal WorkOrderType As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtask_getwizard", ConnectString, True)

        objDB.Add("@username", UserName)
        ' Returns the wizard data for one work order type.
        objDB.Add("@WorkOrderTypeID", WorkOrderType)

        RequiredTasksGetWizard = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

    Public Function RequiredTasksPropertiesByPropertyType(ByVal PropertyType As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtask_getbypropertytype", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@PropertyType", PropertyType)

        RequiredTasksPropertiesByPropertyType = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        ' The procedure must return two tables; they are renamed to the task and task property
        ' aliases, matching TableAlias1 and TableAlias3.
        RequiredTasksPropertiesByPropertyType.Tables(0).TableName = "ProductionRequiredTask"
        RequiredTasksPropertiesByPropertyType.Tables(1).TableName = "ProductionRequiredTaskProperty"
    End Function

    Public Sub RequiredTasksUpdateWizard(ByVal WorkOrderType As Integer, DeleteAllExistingTasks As Boolean, ExtractedData As DataSet)

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtask_updatewizard", ConnectString, True)

        objDB.Add("@username", UserName)
        ' DeleteAllExistingTasks is sent under the shorter name @DeleteAllTasks; the extracted
        ' wizard data travels as XML, and the scalar result is not used.
        objDB.Add("@DeleteAllTasks", DeleteAllExistingTasks)
        objDB.Add("@WorkOrderTypeID", WorkOrderType)
        objDB.Add("@ExtractedData", ExtractedData.GetXml)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Function GetRequiredTaskInstancesByProductionItemID(ByVal id As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        ' Looks up task instances for one production item; the results keep their default table
        ' names.
        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtaskinstances_getbyproductionitemid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@ProductionItemID", id)

        GetRequiredTaskInstancesByProductionItemID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

    Public Function GetRequiredTaskInstancesByMarkItemID(ByVal id As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        ' Same lookup as the production item version, but keyed by mark item.
        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtaskinstances_getbymarkitemid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@MarkItemID", id)

        GetRequiredTaskInstancesByMarkItemID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

    Public Function GetRequiredTaskInstancePropertiesByRequiredTaskInstanceID(ByVal id As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        ' Fetches the property values of one task instance.
        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtaskinstanceproperties_getybyrequiredtaskinstanceid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@productionrequiredtaskinstanceid", id)

        GetRequiredTaskInstancePropertiesByRequiredTaskInstanceID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

    Public Function GetRequiredTaskPropertyByRequiredTaskPropertyID(ByVal id As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        ' Fetches a single task property by its own ID.
        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtaskproperty_getybyrequiredtaskpropertyid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@requiredtaskpropertyid", id)

        GetRequiredTaskPropertyByRequiredTaskPropertyID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function

    Public Function GetRequiredTaskPropertyByRequiredTaskID(ByVal id As Integer) As DataSet
        Dim objDB As VelveTra.Support.Database

        ' Fetches all properties of one required task.
        objDB = New VelveTra.Support.Database("p_obj_productionrequiredtaskproperty_getybyrequiredtaskid", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@requiredtaskid", id)

        GetRequiredTaskPropertyByRequiredTaskID = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Function
#End Region

End Class
End Namespace
