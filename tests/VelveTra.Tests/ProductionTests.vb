Imports VelveTra.Base
Imports VelveTra.Production
Imports Xunit

' PROD-01 to PROD-22: production through the database stand-in.
Public Class ProductionTests
    Inherits StandInTest

    ''' <summary>
    ''' Fixed session GUID passed to the work order wizard and CAM session calls. Assertions compare
    ''' the sent SessionGUID or GUID parameter with this same constant, so any value works as long
    ''' as it is used consistently.
    ''' </summary>
    Private Const Session As String = "5f0c7f3e-0000-4000-8000-000000000004"

    ''' <summary>
    ''' Builds a fresh employee lookup with LookupID 1 and 2 on every call, so a method that
    ''' rewrites the set cannot affect a later call. Console tests pass a trailing number and check
    ''' which of the two names reaches the procedure.
    ''' </summary>
    Private Shared Function Employees() As DataSet
        Return Data(T("Employee", "LookupID,Name", 1, "Ann", 2, "Bob"))
    End Function

    <Fact>
    Public Sub PROD01_RecordUpkeepOfTheProductionObjects()
        ' Eleven record types share the BaseBusinessObject insert, read and delete cycle. The list
        ' includes the plain template rule, its variant class and the Essentials
        ' ProductionProcess, so the loop also checks that each one is routed by its own name.
        Dim records As BaseBusinessObject() = {New Employee(User, Url), New ProductionStage(User, Url), New ProductionStrategy(User, Url), New ProductionStrategyProcess(User, Url),
                                               New ProductionItem(User, Url), New ProductionRule(User, Url), New ProductionProcess(User, Url), New ProductionRequiredTask(User, Url),
                                               New ProductionTemplateRule(User, Url), New ProductionTemplateRuleVoortman(User, Url), New Essentials.Production.ProductionProcess(User, Url)}
        ' For each record, the table name comes from GetBusinessObjectName. A row is inserted
        ' under that name, read back by the returned id and then deleted. A wrong name or id
        ' mapping therefore shows up as a missing table or row in the GetByID result.
        For Each record As BaseBusinessObject In records
            Dim name As String = record.GetBusinessObjectName
            Dim id As Integer = record.Insert(Data(T(name, "Name", "R-" & name)))
            Assert.Equal("R-" & name, record.GetByID(id).Tables(name).Rows(0)("Name"))
            record.Delete(id)
        Next
        ' After the loop the productionstage store must hold no records, which shows Delete
        ' removed what Insert created.
        Assert.Empty(StandIn.Store.Records("productionstage"))
        ' Exactly one call to each prefixed insert procedure shows that the template rule variant
        ' and the Essentials process used their own procedures. A second call would mean a
        ' duplicate insert.
        Assert.Single(CallsTo("p_objvm_productiontemplaterule_insert"))
        Assert.Single(CallsTo("p_obj_essentials_productionprocess_insert"))

        Dim extractorType As New ProductionRequiredTaskExtractorType(User, Url)
        ' Update with an explicit ID of 3 must be readable through GetByID(3), so the key column
        ' in the passed row chooses the stored record.
        extractorType.Update(Data(T("ProductionRequiredTaskExtractorType", "ProductionRequiredTaskExtractorTypeID,Name", 3, "CAD")))
        Assert.Equal("CAD", extractorType.GetByID(3).Tables(0).Rows(0)("Name"))
        Given("p_obj_production_nestingordering_search", T("Table", "Name", "By length"))
        ' Search takes three null criteria, and its result table is expected to be renamed from
        ' Table to ProductionNestingOrdering.
        Assert.Equal("ProductionNestingOrdering", New ProductionNestingOrdering(User, Url).Search(New Object() {DBNull.Value, DBNull.Value, DBNull.Value}).Tables(0).TableName)

        ' The scripted Error row names ProductionRequiredTask, while the task asks under the
        ' object name RequiredTask. VerifyUserPermissions1 is therefore expected to return True,
        ' because the error row does not match the object it checked.
        Given("p_sup_get_user_object_permissions", T("Error", "object,Message", "ProductionRequiredTask", "Wrong object"))
        Dim task As New ProductionRequiredTask(User, Url)
        Assert.True(task.VerifyUserPermissions1(BaseBusinessObject.enuSystemAction.Update))
        ' Permission checks and restriction deletes both send RequiredTask as the object name,
        ' while GetBusinessObjectName still reports ProductionRequiredTask. Changing either name
        ' breaks these three assertions together.
        Assert.Equal("RequiredTask", LastCall("p_sup_get_user_object_permissions")("object"))
        task.DeleteUserRestrictionData(4)
        Assert.Equal("RequiredTask", LastCall("p_obj_userrestriction_data_delete")("SystemObjectName"))
        Assert.Equal("ProductionRequiredTask", task.GetBusinessObjectName)
    End Sub

    <Fact>
    Public Sub PROD02_RuleProcessorsAndTaskExtractorsWithScript()
        Dim processor As New ProductionRuleProcessor(User, Url)
        ' The first insert into an empty store is expected to return id 1, and the Script text
        ' must reach the insert procedure unchanged.
        Dim id As Integer = processor.Insert(Data(T("ProductionRuleProcessor", "Name,Script", "Length", "Return Length > 6000")))
        Assert.Equal(1, id)
        Assert.Equal("Return Length > 6000", LastCall("p_obj_productionruleprocessor_insert")("Script"))
        processor.Update(Data(T("ProductionRuleProcessor", "ProductionRuleProcessorID,Name,Script", id, "Length", "Return Length > 9000")))
        ' Reading the stored record directly, rather than through GetByID, confirms that Update
        ' replaced the script for the same id.
        Assert.Equal("Return Length > 9000", StandIn.Store.Records("productionruleprocessor")(id).Tables(0).Rows(0)("Script"))

        Dim extractor As New ProductionRequiredTaskExtractor(User, Url)
        Dim extractorID As Integer = extractor.Insert(Data(T("ProductionRequiredTaskExtractor", "Name,Script", "Holes", "Count Holes")))
        ' The update row carries only the ID and Script columns, and the new script is still
        ' expected to reach the update procedure without a Name column.
        extractor.Update(Data(T("ProductionRequiredTaskExtractor", "ProductionRequiredTaskExtractorID,Script", extractorID, "Count Slots")))
        Assert.Equal("Count Slots", LastCall("p_obj_productionrequiredtaskextractor_update")("Script"))

        ' Three numbered tables come back and are expected to be renamed Contract, Mark and
        ' MarkItem, in that order.
        Given("p_obj_productionrequiredtask_gettestitems", Numbered(3))
        Assert.Equal({"Contract", "Mark", "MarkItem"}, Names(extractor.GetTestItemList(5, 7)))
        ' Integer arguments are sent in text form, so 5 and 7 arrive as "5" and "7".
        Assert.Equal({"5", "7"}, {LastCall("p_obj_productionrequiredtask_gettestitems")("ContractID"), LastCall("p_obj_productionrequiredtask_gettestitems")("MarkID")})
        ' With a contract id of 0, MarkID is expected to be sent as null even though 7 was passed,
        ' so a zero contract id also clears the mark filter.
        extractor.GetTestItemList(0, 7)
        Assert.Null(LastCall("p_obj_productionrequiredtask_gettestitems")("MarkID"))
    End Sub

    <Fact>
    Public Sub PROD03_ProductionLookupsByMarkItemOrTask()
        ' Each lookup procedure is scripted with a row whose key column matches the id the test
        ' passes, such as 9 for the mark item. A returned row therefore ties each method to its
        ' own procedure.
        Given("p_obj_productionitem_getbymarkitemid", T("Table", "id,Name", 9, "Beam"))
        Given("p_obj_productionstrategy_getbymarkitemid", T("Table", "id,Name", 9, "Saw first"), T("Table1", "X", 1))
        Given("p_obj_productionstrategy_getbyproductionrequiredtaskid", T("Table", "ProductionRequiredTaskID,Name", 4, "Drill"))
        Given("p_obj_productionruleparameters_getbyproductionruleid", T("Table", "productionruleid,Name", 2, "MaxLength"))
        Given("p_obj_productionruleparameters_getall", T("Table", "Name", "MaxLength"))
        Given("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", T("Table", "ProductionRequiredTaskStrategyID,Name", 6, "Saw"))
        Given("p_obj_barcode_rf_get_processes_for_pwoc", T("Table", "PWOCID,NoteID,Name", 8, 3, "Paint"))
        Given("p_obj_production_nestingordering_get_listings", T("Table", "id,Name", 5, "L1"))

        Assert.Equal("Beam", New ProductionItem(User, Url).GetProductionItems(9).Tables(0).Rows(0)("Name"))
        Dim strategy As New ProductionStrategy(User, Url)
        Dim strategies As DataSet = strategy.GetProductionStrategys(9, True, "fred")
        ' Table and Table1 are expected to be renamed ProductionStrategy and
        ' ProductionStrategy_Meta. The True flag is sent as CancelRecentlyUsed "1", alongside the
        ' passed user name.
        Assert.Equal({"ProductionStrategy", "ProductionStrategy_Meta"}, Names(strategies))
        Assert.Equal({"fred", "1"}, {LastCall("p_obj_productionstrategy_getbymarkitemid")("username"), LastCall("p_obj_productionstrategy_getbymarkitemid")("CancelRecentlyUsed")})
        Assert.Equal("Drill", strategy.GetProductionStrategiesByRequiredTaskID(4).Tables(0).Rows(0)("Name"))
        Dim rule As New ProductionRule(User, Url)
        ' Both parameter lookups use the name ProductionRuleParameter: one as its first table's
        ' name, the other as its DataSet name.
        Assert.Equal("ProductionRuleParameter", rule.GetProductionRuleParametersByProductionRuleID(2).Tables(0).TableName)
        Assert.Equal("ProductionRuleParameter", rule.GetProductionRuleParameters().DataSetName)
        Dim process As New ProductionProcess(User, Url)
        ' GetByProductionRequiredTaskStrategyID is read through the table name ProductionProcess,
        ' so the method must rename its result table.
        Assert.Equal("Saw", process.GetByProductionRequiredTaskStrategyID(6).Tables("ProductionProcess").Rows(0)("Name"))
        ' The PWOC id 8 and note id 3 match the scripted row, so both arguments must reach the
        ' procedure in that order.
        Assert.Equal("Paint", process.RFGetProcessesForDeliveryNote(8, 3).Tables(0).Rows(0)("Name"))
        Assert.Equal("ContractListing", New ProductionNestingOrdering(User, Url).GetListings(5).DataSetName)
    End Sub

    <Fact>
    Public Sub PROD04_RequiredTasksWizardInstancesAndProperties()
        Given("p_obj_productionrequiredtask_getwizard", T("Table", "WorkOrderTypeID,Task", 2, "Drill"))
        Given("p_obj_productionrequiredtask_getbypropertytype", Numbered(2))
        Given("p_obj_productionrequiredtaskinstances_getbyproductionitemid", T("Table", "ProductionItemID,Task", 9, "Drill"))
        Given("p_obj_productionrequiredtaskinstances_getbymarkitemid", T("Table", "MarkItemID,Task", 8, "Cut"))
        Given("p_obj_productionrequiredtaskinstanceproperties_getybyrequiredtaskinstanceid", T("Table", "productionrequiredtaskinstanceid,Value", 4, "12"))
        Given("p_obj_productionrequiredtaskproperty_getybyrequiredtaskpropertyid", T("Table", "requiredtaskpropertyid,Name", 5, "Holes"))
        Given("p_obj_productionrequiredtaskproperty_getybyrequiredtaskid", T("Table", "requiredtaskid,Name", 6, "Diameter"))
        Dim task As New ProductionRequiredTask(User, Url)

        ' Each task query is read at Tables(0), with the key matching the passed id: wizard type
        ' 2, production item 9, mark item 8, instance 4, property 5 and required task 6.
        Assert.Equal("Drill", task.RequiredTasksGetWizard(2).Tables(0).Rows(0)("Task"))
        ' Two numbered tables are expected to come back renamed ProductionRequiredTask and
        ' ProductionRequiredTaskProperty.
        Assert.Equal({"ProductionRequiredTask", "ProductionRequiredTaskProperty"}, Names(task.RequiredTasksPropertiesByPropertyType(1)))
        task.RequiredTasksUpdateWizard(2, True, Data(T("Extracted", "Task", "Drill")))
        ' The True delete-all flag reaches the procedure as "1", and work order type 2 arrives as
        ' "2".
        Assert.Equal({"1", "2"}, {LastCall("p_obj_productionrequiredtask_updatewizard")("DeleteAllTasks"), LastCall("p_obj_productionrequiredtask_updatewizard")("WorkOrderTypeID")})
        Assert.Equal("Drill", task.GetRequiredTaskInstancesByProductionItemID(9).Tables(0).Rows(0)("Task"))
        Assert.Equal("Cut", task.GetRequiredTaskInstancesByMarkItemID(8).Tables(0).Rows(0)("Task"))
        Assert.Equal("12", task.GetRequiredTaskInstancePropertiesByRequiredTaskInstanceID(4).Tables(0).Rows(0)("Value"))
        Assert.Equal("Holes", task.GetRequiredTaskPropertyByRequiredTaskPropertyID(5).Tables(0).Rows(0)("Name"))
        Assert.Equal("Diameter", task.GetRequiredTaskPropertyByRequiredTaskID(6).Tables(0).Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub PROD05_TemplatesAndTheirRules()
        ' Two rule procedures are scripted. The plain one returns capabilities. The VM one returns
        ' rules, sub-rules keyed by their parent rule id, and a third table.
        Given("p_obj_productiontemplate_getrules", T("Table", "id,Capability", 3, "Saw"))
        Given("p_objvm_productiontemplate_getrules", T("Table", "ProductionTemplateRuleID,Name", 1, "Length"), T("Table1", "ParentProductionTemplateRuleID,Name", 1, "Min"), T("Table2", "X", 1))
        Given("p_obj_productiontemplate_save_as_new", T("R", "NewID", 30))
        Given("p_objvm_productiontemplate_save_as_new", T("R", "NewID", 31))
        Given("p_obj_productiontemplate_getallbyid", Numbered(14))
        Given("p_obj_productiontemplateprocess_getbyproductiontemplateid", T("Table", "id,Process", 3, "Saw"))
        Given("p_objvm_productiontemplate_getbyid", T("Table", "id,Name", 3, "VM template"))
        Dim template As New ProductionTemplate(User, Url)

        ' Getrules exposes its result under the table name ProductionTemplateCapability.
        Assert.Equal("Saw", template.Getrules(3).Tables("ProductionTemplateCapability").Rows(0)("Capability"))
        ' GetrulesVM is expected to relate rules to sub-rules through a SubRule relation on
        ' ParentProductionTemplateRuleID, so parent rule 1 finds its child named Min.
        Assert.Equal("Min", template.GetrulesVM(3).Tables("ProductionTemplateRule").Rows(0).GetChildRows("SubRule")(0)("Name"))
        template.UpdateSortOrder(Data(T("Rule", "ProductionTemplateRuleID,SortOrder", 1, 2)))
        ' The sort order rows are serialized to XML, so SortOrder 2 appears as an element in the
        ' xml parameter of the VM sort procedure.
        Assert.Contains("<SortOrder>2</SortOrder>", LastCall("p_objvm_productiontemplaterule_updatesortorder")("xml"))
        ' SaveAsNew returns the NewID from the procedure's first row: 30 for the plain procedure
        ' and 31 for the VM one.
        Assert.Equal(30, template.SaveAsNew(Data(T("ProductionTemplate", "Name", "T2"))))
        Assert.Equal(31, template.SaveAsNewVM(Data(T("ProductionTemplate", "Name", "T3"))))
        Dim all As DataSet = template.GetAll(1, 2)
        ' GetAll returns fourteen tables. The set is named ProductionTemplates, and the last
        ' table, at index 13, is expected to be named ProductionStage.
        Assert.Equal({"ProductionTemplates", "ProductionStage"}, {all.DataSetName, all.Tables(13).TableName})
        ' Constructing the template with True switches GetByID to the VM procedure, whose row is
        ' named VM template.
        Assert.Equal("VM template", New ProductionTemplate(User, Url, True).GetByID(3).Tables(0).Rows(0)("Name"))

        Dim templateProcess As New ProductionTemplateProcess(User, Url)
        ' ProductionTemplateProcess reaches the same results as the template class. Getrules names
        ' its set ProductionTemplateCapability and SaveAsNew returns the same NewID of 30.
        Assert.Equal("ProductionTemplateCapability", templateProcess.Getrules(3).DataSetName)
        Assert.Equal(30, templateProcess.SaveAsNew(Data(T("ProductionTemplate", "Name", "T2"))))
        Assert.Equal("Saw", templateProcess.GetByProductionTemplateID(3).Tables("ProductionTemplateProcess").Rows(0)("Process"))
    End Sub

    <Fact>
    Public Sub PROD06_WholeProductionItemSetIsLoaded()
        Given("p_obj_productionitemset_getbyids", Numbered(31))
        ' Two ids are passed as one comma-separated string, and the True flag is sent as
        ' productionItemType "1".
        Dim itemSet As DataSet = New ProductionItemSetManager(User, Url).GetByIds("1,2", True)
        Assert.Equal("ProductionItemSet", itemSet.DataSetName)
        ' Thirty-one tables are renamed in order, from ContractMarkItem at index 0 to
        ' ContractItemCAM at index 30.
        Assert.Equal({"ContractMarkItem", "ContractItemCAM"}, {itemSet.Tables(0).TableName, itemSet.Tables(30).TableName})
        ' The Position value of 30 in ContractItemCAM ties the last name to the thirty-first
        ' returned table, so a name list shifted by one would fail here.
        Assert.Equal(30, itemSet.Tables("ContractItemCAM").Rows(0)("Position"))
        Assert.Equal({"1,2", "1"}, {LastCall("p_obj_productionitemset_getbyids")("ids"), LastCall("p_obj_productionitemset_getbyids")("productionItemType")})
    End Sub

    <Fact>
    Public Sub PROD07_ProposedMovementsAreBuilt()
        Given("p_obj_production_proposed_movement_getprocesses_toadd", Numbered(4))
        Given("p_obj_production_proposed_movement_items_get", T("Table", "DisplayInstances,Item", True, "B1"))
        Dim movement As New ProductionProposedMovement(User, Url)
        ' A single selected work order process row, id 12, drives all four movement calls.
        Dim selected As DataSet = Data(T("Selected", "ProductionWorkOrderProcessID", 12))
        ' Four numbered tables come back, and the fourth, at index 3, is expected to be named
        ' ProductionWorkOrderProcessesOnDocuments.
        Assert.Equal("ProductionWorkOrderProcessesOnDocuments", movement.GetProcessesToAdd(selected).Tables(3).TableName)
        movement.AddMovementItems(selected)
        ' The selection is serialized to XML, so id 12 appears as an element in the xml parameter
        ' of the add procedure.
        Assert.Contains("<ProductionWorkOrderProcessID>12</ProductionWorkOrderProcessID>", LastCall("p_obj_production_proposed_movement_items_add")("xml"))
        ' The True argument pairs with the scripted DisplayInstances column, and the row is read
        ' from the table renamed ProductionProposedMovementItem.
        Assert.Equal("B1", movement.GetMovementItems(selected, True).Tables("ProductionProposedMovementItem").Rows(0)("Item"))
        movement.DeleteMovementItems(selected)
        ' DeleteMovementItems is expected to make exactly one call to the delete procedure for the
        ' whole selection.
        Assert.Single(CallsTo("p_obj_production_proposed_movement_delete_items"))
    End Sub

    <Fact>
    Public Sub PROD08_WeeklyTimesheetAndHourlyRates()
        ' This start date is passed to both the get and the update calls. The test compares it
        ' after it has travelled through the procedure parameter as text.
        Dim monday As New Date(2026, 12, 14)
        Given("p_obj_production_employee_timesheet_getbyid", T("Table", "EmployeeID,Hours", 4, 37.5), T("Table1", "Total", 37.5))
        Given("p_obj_lookup_get_extended", T("Table", "lookup_name,p1,Rate", "EMPLOYEEHOURLYRATE", 4, 15.0, "EMPLOYEEHOURLYRATE", 5, 12.0))
        Dim timesheet As New EmployeeTimesheet(User, Url)
        ' Table and Table1 are expected to be renamed WeeklyTimesheet and TotalTime.
        Dim week As DataSet = timesheet.GetEmployeeTimeSheet(4, monday)
        Assert.Equal({"WeeklyTimesheet", "TotalTime"}, Names(week))
        ' Parsing the sent StartDate text back to a Date must give the same day, so the date has
        ' to be sent in a form Date.Parse reads.
        Assert.Equal(monday, Date.Parse(LastCall("p_obj_production_employee_timesheet_getbyid")("StartDate")))
        timesheet.UpdateEmployeeTimeSheet(week, 4, monday)
        ' The update sends the week set as XML, with the Hours value 37.5 written as an element.
        Assert.Contains("<Hours>37.5</Hours>", LastCall("p_obj_production_employee_timesheet_update")("XML"))
        ' The extended lookup returns rates for employees 4 and 5. Asking for employee 4 must
        ' leave exactly one row, with rate 15, so rows are filtered on the p1 column.
        Assert.Equal(15.0, timesheet.GetEmployeeHourlyRates(4).Tables(0).Rows.Cast(Of DataRow)().Single()("Rate"))
    End Sub

    <Fact>
    Public Sub PROD09_LongRangeCapacityPlanning()
        ' Capacity columns carry facility names, and the column added next contains a space.
        Dim capacity As DataTable = T("Table1", "Week", "2026-12-14")
        capacity.Columns.Add("WKCom_Hall A", GetType(Double))
        Given("p_obj_production_planning_longrange_get", T("Table", "Facility,Load", 2, 80.0), capacity, T("Table2", "Event", "Shutdown"))
        Dim planning As New ProductionPlanningLongRange(User, Url)
        Dim plan As DataSet = planning.RetrieveData("2026-12-01", "2027-03-01", 2)
        Assert.Equal({"ProductionPlanningLongRange", "CapacityAvailable", "ProductionPlanningLongRangeEvent"}, Names(plan))
        ' The space in WKCom_Hall A is expected to be replaced by ~#~, giving WKCom_Hall~#~A, so
        ' no space is left in the loaded column name.
        Assert.True(plan.Tables("CapacityAvailable").Columns.Contains("WKCom_Hall~#~A"))
        ' The start date string is passed through unchanged as StartDate.
        Assert.Equal("2026-12-01", LastCall("p_obj_production_planning_longrange_get")("StartDate"))
        ' Calling RetrieveData with no arguments still names the third table
        ' ProductionPlanningLongRangeEvent, and sends StartDate as null.
        Assert.Equal("ProductionPlanningLongRangeEvent", planning.RetrieveData().Tables(2).TableName)
        Assert.Null(LastCall("p_obj_production_planning_longrange_get")("StartDate"))
        planning.Updatedata(Data(T("Plan", "Load", 90.0)))
        ' Load 90.0 is written as 90 in the update XML, so the number is formatted without a
        ' trailing fraction.
        Assert.Contains("<Load>90</Load>", LastCall("p_obj_production_planning_longrange_update")("xml"))
    End Sub

    <Fact>
    Public Sub PROD10_WorkOrdersArePlannedAndPrioritised()
        Given("p_obj_production_detailedplanning_unplanned", T("Table", "FacilityID,WorkOrder", 1, "WO-1"))
        Given("p_obj_production_detailedplanning_workorders", T("Table", "WorkOrder", "WO-1"), T("Table1", "Workstation", "Saw 2"))
        Given("p_obj_production_detailedplanning_workorderpriority", T("Table", "WorkOrder,Priority", "WO-1", 1))
        Dim planning As New ProductionPlanningDetail(User, Url)
        ' One planned work order id forms the selection passed to the unplanned, work order and
        ' priority queries.
        Dim selection As DataSet = Data(T("Planned", "ProductionWorkOrderID", 1))
        Dim unplanned As DataSet = planning.GetUnplannedItems(1, #12/1/2026#, #12/31/2026#, selection)
        ' The unplanned result is named UnplannedWork both as a set and as the table that holds
        ' the rows.
        Assert.Equal({"UnplannedWork", "WO-1"}, {unplanned.DataSetName, unplanned.Tables("UnplannedWork").Rows(0)("WorkOrder").ToString()})
        Dim orders As DataSet = planning.GetWorkOrders(selection, #12/1/2026#, #12/31/2026#, True, False, True)
        Assert.Equal({"WorkOrders", "AlternateWorkStations"}, Names(orders))
        ' The booleans True, False and True are sent as "1", "0" and "1" for ExcludeStarted,
        ' IncludeClosed and ExcludeNonWorkStation.
        Assert.Equal({"1", "0", "1"}, {LastCall("p_obj_production_detailedplanning_workorders")("ExcludeStarted"), LastCall("p_obj_production_detailedplanning_workorders")("IncludeClosed"), LastCall("p_obj_production_detailedplanning_workorders")("ExcludeNonWorkStation")})
        planning.ReallocateProcess(3, 2, 1, 5, 7, 6, 4, 10.0, 0.5)
        ' Of the nine reallocation arguments, 7 is sent as the new workstation, 6 as the old one
        ' and 0.5 as the per-unit minutes. Reordering the parameters would swap these values.
        Assert.Equal({"7", "6", "0.5"}, {LastCall("p_obj_production_detailedplanning_update_process")("ProductionWorkStationID"), LastCall("p_obj_production_detailedplanning_update_process")("OldProductionWorkStationID"), LastCall("p_obj_production_detailedplanning_update_process")("PerUnitMinutes")})
        planning.CancelWorkOrder(1, 3)
        ' The second argument of CancelWorkOrder, 3, is sent as LotID.
        Assert.Equal("3", LastCall("p_obj_production_planning_detail_cancel_workorder")("LotID"))
        ' The priority query names its table WorkOrders and keeps the procedure's Priority value
        ' of 1.
        Assert.Equal(1, planning.GetWorkOrdersPriority(selection, #12/1/2026#, #12/31/2026#).Tables("WorkOrders").Rows(0)("Priority"))
        planning.SaveWorkOrdersPriority(Data(T("WorkOrders", "WorkOrder,Priority", "WO-1", 2)), #12/1/2026#)
        ' Saving priorities serializes the rows into the PriorityData parameter, with Priority 2
        ' as an element.
        Assert.Contains("<Priority>2</Priority>", LastCall("p_obj_production_detailedplanning_workorderpriority_update")("PriorityData"))
    End Sub

    <Fact>
    Public Sub PROD11_MarksAreLottedAndReleased()
        Given("p_obj_production_lotting_get_unlotted_marks", T("Table", "id,Mark", 3, "B1"))
        ' Two lotted rows are scripted, with StatusID 0 and 1. GetLottedMarks must return only the
        ' StatusID 0 row, B2, so Single fails if B3 survives.
        Given("p_obj_production_lotting_get_lotted_marks", T("Table", "id,StatusID,Mark", 3, 0, "B2", 3, 1, "B3"))
        Given("p_obj_production_lotting_get_released_marks", T("Table", "id,Mark", 3, "B4"))
        Dim lotting As New Lotting(User, Url)
        Assert.Equal("B1", lotting.GetUnlottedMarks(3).Tables(0).Rows(0)("Mark"))
        Assert.Equal("B2", lotting.GetLottedMarks(3).Tables(0).Rows.Cast(Of DataRow)().Single()("Mark"))
        ' Released marks come back as a set named ContractListing.
        Assert.Equal("ContractListing", lotting.GetReleasedMarks(3).DataSetName)
        lotting.LotMarks(7, 70, 2.0, 5)
        ' Without the optional fifth argument, AutoRelease is sent as null rather than "0".
        Assert.Null(LastCall("p_obj_production_lotting_lot_marks")("AutoRelease"))
        lotting.LotMarks(7, 70, 2.0, 5, True)
        ' With the fifth argument set to True, the call sends phase 70, quantity 2 (from 2.0), lot
        ' 5 and AutoRelease "1".
        Assert.Equal({"70", "2", "5", "1"}, {LastCall("p_obj_production_lotting_lot_marks")("ContractMarkPhaseID"), LastCall("p_obj_production_lotting_lot_marks")("QuantityToLot"), LastCall("p_obj_production_lotting_lot_marks")("lotid"), LastCall("p_obj_production_lotting_lot_marks")("AutoRelease")})
        lotting.UnLotMarks("T-1")
        lotting.ReleaseMarks("T-2")
        lotting.ReleaseAllMarks(3)
        lotting.UnReleaseMarks("T-3")
        ' The unlot, release and unrelease calls each send their string as TransactionID, while
        ' ReleaseAllMarks sends its integer as id.
        Assert.Equal({"T-1", "T-2", "3", "T-3"}, {LastCall("p_obj_production_lotting_unlot_marks")("TransactionID"), LastCall("p_obj_production_lotting_release_marks")("TransactionID"), LastCall("p_obj_production_lotting_release_all_marks")("id"), LastCall("p_obj_production_lotting_unrelease_marks")("TransactionID")})
    End Sub

    <Fact>
    Public Sub PROD12_AssemblyTransactions()
        ' Two marks are scripted, with phaseid -1 and 2, and GetMarks must keep only the -1 row,
        ' B1.
        Given("p_obj_production_assembly_get_marks", T("Table", "id,phaseid,Mark", 5, -1, "B1", 5, 2, "B2"))
        Given("p_obj_production_assembly_get_locations", T("Table", "id,Location", 5, "Bay 1"))
        Given("p_obj_production_assembly_get_lines", T("Table", "id,Mark", 40, "B1"))
        Given("p_obj_production_assembly_completed_contract_inventory", T("Table", "id,Mark", 3, "B9"))
        Dim assembly As New ProductionAssembly(User, Url)
        Assert.Equal("B1", assembly.GetMarks(5).Tables(0).Rows.Cast(Of DataRow)().Single()("Mark"))
        Assert.Equal("Bay 1", assembly.GetLocations(5).Tables(0).Rows(0)("Location"))
        ' The sixth argument is DBNull.Value, and YardReference is expected to be sent as null.
        assembly.AddMarkToAssemble(40, 7, 2.0, 1, 2, DBNull.Value, "TN-1", 3, 70, 8)
        Dim added = LastCall("p_obj_production_assembly_mark_add")
        ' Tracking number, item location 2 and cost code 8 are checked from the same call, with
        ' Nothing standing for the null yard reference.
        Assert.Equal({Nothing, "TN-1", "2", "8"}, {added("YardReference"), added("TrackingNumber"), added("ItemLocationID"), added("CostCodeID")})
        Assert.Equal("B1", assembly.GetAssemblyLines(40).Tables(0).Rows(0)("Mark"))
        assembly.DeleteMarkToAssemble(41)
        ' DeleteMarkToAssemble sends its argument, 41, as the id parameter.
        Assert.Equal("41", LastCall("p_obj_production_assembly_mark_delete")("id"))
        Assert.Equal("B9", assembly.GetCompletedContractListingInventory(3).Tables(0).Rows(0)("Mark"))
        Assert.Equal("ProductionAssembly", assembly.GetBusinessObjectName)
    End Sub

    <Fact>
    Public Sub PROD13_CuttingTransactions()
        ' Seven tables are scripted. Table2 holds the bar line, and Table6 holds the welded
        ' components keyed by WeldedBarTransActionLineID.
        Given("p_obj_production_cutting_getbyid", T("Table", "id", 50), T("Table1", "X", 1), T("Table2", "TransactionLineID,Item", 1, "Bar"), T("Table3", "X", 1),
              T("Table4", "X", 1), T("Table5", "X", 1), T("Table6", "WeldedBarTransActionLineID,Component", 1, "Part A"))
        Given("p_obj_production_cutting_inventory_search", T("Table", "rows,p7,Item", 1000, 3, "IPE200"))
        Given("p_obj_itemreservation_getcuts", T("Table", "ItemReservationID,Cut", 8, 3000.0))
        Given("p_obj_production_cutting_getmarksforcut", T("Table", "ItemID,Mark", 3, "B1"))
        Given("p_obj_production_cutting_getbatchcutplan", T("Table", "BatchID,Plan", 2, "CP-1"))
        Given("p_obj_production_cutting_getnotforprocurementplan", T("Table", "LotID,Plan", 4, "CP-2"))
        Given("p_obj_production_cutting_completed_contract_inventory", T("Table", "id,Mark", 3, "B9"))
        Dim cutting As New ProductionCutting(User, Url)

        Dim transaction As DataSet = cutting.GetByID(50)
        Assert.Equal("Part A", transaction.Tables("ItemInventoryOut").Rows(0).GetChildRows("WeldedBar")(0)("Component"))
        ' The search takes nine filters, ending with ThisContract from enuItemsToInclude, and
        ' names its result set WorkShopInventory.
        Dim stock As DataSet = cutting.SearchInventory(0, 3, 2, "200", 1, "Y1", 5, 6, ProductionCutting.enuItemsToInclude.ThisContract)
        Assert.Equal({"WorkShopInventory", "IPE200"}, {stock.DataSetName, stock.Tables(0).Rows(0)("Item").ToString()})
        ' The p8 parameter is expected to be sent as null for this combination of filters.
        Assert.Null(LastCall("p_obj_production_cutting_inventory_search")("p8"))
        Assert.Equal(3000.0, cutting.GetItemCuts(8, 3).Tables(0).Rows(0)("Cut"))
        Assert.Equal("B1", cutting.GetComponentMarks(3, 8, 5, 6).Tables(0).Rows(0)("Mark"))
        ' GetBatchCutPlans sends its fifth argument, 1, as FacilityID.
        Assert.Equal("CP-1", cutting.GetBatchCutPlans(5, 6, 2, 4, 1).Tables(0).Rows(0)("Plan"))
        Assert.Equal("1", LastCall("p_obj_production_cutting_getbatchcutplan")("FacilityID"))
        Assert.Equal("CP-2", cutting.GetNotForProcurementPlans(5, 6, 4).Tables(0).Rows(0)("Plan"))
        ' GetCuttingPlanInventory is expected to call the cutting plan add procedure, and the
        ' TransactionID checked below comes from its first argument, 50.
        cutting.GetCuttingPlanInventory(50, Data(T("Allocation", "NestingResultAllocationID", 1)))
        cutting.AddCutline(51, 2)
        cutting.AddMarkline(51, 700, 1.0)
        cutting.AddInventoryline(50, 11, 1.0)
        cutting.Deleteline(51)
        Assert.Equal({"50", "2", "700", "11", "51"}, {LastCall("p_obj_production_cutting_cuttingplan_add")("TransactionID"), LastCall("p_obj_production_cutting_line_add")("LineType"),
                                                     LastCall("p_obj_production_cutting_markitem_add")("ContractMarkPhaseLotItemID"), LastCall("p_obj_production_cutting_inventory_add")("id"), LastCall("p_obj_production_cutting_line_delete")("id")})
        Assert.Equal("B9", cutting.GetCompletedContractListingInventory(3).Tables(0).Rows(0)("Mark"))
    End Sub

    <Fact>
    Public Sub PROD14_IssuedMarksAreListedAndUnissued()
        ' Each procedure returns three kinds of row in one table: Issued 0, Issued 1, and a
        ' CountOnly row with null Issued. Each get method keeps one kind: P1 for not issued, P2
        ' for issued and 7 for the count.
        Given("p_obj_production_contract_work_order_get_mark_items", T("Table", "Issued,CountOnly,Item", 0, DBNull.Value, "P1", 1, DBNull.Value, "P2", DBNull.Value, 1, "7"))
        Given("p_obj_production_contract_work_order_get_marks", T("Table", "Issued,CountOnly,Mark", 0, DBNull.Value, "B1", 1, DBNull.Value, "B2", DBNull.Value, 1, "3"))
        Dim workOrder As New ProductionContractWorkOrder(User, Url)
        ' Each method names its table after the kind of row it keeps, such as UnIssuedMarkItems,
        ' IssuedMarkItems and MarkItemCount.
        Assert.Equal("P1", workOrder.GetNotIssuedMarkItems(3).Tables("UnIssuedMarkItems").Rows(0)("Item"))
        Assert.Equal("P2", workOrder.GetIssuedMarkItems(3).Tables("IssuedMarkItems").Rows(0)("Item"))
        Assert.Equal("7", workOrder.GetMarkItemCount(3).Tables("MarkItemCount").Rows(0)("Item"))
        Assert.Equal("3", workOrder.GetMarkCount(3).Tables("MarkCount").Rows(0)("Mark"))
        Assert.Equal("B1", workOrder.GetNotIssuedMarks(3).Tables("UnIssuedMarks").Rows(0)("Mark"))
        Assert.Equal("IssuedMarks", workOrder.GetIssuedMarks(3).DataSetName)

        workOrder.UnIssueMarks(20, 70, 5)
        ' UnIssueMarks sends work order 20, phase lot 70 and lot 5 to the deletebyid procedure.
        Assert.Equal({"20", "70", "5"}, {LastCall("p_obj_production_contract_work_order_deletebyid")("WorkOrderID"), LastCall("p_obj_production_contract_work_order_deletebyid")("ContractMarkPhaseLotID"), LastCall("p_obj_production_contract_work_order_deletebyid")("LotID")})
        workOrder.UnIssueMarkItems(20, 700, 1)
        ' UnIssueMarkItems uses the same procedure, but sends its second argument as
        ' ContractMarkPhaseLotItemID.
        Assert.Equal("700", LastCall("p_obj_production_contract_work_order_deletebyid")("ContractMarkPhaseLotItemID"))
        workOrder.UnIssue_By_PWOC(21, True)
        ' The contract-level unissue sends its id, and sends the True flag as DeleteWorkOrder "1".
        Assert.Equal({"21", "1"}, {LastCall("p_obj_production_contract_work_order_contract_deletebyid")("WorkOrderContractID"), LastCall("p_obj_production_contract_work_order_contract_deletebyid")("DeleteWorkOrder")})

        ' Builds a results set with two contract rows under work order 8, linked through the
        ' ItemSource relation: row 30 is flagged for unissue and row 31 is not.
        Dim results As DataSet = Data(T("ContractDetailedCADListing", "X", 1), T("RecordTypeCounts", "X", 1), T("NestedMarkItems", "X", 1), T("ProductionWorkOrder", "ProductionWorkOrderID", 8),
                                      T("ProductionWorkOrderContract", "ProductionWorkOrderContractID,ProductionWorkOrderID,UnIssue", 30, 8, True, 31, 8, False))
        results.Relations.Add("ItemSource", results.Tables("ProductionWorkOrder").Columns("ProductionWorkOrderID"), results.Tables("ProductionWorkOrderContract").Columns("ProductionWorkOrderID"), False)
        workOrder.UnIssue_By_PWOC(results)
        Dim sent As String = LastCall("p_obj_production_contract_work_order_contract_deleteby_pwoc")("ProductionWorkOrderContract")
        Assert.Contains("<ProductionWorkOrderContractID>30</ProductionWorkOrderContractID>", sent)
        ' Only contract 30 is sent, and the UnIssue flag column itself is left out of the XML.
        Assert.DoesNotContain("31", sent)
        Assert.DoesNotContain("UnIssue", sent)

        ' The nesting set follows the same pattern: listing 10 is Uncut and listing 11 is not,
        ' both under allocation 1.
        Dim plans As DataSet = Data(T("NestingResultAllocation", "NestingResultAllocationID", 1), T("NestingResultItemListing", "NestingResultItemListingID,NestingResultAllocationID,Uncut", 10, 1, True, 11, 1, False), T("NestingResult", "X", 1))
        plans.Relations.Add("ItemSource", plans.Tables(0).Columns("NestingResultAllocationID"), plans.Tables(1).Columns("NestingResultAllocationID"), False)
        workOrder.UnIssueMarkItems_By_NRIL(plans)
        Dim listing As String = LastCall("p_obj_production_contract_work_order_contract_deleteby_nril")("NestingResultItemListing")
        Assert.Contains("<NestingResultItemListingID>10</NestingResultItemListingID>", listing)
        ' Only listing 10 may reach the NRIL procedure. Matching >11< rather than 11 keeps the
        ' check from hitting digits inside other values.
        Assert.DoesNotContain(">11<", listing)
    End Sub

    <Fact>
    Public Sub PROD15_WorkOrderWizardWithRuleChecks()
        Given("p_obj_productionworkorder_template_get", Numbered(4))
        Given("p_obj_productionworkorder_template_checkrules", T("Table", "Process", "Saw"), T("Table1", "ProductionWorkOrderTemplateID,Rule", 9, "Length"), T("Table2", "ProductionWorkOrderTemplateID,Workstation", 9, "Saw 1", 9, "Saw 2"))
        Given("p_obj_productionworkorder_template_checkrules_showvalues", T("Table", "ProductionWorkOrderTemplateID,Value", 9, "6100"))
        Given("p_obj_productionworkorder_workstation_checkrules_showvalues", T("Table", "FailedRuleID,Value", 4, "6100"))
        Dim workOrder As New ProductionContractWorkOrder(User, Url)

        ' The arguments map to GUID, MarkID 7, IsAssemblyMark "1" from True and MISVersion 3.
        ' WorkshopID is not passed and is expected to default to -1.
        workOrder.CreateProductionWorkOrderTemplateMark(Session, 1, 7, 2, 70, 5, True, 3)
        Dim mark = LastCall("p_obj_productionworkorder_template_create")
        Assert.Equal({Session, "7", "1", "3", "-1"}, {mark("GUID"), mark("MarkID"), mark("IsAssemblyMark"), mark("MISVersion"), mark("WorkshopID")})
        ' Mark template queries send RecordTypeID "2" regardless of their second argument, and
        ' name the fourth table TypeCounts.
        Assert.Equal("TypeCounts", workOrder.GetProductionWorkOrderTemplateMarks(Session, 1).Tables(3).TableName)
        Assert.Equal("2", LastCall("p_obj_productionworkorder_template_get")("RecordTypeID"))
        workOrder.CreateProductionWorkOrdersMark(Data(T("ProductionWorkOrder", "Name", "WO-1")))
        ' The mark batch insert also sends RecordTypeID "2".
        Assert.Equal("2", LastCall("p_obj_productionworkorder_batch_insert")("RecordTypeID"))
        workOrder.CreateProductionWorkOrderTemplateMarkItem(Session, 1, 3, 700, 1, 3, True, 2)
        ' Mark item templates send item id 700, and send the True flag as UseCAM "1".
        Assert.Equal({"700", "1"}, {LastCall("p_obj_productionworkorder_template_create")("ContractMarkPhaseLotItemID"), LastCall("p_obj_productionworkorder_template_create")("UseCAM")})
        Assert.Equal("ProductionWorkOrders", workOrder.GetProductionWorkOrderTemplateMarkItems(Session, 0).DataSetName)
        ' Mark item queries send RecordTypeID "1", even with 0 as the second argument, and name
        ' the set ProductionWorkOrders.
        Assert.Equal("1", LastCall("p_obj_productionworkorder_template_get")("RecordTypeID"))
        workOrder.CreateProductionWorkOrdersItem(Data(T("ProductionWorkOrder", "Name", "WO-2")))
        workOrder.CreateProductionWorkOrdersItemVM(Data(T("ProductionWorkOrder", "Name", "WO-3")))
        ' VM item creation goes to the batch_insert_set procedure with RecordTypeID "1".
        Assert.Equal("1", LastCall("p_obj_productionworkorder_batch_insert_set")("RecordTypeID"))

        Dim rules As DataSet = workOrder.TestTemplateRules(20, 3, 1)
        ' TestTemplateRules is expected to link templates to workstations by
        ' ProductionWorkOrderTemplateID under TemplateWorkStations, so template 9 finds both Saw 1
        ' and Saw 2.
        Assert.Equal(2, rules.Tables("TemplateRules").Rows(0).GetChildRows("TemplateWorkStations").Length)
        Assert.Equal("6100", workOrder.TestTemplateRulesShowRules(9).Tables(0).Rows(0)("Value"))
        Assert.Equal("6100", workOrder.TestWorkstationRulesShowRulesByVal(9, 5, 7, 4).Tables(0).Rows(0)("Value"))
        workOrder.RemoveTempWizardRecords(Session)
        ' Removing the temporary wizard records sends the session GUID as SessionGUID.
        Assert.Equal(Session, LastCall("p_obj_productionworkorder_template_delete")("SessionGUID"))
    End Sub

    <Fact>
    Public Sub PROD16_WorkloadIsChartedByStageProcessAndWorkstation()
        Given("p_obj_production_get_workloaded_data", Numbered(3))
        Given("p_obj_production_get_work_order_wizard_graph_data", Numbered(3))
        Dim selection As DataSet = Data(T("Selected", "ProductionWorkOrderID", 1))
        Dim workOrder As New ProductionContractWorkOrder(User, Url)
        ' Both graph queries rename three numbered tables to Stages, Processes and Workstations.
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(workOrder.GetProductionWorkLoadingGraphData(selection)))
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(workOrder.GetWorkOrderWizardGraphData(selection, 2)))
        ' The record type argument 2 is sent as RecordType.
        Assert.Equal("2", LastCall("p_obj_production_get_work_order_wizard_graph_data")("RecordType"))
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(New ProductionControl(User, Url).GetProductionWorkLoadedData(1, ContractID:=5, DiplayClosedWorkOrders:=True)))
        Dim loaded = LastCall("p_obj_production_get_workloaded_data")
        ' The first argument, 1, is sent as Current, and the True flag as "1". ItemLocationID is
        ' not passed and is expected to default to -1.
        Assert.Equal({"1", "5", "1", "-1"}, {loaded("Current"), loaded("ContractID"), loaded("DiplayClosedWorkOrders"), loaded("ItemLocationID")})
    End Sub

    <Fact>
    Public Sub PROD17_ControlProcessesAndMoveHistory()
        ' The processes query is scripted with three tables whose first row matches the contract
        ' id 5 used below.
        Given("p_obj_production_control_getprocesses", T("Table", "ContractID,Status,Process", 5, 1, "Saw"), T("Table1", "Stage", "Fab"), T("Table2", "Total", 3))
        Given("p_obj_production_control_getprocesses1", T("Table", "MaximumRows,Process", 50, "Weld"), T("Table1", "X", 1), T("Table2", "X", 1))
        Given("p_obj_production_control_move_history_search", T("Table", "name,Moved", "B*", "B1 to Paint"))
        Dim control As New ProductionControl(User, Url)
        Dim processes As DataSet = control.GetProcesses(ContractID:=5, DiplayAllProcesses:=True)
        Assert.Equal({"ProductionControlProcess", "ProductionControlStages", "ProcessTotals"}, Names(processes))
        Assert.Equal("Saw", processes.Tables(0).Rows(0)("Process"))
        ' Only DiplayAllProcesses is passed as True. DiplayClosedWorkOrders defaults to "0" and
        ' ItemLocationID to "-1".
        Assert.Equal({"1", "0", "-1"}, {LastCall("p_obj_production_control_getprocesses")("DiplayAllProcesses"), LastCall("p_obj_production_control_getprocesses")("DiplayClosedWorkOrders"), LastCall("p_obj_production_control_getprocesses")("ItemLocationID")})
        ' GetProcesses1 uses its own procedure but names its result table ProductionControlProcess
        ' as well.
        Assert.Equal("Weld", control.GetProcesses1(MaximumRows:=50).Tables("ProductionControlProcess").Rows(0)("Process"))
        ' The third search criterion carries the name pattern that the scripted row matches.
        Assert.Equal("B1 to Paint", control.SearchProductionProcessMoveHistory(New Object() {DBNull.Value, DBNull.Value, "B*"}).Tables(0).Rows(0)("Moved"))
    End Sub

    <Fact>
    Public Sub PROD18_ProcessesAreMovedAndBatchUpdated()
        Given("p_obj_production_control_getprocesses_tomove", Numbered(6))
        Given("p_obj_production_control_processes_move", T("Table", "MoveForwards,Moved", 0, 2))
        Given("p_obj_production_control_processes_move_get_processes", T("Table", "id,Process", 12, "Paint"))
        Given("p_obj_production_control_getprocesses_tomove_with_offcuts", T("Table", "NestingResultAllocationID", 1), T("Table1", "NestingResultItemListingID,NestingResultAllocationID", 10, 1))
        Dim control As New ProductionControl(User, Url)
        ' The selected row holds the columns the move calls need, with LinkID 44 and workstation
        ' 3, plus an Extra column that must not be sent.
        Dim selected As DataSet = Data(T("ProductionControlProcess", "ProductionWorkOrderProcessID,ProductionWorkStationID,LinkID,MarkID,Extra", 12, 3, 44, 7, "x"))

        ' Six numbered tables come back, and the sixth, at index 5, is named
        ' ProductionProcessSequence. False is sent as MoveForwards "0".
        Assert.Equal("ProductionProcessSequence", control.GetProcessesToMove(selected, False).Tables(5).TableName)
        Assert.Equal("0", LastCall("p_obj_production_control_getprocesses_tomove")("MoveForwards"))
        ' ProcessesMove returns the procedure's own result, read back here as Moved 2.
        Assert.Equal(2, control.ProcessesMove(selected, False, True, 2, 9, "2026-12-15", True).Tables(0).Rows(0)("Moved"))
        Dim moved = LastCall("p_obj_production_control_processes_move")
        ' The arguments are sent as Complete "1", MoveSource 2, EmployeeID 9, the MovedOn string
        ' unchanged and DeleteHistory "1".
        Assert.Equal({"1", "2", "9", "2026-12-15", "1"}, {moved("Complete"), moved("MoveSource"), moved("EmployeeID"), moved("MovedOn"), moved("DeleteHistory")})
        Assert.Equal("Paint", control.GetProcessesToMoveProcesses(12).Tables(0).Rows(0)("Process"))

        Dim nested As DataSet = control.GetProcessesToMoveWithOffcuts(selected)
        ' The offcut query is expected to relate allocations to listings under ItemSource, so
        ' allocation 1 finds exactly its listing 10.
        Assert.Single(nested.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource"))
        Dim offcutXml As String = LastCall("p_obj_production_control_getprocesses_tomove_with_offcuts")("xml")
        Assert.Contains("<ProductionMoveProcess>", offcutXml)
        ' The selection is rewritten before it is sent. Rows become ProductionMoveProcess
        ' elements, LinkID goes as CuttingPlanID, ProductionWorkStationID is respelled
        ' ProductionWorkstationID, and Extra is dropped.
        Assert.Contains("<CuttingPlanID>44</CuttingPlanID>", offcutXml)
        Assert.Contains("<ProductionWorkstationID>3</ProductionWorkstationID>", offcutXml)
        Assert.DoesNotContain("Extra", offcutXml)

        ' Two listings sit under allocation 1: process 12 marked Complete and process 13 not. Each
        ' carries an Other column that must be dropped.
        Dim cut As DataSet = Data(T("NestingResultAllocation", "NestingResultAllocationID,OffcutLength,OffcutWidth,OffcutArea,OffcutDXF", 1, 500.0, 0.0, 0.0, "dxf"),
                                  T("NestingResultItemListing", "NestingResultAllocationID,ProductionWorkOrderProcessID,Complete,Other", 1, 12, True, "y", 1, 13, False, "z"))
        cut.Relations.Add("ItemSource", cut.Tables(0).Columns("NestingResultAllocationID"), cut.Tables(1).Columns("NestingResultAllocationID"), False)
        ' Changes are accepted before the call, so every row is Unchanged. The exclusion of
        ' listing 13 below therefore rests on the Complete flag, not on row state.
        cut.AcceptChanges()
        control.MoveProcessesWithOffcuts(cut, ContractID:=5, pintEmployeeID:=9)
        Dim withOffcuts As String = LastCall("p_obj_production_control_move_processes_with_offcuts")("xml")
        Assert.Contains("<ProductionWorkOrderProcessID>12</ProductionWorkOrderProcessID>", withOffcuts)
        Assert.Contains("<OffcutLength>500</OffcutLength>", withOffcuts)
        ' Only the complete listing, 12, is sent along with the allocation's offcut data, and both
        ' listing 13 and the Other column are left out.
        Assert.DoesNotContain(">13<", withOffcuts)
        Assert.DoesNotContain("Other", withOffcuts)
        ' The named ContractID and pintEmployeeID arguments reach the procedure as ContractID and
        ' EmployeeID.
        Assert.Equal({"5", "9"}, {LastCall("p_obj_production_control_move_processes_with_offcuts")("ContractID"), LastCall("p_obj_production_control_move_processes_with_offcuts")("EmployeeID")})

        control.ProductionControlBatchUpdate(selected, 5, 6, 2)
        ' The batch update sends 5, 6 and 2 as ProductionProcessID, AfterProductionProcessID and
        ' BatchOption.
        Assert.Equal({"5", "6", "2"}, {LastCall("p_obj_production_control_batch_update")("ProductionProcessID"), LastCall("p_obj_production_control_batch_update")("AfterProductionProcessID"), LastCall("p_obj_production_control_batch_update")("BatchOption")})
    End Sub

    <Fact>
    Public Sub PROD19_CamAndDxfOutputForWorkstations()
        ' Two output tables are scripted, both for OutputID 1: Table for the main workstation and
        ' Table1 for the alternate.
        Given("p_obj_production_control_processes_send_cam_details", T("Table", "OutputID,Workstation", 1, "Saw 1"), T("Table1", "OutputID,Workstation", 1, "Saw 2"))
        Given("p_obj_production_control_processes_get_nested_bar_data", Numbered(2))
        Given("p_obj_contractitemcam_getxml", T("Table", "CAM", "<NC/>"))
        Given("p_obj_production_control_getdxf", T("Table", "DXF", "0 SECTION"))
        Dim control As New ProductionControl(User, Url)

        Dim outputs As DataSet = control.ProductionControlProcessSendCAMDetails(Data(T("Process", "ProductionWorkOrderProcessID", 12)))
        Dim workstation As DataRow = outputs.Tables("Workstations").Rows(0)
        ' The two tables are expected to be marked TableType 1 and 2 and linked under
        ' AlternateWorkstations, so the main row finds its alternate.
        Assert.Equal({"1", "2"}, {workstation("TableType").ToString(), workstation.GetChildRows("AlternateWorkstations")(0)("TableType").ToString()})
        ' OutputID must be the only primary key column of the Workstations table.
        Assert.Equal("OutputID", outputs.Tables("Workstations").PrimaryKey.Single().ColumnName)
        ' ClientPath is expected to be the directory holding the assembly that defines
        ' ProductionControl, as given by Assembly.Location.
        Assert.Equal(IO.Path.GetDirectoryName(GetType(ProductionControl).Assembly.Location), LastCall("p_obj_production_control_processes_send_cam_details")("ClientPath"))
        control.ClearSessionCAM(Session)
        ' Clearing the session CAM sends the GUID as SessionGUID to the procedure spelled cleare.
        Assert.Equal(Session, LastCall("p_obj_production_control_processes_cleare_session_cam")("SessionGUID"))
        ' The DSTV data comes back as two numbered tables renamed InventoryItem and MarkItem.
        Assert.Equal({"InventoryItem", "MarkItem"}, Names(control.ProductionControlGetDSTVPlusData(Data(T("Bar", "ID", 1)))))
        Assert.Equal("<NC/>", control.GetCAMXML(Data(T("Item", "ID", 1))).Tables(0).Rows(0)("CAM"))
        Assert.Equal("0 SECTION", control.GetDXF(Data(T("Plan", "ID", 1))).Tables(0).Rows(0)("DXF"))
    End Sub

    <Fact>
    Public Sub PROD20_ConsoleWorkAndBatchTotals()
        Given("p_obj_production_console_getprocesses", T("Table", "ProcessView,Process", 1, "Saw"), T("Table1", "Total", 4))
        Given("p_obj_production_console_get_inventory_items", T("Table", "Bar", "IPE200 12m"))
        Dim console As New ProductionConsole(User, Url)
        ' The last argument, 2, is expected to select only the employee with LookupID 2 for
        ' sending. The result tables are renamed ProductionConsoleProcess and Totals.
        Dim work As DataSet = console.GetProcesses(1, -1, 5, -1, -1, -1, -1, -1, -1, 3, False, True, Employees(), 2)
        Assert.Equal({"ProductionConsoleProcess", "Totals"}, Names(work))
        Dim sent = LastCall("p_obj_production_console_getprocesses")
        ' Only Bob's row appears in the Employees XML, and LocationFacilityID is sent as null.
        Assert.Contains("<Name>Bob</Name>", sent("Employees"))
        Assert.DoesNotContain("Ann", sent("Employees"))
        Assert.Null(sent("LocationFacilityID"))
        ' With 1 as its last argument, GetBatchTotals is expected to leave Bob out of the
        ' employees it sends, and to name its result BatchTotals.
        Assert.Equal("BatchTotals", console.GetBatchTotals(Data(T("Selected", "ID", 1)), Employees(), 0, 1).Tables(0).TableName)
        Assert.DoesNotContain("Bob", LastCall("p_obj_production_console_getprocesses")("Employees"))
        ' Three process rows carry cutting plans 4, 4 and 5. The XML is expected to hold two
        ' cuttingPlanID elements, one for each distinct plan.
        Dim inventory As DataSet = console.GetItemInventoryList(Data(T("Process", "cuttingPlanID,Process", 4, "Saw", 4, "Drill", 5, "Saw")))
        Assert.Equal("ProductionConsoleExchangeBarSelect", inventory.Tables(0).TableName)
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(LastCall("p_obj_production_console_get_inventory_items")("xml"), "<cuttingPlanID>").Count)
    End Sub

    ''' <summary>
    ''' Builds one console process row with null quantity and phase lot ids, plus WIPBatch and
    ''' Display columns that the tests check are not passed through. A fresh set is built on every
    ''' call because stopping alters the set it is given.
    ''' </summary>
    Private Shared Function ConsoleProcesses() As DataSet
        Return Data(T("ProductionConsoleProcess", "ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,ProcessType,QuantityAtProcess,CuttingPlanID,ContractMarkPhaseLotID,MarkID,LotID,WIPBatch,OnHold,Display",
                      DBNull.Value, 12, 1, 3, 2, 1, 44, DBNull.Value, 7, 5, "W1", False, "x"))
    End Function

    <Fact>
    Public Sub PROD21_ConsoleStartsStopsCancelsAndMoves()
        Dim console As New ProductionConsole(User, Url)
        console.StartProcesses(ConsoleProcesses(), Employees(), 1, True, 2)
        ' Start sends ModificationType "0", DisplayInstances True as "1" and work order type 2.
        Assert.Equal({"0", "1", "2"}, {LastCall("p_obj_production_console_action_processes")("ModificationType"), LastCall("p_obj_production_console_action_processes")("DisplayInstances"), LastCall("p_obj_production_console_action_processes")("WorkOrderTypeID")})
        console.CancelProcesses(ConsoleProcesses(), Employees(), 1)
        ' Cancel uses the same action procedure with ModificationType "3".
        Assert.Equal("3", LastCall("p_obj_production_console_action_processes")("ModificationType"))
        Dim stopping As DataSet = ConsoleProcesses()
        ' Stop gets a set held in a variable so the test can inspect that set afterwards.
        console.StopProcesses(stopping, -1, 5, -1, -1, -1, -1, -1, -1, 3, True, 1, "", False, Employees(), 1, 2)
        Dim stopped = LastCall("p_obj_production_console_action_processes")
        ' Stop sends ModificationType "2", BatchProcess "1", LocationFacilityID "2" from the last
        ' argument, and MovedOn as null.
        Assert.Equal({"2", "1", "2", Nothing}, {stopped("ModificationType"), stopped("BatchProcess"), stopped("LocationFacilityID"), stopped("MovedOn")})
        Assert.DoesNotContain("Display", stopped("xml"))
        Assert.DoesNotContain("<Name>", stopped("Employees"))
        ' Stop removes the Display column from the caller's own set, not only from the XML.
        Assert.False(stopping.Tables(0).Columns.Contains("Display"))
        console.MoveProcesses(ConsoleProcesses(), ContractID:=5, MoveToQuantity:=1, MovedOn:="2026-12-15")
        Assert.Equal({"5", "1", "2026-12-15"}, {LastCall("p_obj_production_console_move_processes")("ContractID"), LastCall("p_obj_production_console_move_processes")("MoveToQuantity"), LastCall("p_obj_production_console_move_processes")("MovedOn")})
        ' The move XML leaves out WIPBatch, while the named ContractID, MoveToQuantity and MovedOn
        ' reach the procedure unchanged.
        Assert.DoesNotContain("WIPBatch", LastCall("p_obj_production_console_move_processes")("xml"))

        ' The scripted listing has Complete True and a WIPStatus column, but no WIPBatch column.
        Given("p_obj_production_console_getprocesses_tomove", T("Table", "NestingResultAllocationID,OffcutLength,OffcutWidth,OffcutArea,OffcutDXF", 1, 400.0, 0.0, 0.0, "d"),
              T("Table1", "NestingResultItemListingID,NestingResultAllocationID,ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,ContractMarkPhaseLotID,CuttingPlanID,WIPStatus,Complete",
                10, 1, DBNull.Value, 12, 1, 3, 7, 5, 2, DBNull.Value, 44, 2, True))
        Dim toMove As DataSet = console.GetProcessesToMoveWithOffcuts(ConsoleProcesses(), Employees(), 2)
        Dim line As DataRow = toMove.Tables("NestingResultItemListing").Rows(0)
        ' The result is expected to take WIPBatch W1 from the selected process and to reset
        ' Complete to False. The call also sends the selection as ProductionMoveProcess XML.
        Assert.Equal({"W1", "False"}, {line("WIPBatch").ToString(), line("Complete").ToString()})
        Assert.Contains("<ProductionMoveProcess>", LastCall("p_obj_production_console_getprocesses_tomove")("xml"))

        ' Marking the line complete and accepting changes gives the stop call a committed row with
        ' Complete True.
        line("Complete") = True
        toMove.AcceptChanges()
        console.StopProcessesWithOffcuts(toMove, -1, 5, -1, -1, -1, -1, -1, -1, -1, "", Employees(), 2)
        Dim offcutStop As String = LastCall("p_obj_production_console_action_processes")("xml")
        Assert.Contains("<OffcutLength>400</OffcutLength>", offcutStop)
        ' The stop XML carries offcut length 400 and Complete as true, and leaves out WIPStatus.
        Assert.Contains("<Complete>true</Complete>", offcutStop)
        Assert.DoesNotContain("WIPStatus", offcutStop)
        console.MoveProcessesWithOffcuts(toMove, ContractID:=5, FacilityID:=2)
        ' Moving with offcuts sends the offcut DXF text, and sends the FacilityID argument as
        ' LocationFacilityID "2".
        Assert.Contains("<OffcutDXF>d</OffcutDXF>", LastCall("p_obj_production_console_move_processes")("xml"))
        Assert.Equal("2", LastCall("p_obj_production_console_move_processes")("LocationFacilityID"))
    End Sub

    <Fact>
    Public Sub PROD22_WorkstationProcessSetup()
        ' Four numbered tables make up the workstation setup.
        Given("p_obj_essentials_processworkstation_getlist", Numbered(4))
        Dim setup As New Essentials.Production.ProcessWorkStation(User, Url)
        Dim processes As DataSet = setup.GetProcesses()
        ' The set is named EssentialsProcessWorkstations, and its tables are renamed
        ' ProductionTemplates, MarkItemProcesses, MarkProcesses and ProcessCAM, in order.
        Assert.Equal("EssentialsProcessWorkstations", processes.DataSetName)
        Assert.Equal({"ProductionTemplates", "MarkItemProcesses", "MarkProcesses", "ProcessCAM"}, Names(processes))
        setup.UpdateProcesses(Data(T("MarkProcesses", "ProcessID,WorkstationID", 5, 3)))
        ' The update sends the MarkProcesses rows as XML, with workstation 3 as an element.
        Assert.Contains("<WorkstationID>3</WorkstationID>", LastCall("p_obj_essentials_processworkstation_update")("xml"))
    End Sub

End Class
