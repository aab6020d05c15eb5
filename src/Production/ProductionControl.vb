' Wraps the production control stored procedures behind one business object whose only shared
' state is the user name and connection string held by the base class. Each method builds a
' Database command for one procedure, adds the user name first, then adds its parameters. Read
' methods rename the returned tables by position so callers can refer to them by name.
' Move-related calls serialize a caller's DataSet to XML and hand it to the database. The offcut
' path runs in order: GetProcessesToMoveWithOffcuts returns related allocation and item tables,
' and MoveProcessesWithOffcuts expects a DataSet of that shape with the relation still present.
Imports VelveTra.Support
Imports VelveTra.Support.Database


Namespace Production


    ''' <summary>
    ''' Business object for the production control screens; besides the base-class search, every
    ''' call goes straight to a named stored procedure with no caching between calls.
    ''' </summary>
    Public Class ProductionControl
        Inherits Base.BaseBusinessObject


        ''' <summary>
        ''' Only the search and get-by-id procedure names are set here, so MyBase.Search used by
        ''' SearchProductionProcessMoveHistory runs the move history search procedure; the insert,
        ''' update and delete names stay empty strings.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            MyBase.TableAlias1 = "ProductionControl"
            MyBase.TableAlias2 = ""
            MyBase.TableAlias3 = ""
            MyBase.TableAlias4 = ""
            MyBase.TableAlias5 = ""
            MyBase.TableAlias6 = ""

            MyBase.TableAliasSearch = ""

            MyBase.StoredProcInsert = ""
            MyBase.StoredProcUpdate = ""
            MyBase.StoredProcDelete = ""
            MyBase.StoredProcSearch = "p_obj_production_control_move_history_search"
            MyBase.StoredProcGetByID = "p_obj_production_control_getbyid"

        End Sub

        ''' <summary>
        ''' Every ID filter defaults to -1 and is passed through unchanged, while FilterBy defaults
        ''' to 0 and Status to 1. The procedure alone decides how those values narrow the list.
        ''' </summary>
        Public Function GetProcesses(Optional ByVal FilterBy As Integer = 0, Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal WorkOrderID As Integer = -1, Optional ByVal ItemID As Integer = -1, Optional ByVal Status As Integer = 1, Optional ByVal ProductionStageID As Integer = -1, Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal ItemLocationID As Integer = -1, Optional ByVal DiplayClosedWorkOrders As Boolean = False, Optional ByVal DiplayAllProcesses As Boolean = False, Optional ByVal DisplayAllStagesAndProcesses As Boolean = False) As DataSet
            ' Retrieves data required to display the Production Control List via GUI
            Dim objDB As New Database("p_obj_production_control_getprocesses", MyBase.ConnectString, True)
            Dim dsData As DataSet
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@FilterBy", FilterBy)
            objDB.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDB.Add("@ContractID", ContractID)
            objDB.Add("@PhaseID", PhaseID)
            objDB.Add("@LotID", LotID)
            objDB.Add("@MarkID", MarkID)
            objDB.Add("@ContractItemID", ContractItemID)
            objDB.Add("@WorkOrderID", WorkOrderID)
            objDB.Add("@ItemID", ItemID)
            objDB.Add("@Status", Status)
            objDB.Add("@ProductionStageID", ProductionStageID)
            objDB.Add("@ProductionProcessID", ProductionProcessID)
            objDB.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDB.Add("@ItemLocationID ", ItemLocationID)
            ' VB converts True to -1 with CInt, so Math.Abs turns True into 1 and False into 0,
            ' giving the procedure a 0/1 flag; the same conversion is used for each Boolean below.
            objDB.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))
            objDB.Add("@DiplayAllProcesses ", Math.Abs(CInt(DiplayAllProcesses)))
            objDB.Add("@DisplayAllStagesAndProcess", Math.Abs(CInt(DisplayAllStagesAndProcesses)))

            dsData = objDB.Execute(ResultType.DataSet, False, True)

            ' Tables are named by position, so the procedure must return at least three result
            ' sets in this order or the index lookup throws. Callers then read the process, stage
            ' and totals tables by these names.
            dsData.Tables(0).TableName = "ProductionControlProcess"
            dsData.Tables(1).TableName = "ProductionControlStages"
            dsData.Tables(2).TableName = "ProcessTotals"

            Return dsData

        End Function


        ''' <summary>
        ''' A variant of GetProcesses without the FilterBy, WorkOrderID and Status filters. It adds
        ''' DisplayInstances, a row cap that defaults to 1000, and a facility filter. It names the
        ''' returned tables exactly as GetProcesses does, so screens can bind to either result.
        ''' </summary>
        Public Function GetProcesses1(Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal ItemID As Integer = -1, Optional ByVal ProductionStageID As Integer = -1, Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal ItemLocationID As Integer = -1, Optional ByVal DiplayClosedWorkOrders As Boolean = False, Optional ByVal DiplayAllProcesses As Boolean = False, Optional ByVal DisplayAllStagesAndProcesses As Boolean = False, Optional ByVal DisplayInstances As Boolean = False, Optional ByVal MaximumRows As Integer = 1000, Optional ByVal LocationFacility As Integer = -1) As DataSet
            ' Retrieves data required to display the Production Control List via GUI
            Dim objDB As New Database("p_obj_production_control_getprocesses1", MyBase.ConnectString, True)
            Dim dsData As DataSet
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDB.Add("@ContractID", ContractID)
            objDB.Add("@PhaseID", PhaseID)
            objDB.Add("@LotID", LotID)
            objDB.Add("@MarkID", MarkID)
            objDB.Add("@ContractItemID", ContractItemID)
            objDB.Add("@ItemID", ItemID)
            objDB.Add("@ProductionStageID", ProductionStageID)
            objDB.Add("@ProductionProcessID", ProductionProcessID)
            objDB.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDB.Add("@ItemLocationID", ItemLocationID)
            objDB.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))
            objDB.Add("@DiplayAllProcesses", Math.Abs(CInt(DiplayAllProcesses)))
            objDB.Add("@DisplayAllStagesAndProcess", Math.Abs(CInt(DisplayAllStagesAndProcesses)))
            objDB.Add("@DisplayInstances", Math.Abs(CInt(DisplayInstances)))
            objDB.Add("@MaximumRows", MaximumRows)
            objDB.Add("@LocationFacility", LocationFacility)
            dsData = objDB.Execute(ResultType.DataSet, False, True)

            dsData.Tables(0).TableName = "ProductionControlProcess"
            dsData.Tables(1).TableName = "ProductionControlStages"
            dsData.Tables(2).TableName = "ProcessTotals"

            Return dsData

        End Function

        ''' <summary>
        ''' Sends the caller's whole DataSet as XML, since GetXml serializes every table in it, and
        ''' returns six tables describing what a move would affect. This lets callers inspect a move
        ''' before ProcessesMove commits it.
        ''' </summary>
        Public Function GetProcessesToMove(ByVal objDS As DataSet, Optional ByVal blnMoveForward As Boolean = True) As DataSet


            Dim objDB As New Database("p_obj_production_control_getprocesses_tomove", MyBase.ConnectString, True)
            Dim dsData As DataSet

            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@XML", objDS.GetXml)

            ' Direction is sent as 1 for forward and 0 for backward, the same encoding used by
            ' ProcessesMove and GetProcessesToMoveProcesses.
            If blnMoveForward Then
                objDB.Add("@MoveForwards", 1)
            Else
                objDB.Add("@MoveForwards", 0)
            End If

            dsData = objDB.Execute(ResultType.DataSet, False, True)

            dsData.Tables(0).TableName = "ProductionControlProcess"
            dsData.Tables(1).TableName = "ItemLocation"
            dsData.Tables(2).TableName = "ItemInventoryTransaction"
            dsData.Tables(3).TableName = "ProductionWorkStation"
            dsData.Tables(4).TableName = "ProductionWorkOrderProcesses"
            dsData.Tables(5).TableName = "ProductionProcessSequence"

            Return dsData

        End Function

        ''' <summary>
        ''' Commits a move for the processes in the XML of objDS. Direction and completion are sent
        ''' as 0/1 flags, and DeleteHistory is passed as a Boolean without conversion. The returned
        ''' DataSet is handed back with the tables' default names.
        ''' </summary>
        Public Function ProcessesMove(ByVal objDS As DataSet, Optional ByVal blnMoveForward As Boolean = True, Optional ByVal blnComplete As Boolean = False, Optional ByVal MoveSource As Integer = 1, Optional ByVal EmployeeID As Integer = 0, Optional ByVal MovedOn As String = "", Optional ByVal DeleteHistory As Boolean = False) As DataSet

            Dim objDB As New Database("p_obj_production_control_processes_move", MyBase.ConnectString, True)
            Dim dsData As DataSet

            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@XML", objDS.GetXml)


            If blnMoveForward Then
                objDB.Add("@MoveForwards", 1)
            Else
                objDB.Add("@MoveForwards", 0)
            End If
            If blnComplete Then
                objDB.Add("@Complete", 1)
            Else
                objDB.Add("@Complete", 0)
            End If
            objDB.Add("@MoveSource", MoveSource)
            objDB.Add("@EmployeeID", EmployeeID)
            ' The MovedOn parameter is only added when a non-empty string is given, so an empty
            ' value leaves the procedure to use its own default for the move time.
            If Not MovedOn = "" Then
                objDB.Add("@MovedOn", MovedOn)
            End If
            objDB.Add("@DeleteHistory", DeleteHistory)
            dsData = objDB.Execute(ResultType.DataSet, False, True)

            Return dsData

        End Function

        ''' <summary>
        ''' Same direction flag as the other move calls, but the processes are identified by a
        ''' single work order process ID instead of an XML DataSet.
        ''' </summary>
        Public Function GetProcessesToMoveProcesses(ByVal intProductionWorkOrderProcessID As Integer, Optional ByVal blnMoveForward As Boolean = True) As DataSet


            Dim objDB As New Database("p_obj_production_control_processes_move_get_processes", MyBase.ConnectString, True)
            Dim dsData As DataSet

            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@id", intProductionWorkOrderProcessID)
            If blnMoveForward Then
                objDB.Add("@MoveForwards", 1)
            Else
                objDB.Add("@MoveForwards", 0)
            End If

            dsData = objDB.Execute(ResultType.DataSet, False, True)

            Return dsData

        End Function

        ''' <summary>
        ''' The parameter array must match the order the base Search expects for the move history
        ''' search procedure set in the constructor.
        ''' </summary>
        Public Function SearchProductionProcessMoveHistory(ByVal tarrParameters() As Object) As DataSet
            Return MyBase.Search(tarrParameters)
        End Function

        Public Function ProductionControlProcessSendCAMDetails(ByVal objDSProductionControl As DataSet) As DataSet
            Dim objDB As Database
            Dim objParentColumns() As DataColumn
            Dim objDSReturn As DataSet
            Dim objDRAlternateWorkstation As DataRow
            Dim objDRWorkstation As DataRow


            ' ClientPath is the directory of the running assembly, found at run time, so the
            ' procedure receives the location the code is executing from.
            objDB = New Database("p_obj_production_control_processes_send_cam_details", MyBase.ConnectString, True)
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@xml", objDSProductionControl.GetXml)
            objDB.Add("@ClientPath", System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location))

            objDSReturn = objDB.Execute(ResultType.DataSet, False, True)


            ' The first two result sets become the workstation and alternate workstation tables. A
            ' Byte TableType column is added to each and filled with 1 for workstation rows and 2
            ' for alternate rows, so each row carries a marker of its source table.
            objDSReturn.Tables(0).TableName = "Workstations"
            objDSReturn.Tables(1).TableName = "AlternateWorkstations"
            objDSReturn.Tables("Workstations").Columns.Add("TableType", GetType(System.Byte))
            objDSReturn.Tables("AlternateWorkstations").Columns.Add("TableType", GetType(System.Byte))

            For Each objDRWorkstation In objDSReturn.Tables("Workstations").Rows
                objDRWorkstation("TableType") = 1
            Next
            For Each objDRAlternateWorkstation In objDSReturn.Tables("AlternateWorkstations").Rows
                objDRAlternateWorkstation("TableType") = 2
            Next

            ' OutputID becomes the workstation key. Setting the primary key throws if OutputID
            ' values in the workstation table are duplicated or null.
            ReDim objParentColumns(1)
            objParentColumns(0) = objDSReturn.Tables("Workstations").Columns("OutputID")

            objDSReturn.Tables("Workstations").PrimaryKey = objParentColumns
            ' The relation links alternates to their workstation by OutputID. Passing False means
            ' no foreign key constraint is created, so an alternate whose OutputID has no matching
            ' workstation is still accepted.
            objDSReturn.Relations.Add("AlternateWorkstations", objDSReturn.Tables(0).Columns("OutputID"), objDSReturn.Tables(1).Columns("OutputID"), False)

            Return objDSReturn

        End Function

        Public Sub ClearSessionCAM(ByVal pstrSessionGUID As String)

            ' Sends the session GUID to the session-clearing procedure; the value returned by
            ' Execute is not used.
            Dim objDB As Database = New Database("p_obj_production_control_processes_cleare_session_cam", MyBase.ConnectString, True)
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@SessionGUID", pstrSessionGUID)
            Dim DSReturn As DataSet = objDB.Execute(ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Sends the given records as XML and names the two returned tables InventoryItem and
        ''' MarkItem by position, so the procedure must return at least two result sets.
        ''' </summary>
        Public Function ProductionControlGetDSTVPlusData(ByVal dsDSTVPlusRecords As DataSet) As DataSet
            Dim objDB As Database
            Dim objDS As DataSet


            objDB = New Database("p_obj_production_control_processes_get_nested_bar_data", MyBase.ConnectString, True)

            objDB.Add("@username", MyBase.UserName)

            objDB.Add("@xml", dsDSTVPlusRecords.GetXml)

            objDS = objDB.Execute(ResultType.DataSet, False, True)

            objDS.Tables(0).TableName = "InventoryItem"
            objDS.Tables(1).TableName = "MarkItem"
            Return objDS
        End Function

        ''' <summary>
        ''' Current defaults to 0 and the ID filters default to -1. Both are passed through
        ''' unchanged, and the closed-work-order flag uses the same 0/1 Abs conversion as
        ''' GetProcesses.
        ''' </summary>
        Public Function GetProductionWorkLoadedData(Optional ByVal Current As Integer = 0, Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal ItemID As Integer = -1, Optional ByVal ItemLocationID As Integer = -1, Optional ByVal DiplayClosedWorkOrders As Boolean = False) As DataSet
            ' Retrieves data required to display the Production Work Loaded List via GUI
            Dim objDB As New Database("p_obj_production_get_workloaded_data", MyBase.ConnectString, True)
            Dim dsData As DataSet
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@Current ", Current)
            objDB.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDB.Add("@ContractID", ContractID)
            objDB.Add("@PhaseID", PhaseID)
            objDB.Add("@LotID", LotID)
            objDB.Add("@MarkID", MarkID)
            objDB.Add("@ContractItemID", ContractItemID)
            objDB.Add("@ItemID", ItemID)
            objDB.Add("@ItemLocationID ", ItemLocationID)
            objDB.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))

            dsData = objDB.Execute(ResultType.DataSet, False, True)

            ' The three result sets are taken as stages, processes and workstations, in that
            ' order.
            dsData.Tables(0).TableName = "Stages"
            dsData.Tables(1).TableName = "Processes"
            dsData.Tables(2).TableName = "Workstations"

            Return dsData

        End Function

        ''' <summary>
        ''' Applies a batch change to the work order processes in the XML. The Byte option is
        ''' widened with CInt before being sent, and the procedure's result is discarded, so callers
        ''' get no feedback beyond an exception.
        ''' </summary>
        Public Sub ProductionControlBatchUpdate(ByVal dsWorkOrderProcess As DataSet, ByVal pintProductionProcessID As Integer, ByVal pintAfterProductionProcessID As Integer, ByVal pintBatchOption As Byte)
            'Update the batch process update
            Dim objDB As Database

            objDB = New Database("p_obj_production_control_batch_update", MyBase.ConnectString, True)

            objDB.Add("@username", MyBase.UserName)

            objDB.Add("@xml", dsWorkOrderProcess.GetXml)

            objDB.Add("@ProductionProcessID", pintProductionProcessID)

            objDB.Add("@AfterProductionProcessID", pintAfterProductionProcessID)

            objDB.Add("@BatchOption", CInt(pintBatchOption))

            Dim objDS As DataSet = objDB.Execute(ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Passes the XML of the given DataSet to the CAM XML procedure and returns its result
        ''' without renaming any tables.
        ''' </summary>
        Public Function GetCAMXML(ByVal ContractMarkPhaseLotItems As DataSet) As DataSet

            Dim objDB As New Database("p_obj_ContractItemCAM_getXML", MyBase.ConnectString, True)
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@XML", ContractMarkPhaseLotItems.GetXml)
            Dim dsData As DataSet = objDB.Execute(ResultType.DataSet, False, True)
            Return dsData


        End Function

        ''' <summary>
        ''' Same pattern as GetCAMXML but for cutting plan DXF data; the result is returned as the
        ''' procedure produced it.
        ''' </summary>
        Public Function GetDXF(ByVal DXFCuttingPlans As DataSet) As DataSet

            Dim objDB As New Database("p_obj_production_control_getdxf", MyBase.ConnectString, True)
            objDB.Add("@username", MyBase.UserName)
            objDB.Add("@XML", DXFCuttingPlans.GetXml)
            Dim dsData As DataSet = objDB.Execute(ResultType.DataSet, False, True)
            Return dsData


        End Function

        Public Function GetProcessesToMoveWithOffcuts(ByVal ProcessesDataset As DataSet) As DataSet
            Dim objProcessesConstant As New ArrayList
            Dim objProcessesExtended As New ArrayList
            Dim objColumn As System.Data.DataColumn
            Dim objNestedProcessesColumnName As String
            Dim dsProcessesNestedMove As DataSet
            Dim objDb As Database


            ' Works on a copy so the renames and column removals below do not change the caller's
            ' DataSet. The input must have a ProductionControlProcess table with
            ' ProductionWorkStationID and LinkID columns, or the lookups below fail.
            dsProcessesNestedMove = ProcessesDataset.Copy

            'Add the columns from the Production Control Processes DataTable into an ArrayList
            objProcessesConstant.Add("ProductionWorkOrderProcessQuantityID")
            objProcessesConstant.Add("ProductionWorkOrderProcessID")
            objProcessesConstant.Add("ItemLocationID")
            objProcessesConstant.Add("ProductionWorkstationID")
            objProcessesConstant.Add("ProcessType")
            objProcessesConstant.Add("QuantityAtProcess")
            objProcessesConstant.Add("CuttingPlanID")
            objProcessesConstant.Add("ContractMarkPhaseLotID")
            objProcessesConstant.Add("MarkID")
            objProcessesConstant.Add("LotID")
            objProcessesConstant.Add("OnHold")

            dsProcessesNestedMove.Tables("ProductionControlProcess").TableName = "ProductionMoveProcess"
            ' ArrayList.Contains compares strings case-sensitively. Without this case-only rename,
            ' ProductionWorkStationID would not match ProductionWorkstationID in the kept list and
            ' would be dropped. LinkID is renamed to CuttingPlanID for the same reason.
            dsProcessesNestedMove.Tables("ProductionMoveProcess").Columns("ProductionWorkStationID").ColumnName = "ProductionWorkstationID"
            dsProcessesNestedMove.Tables("ProductionMoveProcess").Columns("LinkID").ColumnName = "CuttingPlanID"


            'Add all the ProductionWorkOrderProcessQuantity columns into an ArrayList that do not exist in the Processes ArrayList
            For Each objColumn In dsProcessesNestedMove.Tables("ProductionMoveProcess").Columns
                ' Collects names rather than removing columns inside this loop, because changing
                ' the Columns collection while enumerating it would throw. For example, with
                ' columns ProductionWorkstationID, CuttingPlanID and Description, only Description
                ' lands in the removal list.
                If Not objProcessesConstant.Contains(objColumn.ColumnName) Then
                    objProcessesExtended.Add(objColumn.ColumnName)
                End If
            Next


            'Remove columns that already exist in the current DataTable
            'When the @ProcessesXML variable is built via the LabelCreate.aspx page -> ProductionProcessLabelPrint.aspx page
            'Any columns not required will be added as an attribute within the XML
            For Each objNestedProcessesColumnName In objProcessesExtended
                ' Only the move table is trimmed; any other tables in the copied DataSet are still
                ' included in the XML sent below.
                dsProcessesNestedMove.Tables("ProductionMoveProcess").Columns.Remove(objNestedProcessesColumnName)
            Next

            'Process Nested Moves
            objDb = New Database("p_obj_production_control_getprocesses_tomove_with_offcuts", MyBase.ConnectString, True)

            objDb.Add("@username", MyBase.UserName)

            objDb.Add("@xml", dsProcessesNestedMove.GetXml)

            ' The variable is reused, so from here on it holds the procedure's result rather than
            ' the trimmed copy.
            dsProcessesNestedMove = objDb.Execute(ResultType.DataSet, False, True)

            ' The procedure must return allocations first and their item listings second, since
            ' both are named by position.
            dsProcessesNestedMove.Tables(0).TableName = "NestingResultAllocation"
            dsProcessesNestedMove.Tables(1).TableName = "NestingResultItemListing"

            ' Establish relationship between parent and child tables in the returned DataSet 
            dsProcessesNestedMove.Relations.Add("ItemSource", dsProcessesNestedMove.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"), _
                                    dsProcessesNestedMove.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)


            Return dsProcessesNestedMove

        End Function

        Public Sub MoveProcessesWithOffcuts(ByVal pobjDataSet As DataSet, Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal ProductionStageID As Integer = -1, Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal pintEmployeeID As Integer = 0, Optional ByVal MovedOn As String = "")
            Dim objProcessesConstant As New ArrayList
            Dim objProcessesExtended As New ArrayList
            Dim objColumn As System.Data.DataColumn
            Dim objNestedProcessesColumnName As String
            Dim dsProcessesNestedMove As DataSet
            Dim objDRNestingResultItemListing As DataRow
            Dim objDRNestingResultAllocation As DataRow
            Dim objDRNestingResultItemListingChild As DataRow
            Dim intDRNestingResultItemListingChildIndex As Integer
            Dim objDRNestingResultItemListingChildren() As DataRow

            ' Expects the DataSet shape returned by GetProcessesToMoveWithOffcuts, with a Complete
            ' column on NestingResultItemListing. The work is done on a copy so the caller's data
            ' is left intact.
            dsProcessesNestedMove = pobjDataSet.Copy


            For Each objDRNestingResultItemListing In dsProcessesNestedMove.Tables("NestingResultItemListing").Rows

                ' CBool throws on a DBNull value, so every listing row needs a Complete value.
                ' Incomplete rows are only marked deleted here and leave the table at
                ' AcceptChanges below.
                If Not CBool(objDRNestingResultItemListing("Complete")) Then
                    objDRNestingResultItemListing.Delete()
                End If

            Next

            ' The offcut columns are added to the item rows so each row can carry its allocation's
            ' offcut figures once the allocation table is dropped.
            dsProcessesNestedMove.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
            dsProcessesNestedMove.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
            dsProcessesNestedMove.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
            dsProcessesNestedMove.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))
            For Each objDRNestingResultAllocation In dsProcessesNestedMove.Tables("NestingResultAllocation").Rows
                ' Select skips rows marked deleted, so only completed items receive offcut values.
                ' For example, allocation 7 with OffcutLength 1200 gives 1200 to each remaining
                ' listing row whose NestingResultAllocationID is 7.
                objDRNestingResultItemListingChildren = dsProcessesNestedMove.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & objDRNestingResultAllocation("NestingResultAllocationID").ToString)
                For intDRNestingResultItemListingChildIndex = 0 To objDRNestingResultItemListingChildren.Length - 1
                    objDRNestingResultItemListingChild = objDRNestingResultItemListingChildren(intDRNestingResultItemListingChildIndex)
                    objDRNestingResultItemListingChild("OffcutLength") = objDRNestingResultAllocation("OffcutLength")
                    objDRNestingResultItemListingChild("OffcutWidth") = objDRNestingResultAllocation("OffcutWidth")
                    objDRNestingResultItemListingChild("OffcutArea") = objDRNestingResultAllocation("OffcutArea")
                    objDRNestingResultItemListingChild("OffcutDXF") = objDRNestingResultAllocation("OffcutDXF")
                Next
            Next

            ' The relation must be removed first, because removing a table that still takes part
            ' in a relation throws. Renaming the listing table lets the column filter and the
            ' procedure find the rows under ProductionControlProcess.
            dsProcessesNestedMove.Relations.Remove("ItemSource")
            dsProcessesNestedMove.Tables.Remove("NestingResultAllocation")
            dsProcessesNestedMove.Tables("NestingResultItemListing").TableName = "ProductionControlProcess"
            ' AcceptChanges drops the rows marked deleted above, so the XML carries only completed
            ' items.
            dsProcessesNestedMove.AcceptChanges()
            'Add the columns from the Production Control Processes DataTable into an ArrayList
            objProcessesConstant.Add("ProductionWorkOrderProcessQuantityID")
            objProcessesConstant.Add("ProductionWorkOrderProcessID")
            objProcessesConstant.Add("ItemLocationID")
            objProcessesConstant.Add("ProductionWorkstationID")
            objProcessesConstant.Add("ProcessType")
            objProcessesConstant.Add("QuantityAtProcess")
            objProcessesConstant.Add("CuttingPlanID")
            objProcessesConstant.Add("ContractMarkPhaseLotID")
            objProcessesConstant.Add("MarkID")
            objProcessesConstant.Add("LotID")
            objProcessesConstant.Add("OffcutLength")
            objProcessesConstant.Add("OffcutWidth")
            objProcessesConstant.Add("OffcutArea")
            objProcessesConstant.Add("OffcutDXF")

            'Add all the ProductionWorkOrderProcessQuantity columns into an ArrayList that do not exist in the Processes ArrayList
            For Each objColumn In dsProcessesNestedMove.Tables("ProductionControlProcess").Columns
                ' Names are gathered first and removed in the next loop, for the same
                ' collection-enumeration reason as in GetProcessesToMoveWithOffcuts.
                If Not objProcessesConstant.Contains(objColumn.ColumnName) Then
                    objProcessesExtended.Add(objColumn.ColumnName)
                End If
            Next


            'Remove columns that already exist in the current DataTable
            'When the @ProcessesXML variable is built via the LabelCreate.aspx page -> ProductionProcessLabelPrint.aspx page
            'Any columns not required will be added as an attribute within the XML
            For Each objNestedProcessesColumnName In objProcessesExtended
                dsProcessesNestedMove.Tables("ProductionControlProcess").Columns.Remove(objNestedProcessesColumnName)
            Next


            Dim objDb As Database

            'Move Processes With Offcuts
            objDb = New Database("p_obj_production_control_move_processes_with_offcuts", MyBase.ConnectString, True)

            objDb.Add("@username", MyBase.UserName)
            objDb.Add("@xml", dsProcessesNestedMove.GetXml)
            objDb.Add("@EmployeeID", pintEmployeeID)
            ' The list filters are sent alongside the XML. Each defaults to -1 and is passed
            ' unchanged, matching the filter values accepted by GetProcesses1.
            objDb.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDb.Add("@ContractID", ContractID)
            objDb.Add("@PhaseID", PhaseID)
            objDb.Add("@LotID", LotID)
            objDb.Add("@MarkID", MarkID)
            objDb.Add("@ContractItemID", ContractItemID)
            objDb.Add("@ProductionStageID", ProductionStageID)
            objDb.Add("@ProductionProcessID", ProductionProcessID)
            objDb.Add("@ProductionWorkStationID", ProductionWorkStationID)
            ' As in ProcessesMove, MovedOn is only sent when it is not empty, so the procedure's
            ' default applies otherwise.
            If Not MovedOn = "" Then
                objDb.Add("@MovedOn", MovedOn)
            End If
            ' The result is discarded, and the method returns nothing, so a failed move surfaces
            ' only as an exception from Execute.
            objDb.Execute(ResultType.Scalar, False, True)

        End Sub
    End Class


End Namespace
