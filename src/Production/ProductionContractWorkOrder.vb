Namespace Production
''' <summary>
''' Represents a Production Contract Work Order object
''' </summary>
Public Class ProductionContractWorkOrder
   Inherits VelveTra.Base.BaseBusinessObject

   ' ----------------------------------------------------------------------
   ' Constructor
   ' ----------------------------------------------------------------------
   Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      ' UserName and ConnectString, which every method below sends to the database, are members of
      ' the base class and are not set in this class.
      MyBase.New(tstrUserName, tstrConnectString) ' Call the base class sub
      ' These settings only configure the base class's generic operations. Only search and
      ' get-by-ID get procedure names here, so the un-issue, template and batch work below calls
      ' its procedures directly rather than through the Stored Proc properties.
      TableAlias1 = "ProductionContractWorkOrder"
      TableAlias2 = "ProductionContractWorkOrder_Meta"
      TableAlias3 = ""
      TableAlias4 = ""
      TableAliasSearch = "ProductionContractWorkOrder"
      StoredProcInsert = ""
      StoredProcUpdate = ""
      StoredProcDelete = ""
      StoredProcSearch = "p_obj_production_contract_work_order_search"
      StoredProcGetByID = "p_obj_production_contract_work_order_getbyid"
      StoredProcExport = ""
      StoredProcImport = ""
      StoredProcDeleteByID = ""
   End Sub

   ''' <summary>
   ''' Uses the same mark-items procedure as GetIssuedMarkItems and GetMarkItemCount. The three
   ''' differ only in the flag parameter and the names given to the result.
   ''' </summary>
   Public Function GetNotIssuedMarkItems(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_mark_items", ConnectString, True)

      '' Add Parameters to retrieve the mark Items
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      ' Passing 0 asks for rows not yet issued. GetIssuedMarkItems passes 1 to the same parameter.
      objDBO.Add("@Issued", 0)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      ' Renaming assumes the procedure returns at least one result table. With none, Tables(0)
      ' throws IndexOutOfRangeException before anything is returned.
      objReturnData.DataSetName = "UnIssuedMarkItems"
      objReturnData.Tables(0).TableName = "UnIssuedMarkItems"

      Return objReturnData
   End Function

   Public Function GetIssuedMarkItems(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_mark_items", ConnectString, True)

      '' Add Parameters to retrieve the mark Items
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      objDBO.Add("@Issued", 1)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      objReturnData.DataSetName = "IssuedMarkItems"
      objReturnData.Tables(0).TableName = "IssuedMarkItems"

      Return objReturnData
   End Function

   Public Function GetMarkItemCount(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_mark_items", ConnectString, True)

      '' Add Parameters to retrieve the mark Items
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      ' Only the first returned table is renamed. Any further tables keep their default names.
      objDBO.Add("@CountOnly", 1)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      objReturnData.DataSetName = "MarkItemCount"
      objReturnData.Tables(0).TableName = "MarkItemCount"

      Return objReturnData
   End Function

   ''' <summary>
   ''' Same pattern as GetMarkItemCount, but against the marks procedure rather than the mark-items
   ''' one.
   ''' </summary>
   Public Function GetMarkCount(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_marks", ConnectString, True)

      '' Add Parameters to retrieve the marks
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      objDBO.Add("@CountOnly", 1)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      objReturnData.DataSetName = "MarkCount"
      objReturnData.Tables(0).TableName = "MarkCount"

      Return objReturnData
   End Function

   Public Function GetNotIssuedMarks(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_marks", ConnectString, True)

      '' Add Parameters to retrieve the marks
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      objDBO.Add("@Issued", 0)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      ' The table is named UnIssuedMarks, so callers must index it by that name and not by the
      ' DataSet name.
      objReturnData.DataSetName = "UnIssuedMark"
      objReturnData.Tables(0).TableName = "UnIssuedMarks"

      Return objReturnData
   End Function

   ''' <summary>
   ''' Issued counterpart sharing the marks procedure with GetNotIssuedMarks and GetMarkCount.
   ''' </summary>
   Public Function GetIssuedMarks(ByVal pintContractListingID As Integer) As DataSet
      Dim objDBO As VelveTra.Support.Database = Nothing
      Dim objReturnData As DataSet = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_get_marks", ConnectString, True)

      '' Add Parameters to retrieve the marks
      objDBO.Add("@username", UserName)
      objDBO.Add("@id", pintContractListingID)
      objDBO.Add("@Issued", 1)

      ' Execute SP
      objReturnData = CType(objDBO.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      objReturnData.DataSetName = "IssuedMarks"
      objReturnData.Tables(0).TableName = "IssuedMarks"

      Return objReturnData
   End Function

   ''' <summary>
   ''' Calls the same delete-by-id procedure as UnIssueMarkItems. This overload identifies the
   ''' target by work order, contract mark phase lot and lot. The scalar the procedure returns is
   ''' ignored.
   ''' </summary>
   Public Sub UnIssueMarks(ByVal pintProductionWorkOrderID As Integer, ByVal pintContractMarkPhaseLotID As Integer, ByVal pintLotID As Integer)
      Dim objDBO As VelveTra.Support.Database = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", ConnectString, True)

      '' Add Parameters to un-issue the marks
      objDBO.Add("@username", UserName)
      ' Parameters are sent as given, with no check for zero or negative IDs on this side.
      objDBO.Add("@WorkOrderID", pintProductionWorkOrderID)
      objDBO.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
      objDBO.Add("@LotID", pintLotID)

      ' Execute SP
      objDBO.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Item-level variant of UnIssueMarks. It sends a mark phase lot item ID and a cutting plan
   ''' value in place of the lot IDs, so the procedure sees a different parameter set.
   ''' </summary>
   Public Sub UnIssueMarkItems(ByVal pintProductionWorkOrderID As Integer, ByVal pintContractMarkPhaseLotItemID As Integer, ByVal pintCuttingPlan As Integer)
      Dim objDBO As VelveTra.Support.Database = Nothing

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", ConnectString, True)

      '' Add Parameters to un-issue the mark Items
      objDBO.Add("@username", UserName)
      objDBO.Add("@WorkOrderID", pintProductionWorkOrderID)
      objDBO.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
      objDBO.Add("@CuttingPlan", pintCuttingPlan)

      ' Execute SP
      objDBO.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Builds a reduced copy of the nesting result DataSet that holds only the
   ''' NestingResultItemListing rows flagged Uncut, keeping only their ID column. It then sends that
   ''' copy as XML so the procedure gets just the list of IDs to un-issue.
   ''' </summary>
   Public Sub UnIssueMarkItems_By_NRIL(ByVal NestingResultItemListing As DataSet)

      ' Strip out all tables except nesting result item listing
      Dim CleansedNestingResultItemListing As DataSet = NestingResultItemListing.Clone
      ' The ItemSource relation must be removed before its tables. DataTableCollection.Remove
      ' throws when the table still takes part in a relation.
      CleansedNestingResultItemListing.Relations.Remove("ItemSource")
      CleansedNestingResultItemListing.Tables.Remove("NestingResultAllocation")
      CleansedNestingResultItemListing.Tables.Remove("NestingResult")

      Dim DataRowNRIL As DataRow
      Dim objColumn As DataColumn
      ' The filter expression keeps only rows whose Uncut column is True. ImportRow copies each
      ' row's values and row state into the cloned table. If no row matches, the copy stays empty.
      For Each DataRowNRIL In NestingResultItemListing.Tables("NestingResultItemListing").Select("Uncut=True")
         CleansedNestingResultItemListing.Tables("NestingResultItemListing").ImportRow(DataRowNRIL)
      Next

      ' The loop walks the source table's columns, not the copy's, so removing columns from the
      ' copy does not change the collection being enumerated. Columns are dropped after the rows
      ' are imported, leaving only NestingResultItemListingID.
      For Each objColumn In NestingResultItemListing.Tables("NestingResultItemListing").Columns
         If Not objColumn.ColumnName = "NestingResultItemListingID" Then
            CleansedNestingResultItemListing.Tables("NestingResultItemListing").Columns.Remove(objColumn.ColumnName)
         End If
      Next

      Dim objDBO As VelveTra.Support.Database

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_contract_deleteby_NRIL", ConnectString, True)

      ' Add Parameters to un-issue the mark Items
      objDBO.Add("@username", UserName)
      ' GetXml serialises what is left. For example, two Uncut rows with IDs 5 and 9 give two
      ' NestingResultItemListing elements, each holding one NestingResultItemListingID. With no
      ' Uncut rows, only the root element is sent.
      objDBO.Add("@NestingResultItemListing", CleansedNestingResultItemListing.GetXml())

      ' Execute SP
      objDBO.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Same reduce-and-send pattern as UnIssueMarkItems_By_NRIL. Here it keeps
   ''' ProductionWorkOrderContract rows whose UnIssue flag is True and only their
   ''' ProductionWorkOrderContractID.
   ''' </summary>
   Public Sub UnIssue_By_PWOC(ByVal ProductionWorkOrderContract As DataSet)

      ' Strip out all tables except production work order contract
      Dim CleansedProductionWorkOrderContract As DataSet = ProductionWorkOrderContract.Clone
      ' The relation is removed first for the same reason as above, then the four other tables. A
      ' missing relation or table name would make these calls throw.
      CleansedProductionWorkOrderContract.Relations.Remove("ItemSource")
      CleansedProductionWorkOrderContract.Tables.Remove("ContractDetailedCADListing")
      CleansedProductionWorkOrderContract.Tables.Remove("RecordTypeCounts")
      CleansedProductionWorkOrderContract.Tables.Remove("NestedMarkItems")
      CleansedProductionWorkOrderContract.Tables.Remove("ProductionWorkOrder")

      Dim DataRowPWOC As DataRow
      Dim objColumn As DataColumn
      ' Only rows flagged UnIssue=True reach the copy. The other rows in the caller's DataSet are
      ' left untouched, since only the clone is changed.
      For Each DataRowPWOC In ProductionWorkOrderContract.Tables("ProductionWorkOrderContract").Select("UnIssue=True")
         CleansedProductionWorkOrderContract.Tables("ProductionWorkOrderContract").ImportRow(DataRowPWOC)
      Next

      ' The source columns are iterated, so the copy's column collection can be changed inside the
      ' loop.
      For Each objColumn In ProductionWorkOrderContract.Tables("ProductionWorkOrderContract").Columns
         If Not objColumn.ColumnName = "ProductionWorkOrderContractID" Then
            CleansedProductionWorkOrderContract.Tables("ProductionWorkOrderContract").Columns.Remove(objColumn.ColumnName)
         End If
      Next

      Dim objDBO As VelveTra.Support.Database

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_contract_deleteby_PWOC", ConnectString, True)

      ' Add Parameters to un-issue the work order contracts
      objDBO.Add("@username", UserName)
      ' The XML holds one ProductionWorkOrderContract element per flagged row, each with only its
      ' ID.
      objDBO.Add("@ProductionWorkOrderContract", CleansedProductionWorkOrderContract.GetXml())

      ' Execute SP
      objDBO.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Single-ID overload of UnIssue_By_PWOC. It uses a different delete-by-id procedure and sends
   ''' no XML.
   ''' </summary>
   Public Sub UnIssue_By_PWOC(ByVal ProductionWorkOrderContractID As Integer, ByVal DeleteWorkOrder As Boolean)
      Dim objDBO As VelveTra.Support.Database

      ' Load database Object
      objDBO = New VelveTra.Support.Database("p_obj_production_contract_work_order_contract_deletebyid", ConnectString, True)

      ' Add Parameters to un-issue the work order contract
      objDBO.Add("@username", UserName)
      objDBO.Add("@WorkOrderContractID", ProductionWorkOrderContractID)
      ' The Boolean is passed straight to the procedure. What happens to the parent work order is
      ' decided there, not in this class.
      objDBO.Add("@DeleteWorkOrder", DeleteWorkOrder)

      ' Execute SP
      objDBO.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   Public Sub RemoveTempWizardRecords(ByVal pstrSessionGuid As String)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_delete", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@SessionGUID", pstrSessionGuid)

      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Adds one mark to the session's template through the template create procedure.
   ''' CreateProductionWorkOrderTemplateMarkItem calls the same procedure with item parameters
   ''' instead.
   ''' </summary>
   Public Sub CreateProductionWorkOrderTemplateMark(ByVal pstrSessionGuid As String, ByVal pFacilityID As Integer, ByVal pintMarkID As Integer, ByVal pintQuantity As Integer, ByVal ContractMarkPhaseLotID As Integer, ByVal LotID As Integer, ByVal IsAssemblyMark As Boolean, ByVal pintLicenceMode As Short, Optional ByVal pintWorkshopID As Integer = -1)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_create", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@GUID", pstrSessionGuid)
      objDB.Add("@MarkID", pintMarkID)
      objDB.Add("@Quantity", pintQuantity)
      objDB.Add("@ContractMarkPhaseLotID", ContractMarkPhaseLotID)
      objDB.Add("@LotID", LotID)
      objDB.Add("@IsAssemblyMark", IsAssemblyMark)
      ' The licence mode Short is widened to Integer and sent under the name @MISVersion.
      objDB.Add("@MISVersion", CInt(pintLicenceMode))
      ' The workshop defaults to -1 when the caller omits it, and that value is sent as is.
      objDB.Add("@WorkshopID", pintWorkshopID)
      objDB.Add("@FacilityID", pFacilityID)

      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   Public Function GetProductionWorkOrderTemplateMarks(ByVal pstrSessionGuid As String, ByVal pintOptimizationMode As Byte) As DataSet
      Dim objDB As VelveTra.Support.Database
      Dim objData As DataSet

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_get", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@SessionGUID", pstrSessionGuid)
      objDB.Add("@RecordTypeID", 2)
      ' The Byte optimisation mode is widened to Integer before being added.
      objDB.Add("@OptimizationMode", CInt(pintOptimizationMode))

      objData = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
      objData.DataSetName = "ProductionWorkOrders"
      ' The four renames depend on the procedure returning at least four result sets in this
      ' order. Fewer tables make the Tables index throw.
      objData.Tables(0).TableName = "ProductionWorkOrder" 'Needed for WizardWO Processing
      objData.Tables(1).TableName = "ProductionWorkOrderTemplate" 'Needed for WizardWO Processing
      objData.Tables(2).TableName = "ProductionWorkOrderTemplateProcess" 'Needed for WizardWO Processing
      objData.Tables(3).TableName = "TypeCounts"  ' Needed for Wizard Breadcrumb control

      Return objData
   End Function

   ''' <summary>
   ''' Serialises the whole caller DataSet, every table included, and hands it to the batch insert
   ''' procedure with record type 2. The DataSet is passed ByRef but is not reassigned or modified
   ''' here.
   ''' </summary>
   Public Sub CreateProductionWorkOrdersMark(ByRef pobjDS As DataSet, Optional ByVal pFacilityID As Integer = -1)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@XML", pobjDS.GetXml)
      objDB.Add("@RecordTypeID", 2)

      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Adds one contract item to the session's template through the shared template create
   ''' procedure. Unlike the mark variant, it sends no quantity, lot or assembly flag.
   ''' </summary>
   Public Sub CreateProductionWorkOrderTemplateMarkItem(ByVal pstrSessionGuid As String, ByVal pFacilityID As Integer, ByVal pintContractItemID As Integer, ByVal pintContractMarkPhaseLotItemID As Integer, ByVal pLinkID As Integer, ByVal pintLicenceMode As Short, Optional ByVal pblnUseCam As Boolean = False, Optional pintWorkshopID As Integer = -1)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_create", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@GUID", pstrSessionGuid)
      objDB.Add("@ContractItemID", pintContractItemID)
      objDB.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
      objDB.Add("@LinkID", pLinkID)
      ' UseCAM defaults to False when not supplied.
      objDB.Add("@UseCAM", pblnUseCam)
      objDB.Add("@MISVersion", CInt(pintLicenceMode))
      objDB.Add("@WorkshopID", pintWorkshopID)
      objDB.Add("@FacilityID", pFacilityID)

      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   Public Function GetProductionWorkOrderTemplateMarkItems(ByVal pstrSessionGuid As String, ByVal pintOptimizationMode As Byte) As DataSet
      Dim objDB As VelveTra.Support.Database
      Dim objData As DataSet

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_get", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@SessionGUID", pstrSessionGuid)
      objDB.Add("@RecordTypeID", 1)
      objDB.Add("@OptimizationMode", CInt(pintOptimizationMode))

      objData = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
      objData.DataSetName = "ProductionWorkOrders"
      objData.Tables(0).TableName = "ProductionWorkOrder"  'Needed for WizardWO Processing
      objData.Tables(1).TableName = "ProductionWorkOrderTemplate"  'Needed for WizardWO Processing
      objData.Tables(2).TableName = "ProductionWorkOrderTemplateProcess"  'Needed for WizardWO Processing
      objData.Tables(3).TableName = "TypeCounts"  ' Needed for Wizard Breadcrumb control

      Return objData
   End Function

   Public Sub CreateProductionWorkOrdersItem(ByRef pobjDS As DataSet, Optional ByVal pFacilityID As Integer = -1)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@XML", pobjDS.GetXml)
      objDB.Add("@RecordTypeID", 1)


      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Same parameters as CreateProductionWorkOrdersItem, but sent to the batch insert set procedure
   ''' instead.
   ''' </summary>
   Public Sub CreateProductionWorkOrdersItemVM(ByRef pobjDS As DataSet, Optional ByVal pFacilityID As Integer = -1)
      Dim objDB As VelveTra.Support.Database

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert_set", ConnectString, True)

      objDB.Add("@username", UserName)
      objDB.Add("@XML", pobjDS.GetXml)
      objDB.Add("@RecordTypeID", 1)

      objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
   End Sub

   ''' <summary>
   ''' Runs the template rule check for one work order. It names the three returned tables and links
   ''' template rules to their workstation rules.
   ''' </summary>
   Public Function TestTemplateRules(pProductionWorkOrderID As Integer, ByVal pintLicenceMode As Short, ByVal pintWorkshopID As Integer) As DataSet
      Dim objDB As VelveTra.Support.Database
      Dim pDS As DataSet

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_checkrules", ConnectString, True)
      objDB.Add("@username", UserName)
      objDB.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
      objDB.Add("@MISVersion", CInt(pintLicenceMode))
      objDB.Add("@WorkshopID", pintWorkshopID)
      pDS = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      pDS.Tables(0).TableName = "CamProcesses"
      pDS.Tables(1).TableName = "TemplateRules"
      pDS.Tables(2).TableName = "WorkStationRules"

      ' Set up Table Relation
      pDS.Relations.Add("TemplateWorkStations", pDS.Tables(1).Columns("ProductionWorkOrderTemplateID"), pDS.Tables(2).Columns("ProductionWorkOrderTemplateID"))

      Return pDS
   End Function

   ''' <summary>
   ''' Returns the procedure's result sets with their default table names, since nothing is renamed
   ''' here.
   ''' </summary>
   Public Function TestTemplateRulesShowRules(pProductionWorkOrderTemplateID As Integer) As DataSet
      Dim objDB As VelveTra.Support.Database
      Dim pDS As DataSet

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_template_checkrules_showvalues", ConnectString, True)
      objDB.Add("@username", UserName)
      objDB.Add("@ProductionWorkOrderTemplateID", pProductionWorkOrderTemplateID)
      pDS = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      Return pDS
   End Function
   Public Function TestWorkstationRulesShowRulesByVal(pProductionWorkOrderTemplateID As Integer, pProcessID As Integer, pWorkstationID As Integer, pRuleID As Integer) As DataSet
      Dim objDB As VelveTra.Support.Database
      Dim pDS As DataSet

      objDB = New VelveTra.Support.Database("p_obj_productionworkorder_workstation_checkrules_showvalues", ConnectString, True)
      objDB.Add("@username", UserName)
      objDB.Add("@ProductionWorkOrderTemplateID", pProductionWorkOrderTemplateID)
      objDB.Add("@ProcessID", pProcessID)
      objDB.Add("@WorkstationID", pWorkstationID)
      objDB.Add("@FailedRuleID", pRuleID)
      pDS = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      Return pDS
   End Function
   ''' <summary>
   ''' Sends the caller's whole DataSet as XML and expects three result sets back, renamed in order
   ''' to Stages, Processes and Workstations.
   ''' </summary>
   Public Function GetProductionWorkLoadingGraphData(ByVal pDSDataSet As DataSet) As DataSet

      Dim objDB As VelveTra.Support.Database
      Dim pDS As DataSet

      objDB = New VelveTra.Support.Database("p_obj_production_get_workloaded_data", ConnectString, True)
      objDB.Add("@username", UserName)
      objDB.Add("@xml", pDSDataSet.GetXml)

      pDS = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      ' Fewer than three returned tables make these renames throw.
      pDS.Tables(0).TableName = "Stages"
      pDS.Tables(1).TableName = "Processes"
      pDS.Tables(2).TableName = "Workstations"
      Return pDS
   End Function

   ''' <summary>
   ''' Same shape as GetProductionWorkLoadingGraphData but on the wizard graph procedure. It also
   ''' sends the Byte record type widened to Integer.
   ''' </summary>
   Public Function GetWorkOrderWizardGraphData(ByVal pDSDataSet As DataSet, ByVal pintRecordType As Byte) As DataSet

      Dim objDB As VelveTra.Support.Database
      Dim pDS As DataSet

      objDB = New VelveTra.Support.Database("p_obj_production_get_work_order_wizard_graph_data", ConnectString, True)
      objDB.Add("@username", UserName)
      objDB.Add("@RecordType", CInt(pintRecordType))
      objDB.Add("@xml", pDSDataSet.GetXml)

      pDS = CType(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

      ' Uses the same three table names as the work-loading graph, so code reading either result
      ' can index the tables the same way.
      pDS.Tables(0).TableName = "Stages"
      pDS.Tables(1).TableName = "Processes"
      pDS.Tables(2).TableName = "Workstations"
      Return pDS
   End Function


End Class
End Namespace
