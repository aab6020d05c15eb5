' Wraps the production console's stored procedures: it reads process rows and totals, and sends
' start, cancel, stop and move actions for rows the user picked. GetProcesses returns a table
' named ProductionConsoleProcess, and StopProcesses, MoveProcesses and
' GetProcessesToMoveWithOffcuts look that table up by name in the DataSet they are given.
' GetProcessesToMoveWithOffcuts returns NestingResultAllocation and NestingResultItemListing
' tables joined by an ItemSource relation. StopProcessesWithOffcuts and MoveProcessesWithOffcuts
' need exactly that shape, and flatten it back into a single ProductionConsoleProcess table.
' Before a DataSet is sent as XML, the action methods cut it down to a fixed list of columns, and
' most methods cut the employee set down to at most one row.
Imports VelveTra.Support

Namespace Production
    Public Class ProductionConsole
        Inherits Base.BaseBusinessObject

#Region " Constructor "
        ''' <summary>
        ''' Only the first table alias gets a name. Every inherited stored-procedure name is
        ''' blanked, because each method below names its procedure explicitly when it creates its
        ''' Database object.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionConsole"
            TableAlias2 = ""
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""


            TableAliasSearch = ""

            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = ""
        End Sub

#End Region

#Region " Methods "
        ''' <summary>
        ''' Passes the filter IDs straight through, without checking them here. The employee list is
        ''' narrowed to the selected employee, or to no rows when SelectedEmployeeID is zero or
        ''' negative, and is sent as XML. The first result table and an optional second one are
        ''' renamed so that callers and the later action methods can find them by name.
        ''' </summary>
        Public Function GetProcesses(ByVal pintProcessView As Byte, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, ByVal LotID As Integer, ByVal MarkID As Integer, ByVal ContractItemID As Integer _
                            , ByVal ProductionStageID As Integer, ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer, ByVal DisplayInstances As Boolean, ByVal ReturnTotals As Boolean, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1) As DataSet

            Dim objDatabase As New Database("p_obj_production_console_getprocesses", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDatabase.Add("@ReturnTotals", ReturnTotals)
            objDatabase.Add("@ProcessView", pintProcessView)
            objDatabase.Add("@DisplayInstances", DisplayInstances)
            ' -1 means no facility, and in that case the @LocationFacilityID parameter is left out
            ' of the call entirely rather than sent as -1; StopProcesses, MoveProcesses and both
            ' offcut methods follow the same rule.
            If Not FacilityID = -1 Then
                objDatabase.Add("@LocationFacilityID", FacilityID)

            End If
            ' Clone copies only the schema, so the copy starts with no rows. If SelectedEmployeeID
            ' is 0 or less, the XML sent still describes the employee table but holds no employee.
            Dim objLimitedEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            ' Select plus First takes exactly one employee row. If no row has that LookupID, First
            ' throws InvalidOperationException and the procedure is never called. With two
            ' matches, only the first is imported.
            If SelectedEmployeeID > 0 Then objLimitedEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())
            objDatabase.Add("@Employees", objLimitedEmployeeDataSet.GetXml())
            Dim returnDataSet As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' The later action methods look this table up as "ProductionConsoleProcess", so a
            ' caller must keep this name on the DataSet it passes back to them.
            returnDataSet.Tables(0).TableName = "ProductionConsoleProcess"
            ' "Totals" is set only when exactly two tables come back; with one or three tables, no
            ' table receives that name.
            If returnDataSet.Tables.Count = 2 Then
                returnDataSet.Tables(1).TableName = "Totals"
            End If
            Return returnDataSet
        End Function

        Public Sub StartProcesses(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, ByVal DisplayInstances As Boolean, ByVal WorkOrderTypeID As Integer)
            Dim objDatabase As New Database("p_obj_production_console_action_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjDataSet.GetXml())
            ' StartProcesses passes 0, CancelProcesses 3, and both stop methods 2; the stored
            ' procedure interprets these values.
            objDatabase.Add("@ModificationType", 0)
            objDatabase.Add("@DisplayInstances", DisplayInstances)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            Dim objLimitedEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objLimitedEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())
            objDatabase.Add("@Employees", objLimitedEmployeeDataSet.GetXml())
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub CancelProcesses(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer)
            Dim objDatabase As New Database("p_obj_production_console_action_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjDataSet.GetXml())
            objDatabase.Add("@ModificationType", 3)
            Dim objLimitedEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objLimitedEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())
            objDatabase.Add("@Employees", objLimitedEmployeeDataSet.GetXml())
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Prunes the caller's ProductionConsoleProcess table to the columns the action procedure
        ''' reads and prunes the employee copy to LookupID only, then sends both as XML with the
        ''' filter IDs. Empty MovedOn and FacilityID of -1 leave their parameters out.
        ''' </summary>
        Public Sub StopProcesses(ByVal pobjDataSet As DataSet, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, ByVal LotID As Integer, ByVal MarkID As Integer, ByVal ContractItemID As Integer _
                                , ByVal ProductionStageID As Integer, ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer _
                                , ByVal BatchProcess As Boolean, ByVal MoveToQuantity As Integer, ByVal MovedOn As String, ByVal DisplayInstances As Boolean, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1)
            ' These names form a keep list, and any column not named here is removed. A name
            ' listed here but absent from the table is simply not sent, and no error is raised.
            Dim pobjColumnNames As New ArrayList
            Dim pobjColumnsToDelete As New ArrayList
            Dim objLimitedEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objLimitedEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())

            pobjColumnNames.Add("ProductionWorkOrderProcessQuantityID")
            pobjColumnNames.Add("ProductionWorkOrderProcessID")

            pobjColumnNames.Add("ItemLocationID")
            pobjColumnNames.Add("ProductionWorkstationID")
            pobjColumnNames.Add("ProcessType")
            pobjColumnNames.Add("QuantityAtProcess")
            pobjColumnNames.Add("CuttingPlanID")
            pobjColumnNames.Add("ContractMarkPhaseLotID")
            pobjColumnNames.Add("MarkID")
            pobjColumnNames.Add("LotID")
            pobjColumnNames.Add("WIPBatch")
            pobjColumnNames.Add("OffcutLength")
            pobjColumnNames.Add("OffcutWidth")
            pobjColumnNames.Add("OffcutArea")
            pobjColumnNames.Add("OffcutDXF")

            ' Names are collected first and removed in a second loop, because removing a column
            ' while For Each walks the Columns collection throws InvalidOperationException.
            For Each objDataColumn As DataColumn In pobjDataSet.Tables("ProductionConsoleProcess").Columns
                ' ArrayList.Contains compares strings exactly, so a column whose name differs only
                ' in case from the list, such as "CuttingPlanId", is removed.
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                ' This removes columns from the DataSet the caller passed in, not from a copy, so
                ' after the call the caller's table has only the listed columns.
                pobjDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
            Next

            pobjColumnNames.Clear()
            pobjColumnsToDelete.Clear()

            ' The list is reused for the employee table, leaving only its LookupID column in the
            ' XML.
            pobjColumnNames.Add("LookupID")

            For Each objDataColumn As DataColumn In objLimitedEmployeeDataSet.Tables(0).Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                objLimitedEmployeeDataSet.Tables(0).Columns.Remove(strColumnName)
            Next

            Dim objDatabase As New Database("p_obj_production_console_action_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjDataSet.GetXml())
            ' The value 2 is the one StopProcessesWithOffcuts also sends, so both stop paths reach
            ' the same procedure branch.
            objDatabase.Add("@ModificationType", 2)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDatabase.Add("@BatchProcess", BatchProcess)
            objDatabase.Add("@MoveToQuantity", MoveToQuantity)
            objDatabase.Add("@DisplayInstances", DisplayInstances)
            objDatabase.Add("@Employees", objLimitedEmployeeDataSet.GetXml())

            If Not FacilityID = -1 Then
                objDatabase.Add("@LocationFacilityID", FacilityID)

            End If

            ' VB string comparison treats Nothing as equal to "", so both Nothing and an empty
            ' string omit @MovedOn.
            If Not MovedOn = "" Then objDatabase.Add("@MovedOn", MovedOn)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Function GetBatchTotals(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, ByVal pintProcessView As Byte) As DataSet
            Dim objLimitedEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objLimitedEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())

            Dim objDatabase As New Database("p_obj_production_console_getprocesses", ConnectString, True)
            objDatabase.Add("@username", UserName)
            ' GetXml writes every column and row currently in the caller's DataSet, so whatever
            ' grid columns it carries go to the procedure.
            objDatabase.Add("@xml", pobjDataSet.GetXml())
            objDatabase.Add("@ProcessView", pintProcessView)

            objDatabase.Add("@Employees", objLimitedEmployeeDataSet.GetXml())
            Dim returnDataSet As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            returnDataSet.Tables(0).TableName = "BatchTotals"
            Return returnDataSet

        End Function

        ''' <summary>
        ''' Only the distinct cutting plan IDs are sent, never the rest of the rows. The pobjDataSet
        ''' argument is read but never reassigned, despite being ByRef.
        ''' </summary>
        Public Function GetItemInventoryList(ByRef pobjDataSet As DataSet) As DataSet
            'Gets the inventory items that may be used for a given cutting plan, based on an already-filled data set.
            'Useful for creating "dummy" structures with all of the appropriate columns.
            Dim objCuttingPlanView As DataView = pobjDataSet.Tables(0).DefaultView
            ' Passing True to ToTable drops duplicate values. For example, source rows with
            ' cutting plan IDs 7, 7 and 9 give a two-row table holding 7 and 9. The new table
            ' keeps the source table's name.
            Dim objCuttingPlans As DataTable = objCuttingPlanView.ToTable(True, "cuttingPlanID") 'returns only the fields we need from the distinct ID values.
            Dim objDataSet As New DataSet("cuttingPlans")
            ' A table made by ToTable belongs to no DataSet, so it can be added here. The DataSet
            ' name "cuttingPlans" becomes the root element of the XML sent.
            objDataSet.Tables.Add(objCuttingPlans)
            'get the XML out of the newly-created dataset for the stored proc.
            Dim strDataSetXml As String = objDataSet.GetXml
            'create the database access object
            Dim objDatabase As New Database("p_obj_production_console_get_inventory_items", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", strDataSetXml)

            Dim objReturnDataSet As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' The caller receives the result under this table name, whatever the procedure calls
            ' it.
            objReturnDataSet.Tables(0).TableName = "ProductionConsoleExchangeBarSelect"
            Return objReturnDataSet
        End Function

        Public Sub MoveProcesses(ByVal pobjDataSet As DataSet, Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1 _
                                , Optional ByVal ProductionStageID As Integer = -1, Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal MoveToQuantity As Integer = -1, Optional ByVal pintEmployeeID As Integer = 0 _
                                , Optional ByVal MovedOn As String = "", Optional ByVal DisplayInstances As Boolean = False, Optional ByVal FacilityID As Integer = -1)

            Dim pobjColumnNames As New ArrayList
            Dim pobjColumnsToDelete As New ArrayList
            ' Copy takes both the schema and the rows, so removing columns below does not touch
            ' the caller's grid data.
            Dim pobjMovedDataSet As DataSet = pobjDataSet.Copy

            pobjColumnNames.Add("ProductionWorkOrderProcessQuantityID")
            pobjColumnNames.Add("ProductionWorkOrderProcessID")
            pobjColumnNames.Add("ItemLocationID")
            pobjColumnNames.Add("ProductionWorkstationID")
            pobjColumnNames.Add("ProcessType")
            pobjColumnNames.Add("QuantityAtProcess")
            pobjColumnNames.Add("CuttingPlanID")
            pobjColumnNames.Add("ContractMarkPhaseLotID")
            pobjColumnNames.Add("MarkID")
            pobjColumnNames.Add("LotID")
            pobjColumnNames.Add("OffcutLength")
            pobjColumnNames.Add("OffcutWidth")
            pobjColumnNames.Add("OffcutArea")
            ' The keep list matches StopProcesses except that WIPBatch is absent, so batch
            ' identifiers are never sent to the move procedure.
            pobjColumnNames.Add("OffcutDXF")

            For Each objDataColumn As DataColumn In pobjMovedDataSet.Tables("ProductionConsoleProcess").Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                pobjMovedDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
            Next


            ' The procedure is p_obj_production_console_move_processes, not the action procedure,
            ' so no @ModificationType is sent.
            Dim objDatabase As New Database("p_obj_production_console_move_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjMovedDataSet.GetXml())
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDatabase.Add("@MoveToQuantity", MoveToQuantity)
            objDatabase.Add("@DisplayInstances", DisplayInstances)

            If Not FacilityID = -1 Then
                objDatabase.Add("@LocationFacilityID", FacilityID)

            End If

            If Not MovedOn = "" Then objDatabase.Add("@MovedOn", MovedOn)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Sends the selected rows, pruned and renamed ProductionMoveProcess, and gets back
        ''' allocation and item-listing tables. It links those with the ItemSource relation. It then
        ''' copies each grid row's WIPBatch onto the listing rows that match it, and marks rows with
        ''' WIPStatus 2 as not Complete. The returned DataSet is the input that
        ''' StopProcessesWithOffcuts and MoveProcessesWithOffcuts expect.
        ''' </summary>
        Public Function GetProcessesToMoveWithOffcuts(ByVal ProcessesDataset As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer) As DataSet

            'The structure of the incoming dataset after the user selects processes to move in the grid:

            'Nesting result
            '  ProductionConsoleProcess
            '    ProductionWorkOrderProcessQuantityID
            '    ProductionWorkOrderProcessID
            '    ItemLocationID
            '    ProductionWorkstationID
            '    ProcessType
            '    QuantityAtProcess
            '    MarkID
            '    LotID
            '    ContractMarkPhaseLotID
            '    CuttingPlanID
            '    OnHold
            'Note that there is no employee node because it's already filtered out by this level.
            'There is not offcut information because the offcut information has already been entered and recorded on the hierarchically appropriate records
            'An existing reference to a cutting plan implies that we choose a NestingResultAllocation to match.
            'If the process doesn't have a cutting plan ID, then it was split from a whole piece and there is no existing NestingResultAllocation.
            'The process is either complete or is to be "split" such that the incoming process quantities are just a whole piece to be split.
            'If the process is to be split, then reject any existing offcut data from the match.

            'The outgoing Data Set has this structure:

            'Nesting result
            '  NestingResultAllocation
            '    NestingResultAllocationID
            '    WasteCounted (retrieved from database)
            '    Complete (retrieved from database)
            '    OffcutLength
            '    OffcutWidth
            '    OffcutArea
            '    OffcutDXF
            '    ContractMarkPhaseLotID
            '    ItemLocationID
            '    CuttingPlanID
            '    ProductionWorkOrderProcessID
            '    TotalPieceCount (retrieved from database)
            '    OnHold

            '    ItemSource
            '      NestingResultItemListing
            '        NestingResultItemListingID
            '        NestingResultAllocationID
            '        ProductionWorkOrderProcessQuantityID
            '        QuantityToProcess
            '        ProductionWorkstationID
            '        ProcessType

            Dim pobjColumnNames As New ArrayList
            Dim pobjColumnsToDelete As New ArrayList
            Dim objEmployeeDataSet As DataSet
            Dim pobjSourceDataSet As DataSet
            ' The copy is pruned and sent to the procedure. The original ProcessesDataset is kept
            ' whole, because the loop further down reads WIPBatch from it, and WIPBatch is not in
            ' this keep list.
            Dim pobjMovedDataSet As DataSet = ProcessesDataset.Copy
            objEmployeeDataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())

            pobjColumnNames.Add("ProductionWorkOrderProcessQuantityID")
            pobjColumnNames.Add("ProductionWorkOrderProcessID")
            pobjColumnNames.Add("ItemLocationID")
            pobjColumnNames.Add("ProductionWorkstationID")
            pobjColumnNames.Add("ProcessType")
            pobjColumnNames.Add("QuantityAtProcess")
            pobjColumnNames.Add("CuttingPlanID")
            pobjColumnNames.Add("ContractMarkPhaseLotID")
            pobjColumnNames.Add("MarkID")
            pobjColumnNames.Add("LotID")
            pobjColumnNames.Add("OnHold")

            ' Renaming changes the table's element name in the XML sent, so the procedure receives
            ' ProductionMoveProcess elements rather than ProductionConsoleProcess ones.
            pobjMovedDataSet.Tables("ProductionConsoleProcess").TableName = "ProductionMoveProcess"

            For Each objDataColumn As DataColumn In pobjMovedDataSet.Tables("ProductionMoveProcess").Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                pobjMovedDataSet.Tables("ProductionMoveProcess").Columns.Remove(strColumnName)
            Next

            Dim objDatabase As New Database("p_obj_production_console_getprocesses_tomove", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjMovedDataSet.GetXml())
            objDatabase.Add("@Employees", objEmployeeDataSet.GetXml())
            pobjSourceDataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' The procedure must return at least two tables, because Tables(1) throws
            ' IndexOutOfRangeException otherwise. The names given here are the ones the offcut
            ' methods look up.
            pobjSourceDataSet.Tables(0).TableName = "NestingResultAllocation"
            pobjSourceDataSet.Tables(1).TableName = "NestingResultItemListing"
            ' Passing False creates no unique or foreign-key constraints, so listing rows whose
            ' NestingResultAllocationID matches no allocation row are still accepted.
            pobjSourceDataSet.Relations.Add("ItemSource", pobjSourceDataSet.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"), pobjSourceDataSet.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)

            ' Added empty here so that grid batch values can be copied in below, and so it is
            ' present for StopProcessesWithOffcuts to send.
            pobjSourceDataSet.Tables("NestingResultItemListing").Columns.Add("WIPBatch", GetType(String))
            'transfer any existing WIP batch identifiers from the console grid.
            Dim ItemListingDataRows() As DataRow
            Dim ItemListingDataRow As DataRow
            ' Each grid row is matched to listing rows. A row with a quantity ID matches on that
            ' ID alone. Any other row falls back to a composite key of process, location,
            ' workstation, mark, lot and type.
            For Each ProcessesDataRow As DataRow In ProcessesDataset.Tables("ProductionConsoleProcess").Rows
                If Not IsDBNull(ProcessesDataRow("ProductionWorkOrderProcessQuantityID")) Then
                    ItemListingDataRows = pobjSourceDataSet.Tables("NestingResultItemListing").Select("ProductionWorkOrderProcessQuantityID=" & ProcessesDataRow("ProductionWorkOrderProcessQuantityID").ToString)
                Else
                    ' Nullable keys switch to "Is Null". For a row with process 15, location 3,
                    ' workstation 4, mark 8, lot 2, type 1, no lot link and plan 42, the filter
                    ' reads "ProductionWorkOrderProcessID=15 And ItemLocationID=3 And
                    ' ProductionWorkstationID=4 And MarkID=8 And LotID=2 And ProcessType=1 And
                    ' ContractMarkPhaseLotID Is Null And CuttingPlanID=42".
                    ItemListingDataRows = pobjSourceDataSet.Tables("NestingResultItemListing").Select("ProductionWorkOrderProcessID=" & ProcessesDataRow("ProductionWorkOrderProcessID").ToString _
                      & " And ItemLocationID=" & ProcessesDataRow("ItemLocationID").ToString _
                      & " And ProductionWorkstationID=" & ProcessesDataRow("ProductionWorkstationID").ToString _
                      & " And MarkID=" & ProcessesDataRow("MarkID").ToString _
                      & " And LotID=" & ProcessesDataRow("LotID").ToString _
                      & " And ProcessType=" & ProcessesDataRow("ProcessType").ToString _
                      & " And ContractMarkPhaseLotID" & If(IsDBNull(ProcessesDataRow("ContractMarkPhaseLotID")), " Is Null", "=" & ProcessesDataRow("ContractMarkPhaseLotID").ToString) _
                      & " And CuttingPlanID" & If(IsDBNull(ProcessesDataRow("CuttingPlanID")), " Is Null", "=" & ProcessesDataRow("CuttingPlanID").ToString))
                End If
                For Each ItemListingDataRow In ItemListingDataRows
                    ' A null WIPBatch on the grid row leaves the listing row's WIPBatch null
                    ' instead of overwriting it.
                    If Not IsDBNull(ProcessesDataRow("WIPBatch")) Then ItemListingDataRow("WIPBatch") = ProcessesDataRow("WIPBatch")
                    ' The listing table must contain WIPStatus and Complete columns from the
                    ' procedure. A row with WIPStatus 2 is forced to Complete = False, and every
                    ' other row keeps the value the procedure returned.
                    If Not IsDBNull(ItemListingDataRow("WIPStatus")) AndAlso (ItemListingDataRow("WIPStatus") = 2) Then ItemListingDataRow("Complete") = False
                Next

            Next
            ' Commits the WIPBatch and Complete edits, so the returned listing rows are Unchanged.
            ' MoveProcessesWithOffcuts relies on this when it deletes rows inside a loop.
            pobjSourceDataSet.Tables("NestingResultItemListing").AcceptChanges()
            Return pobjSourceDataSet

        End Function


        ''' <summary>
        ''' Expects the DataSet from GetProcessesToMoveWithOffcuts after the user has entered
        ''' offcuts. It works on a copy: it pushes each allocation's offcut sizes down to its
        ''' listing rows and drops the allocation table. It then sends the listing rows, including
        ''' their Complete flag, to the action procedure with modification type 2.
        ''' </summary>
        Public Sub StopProcessesWithOffcuts(ByVal pobjDataSet As DataSet, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, ByVal LotID As Integer, ByVal MarkID As Integer, ByVal ContractItemID As Integer _
                        , ByVal ProductionStageID As Integer, ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer _
                        , ByVal MovedOn As String, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1)

            Dim pobjColumnNames As New ArrayList
            Dim pobjColumnsToDelete As New ArrayList
            Dim objEmployeeDataSet As DataSet = EmployeeDataSet.Clone()
            If SelectedEmployeeID > 0 Then objEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString()).First())

            'The structure of the incoming dataset after the user inputs offcuts:

            'Nesting result
            '  NestingResultAllocation
            '    NestingResultAllocationID
            '    WasteCounted (not updated fore this action)
            '    Complete (flag to indicate whether the process is to be completed at this station)
            '    OffcutLength
            '    OffcutWidth
            '    OffcutArea
            '    OffcutDXF
            '    ContractMarkPhaseLotID
            '    ItemLocationID (required here to identify location update of offcut on hold)
            '    CuttingPlanID
            '    ProductionWorkOrderProcessID
            '    TotalPieceCount (not updated)
            '    OnHold (not updated or utilized)

            '    ItemSource
            '      NestingResultItemListing
            '        NestingResultItemListingID
            '        NestingResultAllocationID
            '        ProductionWorkOrderProcessQuantityID
            '        ProductionWorkOrderProcessID
            '        QuantityToProcess
            '        ProductionWorkstationID
            '        ProcessType
            '        ItemLocationOnHold (allows set location on-hold flag for offcut at alternate location)

            'The NestingResultAllocation row is relevant to identify the offcut row to update
            'The NestingResultItemListing row is relevant to identify the user-selected processes we're applying workstation completion to.

            'We're basically going to propigate the offcut information for each NestingResultAllocation into its associated NestingResultItemListing record (oneway back-propigation)
            'then linearize the incoming dataset into a data set acceptible to the p_obj_production_console_action_processes stored procedure.

            'The data set passed to the stored procedure has this structure:

            'Nesting result
            '  ProductionConsoleProcess
            '    ProductionWorkOrderProcessQuantityID
            '    ProductionWorkOrderProcessID
            '    ItemLocationID
            '    ProductionWorkstationID
            '    ProcessType
            '    QuantityAtProcess
            '    CuttingPlanID
            '    ContractMarkPhaseLotID
            '    MarkID
            '    LotID
            '    WIPBatch
            '    OffcutLength
            '    OffcutWidth
            '    OffcutArea
            '    OffcutDXF
            '    Complete

            Dim pobjCompleteProcessesDataSet As DataSet = pobjDataSet.Copy

            ' Typed as Double and String, so copying allocation values into them relies on those
            ' values converting; DBNull passes through unchanged.
            pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
            pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
            pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
            pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))

            Dim ItemListingDataRows() As DataRow
            Dim ItemListingDataRow As DataRow

            ' Offcuts are copied per allocation. For example, allocation 5 with OffcutLength 1200
            ' gives 1200 to every listing row whose NestingResultAllocationID is 5. Listing rows
            ' whose allocation ID matches no allocation row keep null offcuts.
            For Each AllocationDataRow As DataRow In pobjCompleteProcessesDataSet.Tables("NestingResultAllocation").Rows
                ItemListingDataRows = pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & AllocationDataRow("NestingResultAllocationID").ToString)
                For Each ItemListingDataRow In ItemListingDataRows
                    ItemListingDataRow("OffcutLength") = AllocationDataRow("OffcutLength")
                    ItemListingDataRow("OffcutWidth") = AllocationDataRow("OffcutWidth")
                    ItemListingDataRow("OffcutArea") = AllocationDataRow("OffcutArea")
                    ItemListingDataRow("OffcutDXF") = AllocationDataRow("OffcutDXF")
                Next
            Next
            ' The relation must be removed first, because a DataTable that still takes part in a
            ' relation cannot be removed from the DataSet.
            pobjCompleteProcessesDataSet.Relations.Remove("ItemSource")
            pobjCompleteProcessesDataSet.Tables.Remove("NestingResultAllocation")
            ' After the rename, the listing rows are serialised as ProductionConsoleProcess
            ' elements, the same element name StopProcesses sends.
            pobjCompleteProcessesDataSet.Tables("NestingResultItemListing").TableName = "ProductionConsoleProcess"
            pobjCompleteProcessesDataSet.AcceptChanges()


            pobjColumnNames.Add("ProductionWorkOrderProcessQuantityID")
            pobjColumnNames.Add("ProductionWorkOrderProcessID")
            pobjColumnNames.Add("ItemLocationID")
            pobjColumnNames.Add("ProductionWorkstationID")
            pobjColumnNames.Add("ProcessType")
            pobjColumnNames.Add("QuantityAtProcess")
            pobjColumnNames.Add("CuttingPlanID")
            pobjColumnNames.Add("ContractMarkPhaseLotID")
            pobjColumnNames.Add("MarkID")
            pobjColumnNames.Add("LotID")
            pobjColumnNames.Add("WIPBatch")
            pobjColumnNames.Add("OffcutLength")
            pobjColumnNames.Add("OffcutWidth")
            pobjColumnNames.Add("OffcutArea")
            pobjColumnNames.Add("OffcutDXF")
            ' Complete is kept here, so each row tells the action procedure whether it finishes at
            ' this station; MoveProcessesWithOffcuts drops it instead.
            pobjColumnNames.Add("Complete")


            For Each objDataColumn As DataColumn In pobjCompleteProcessesDataSet.Tables("ProductionConsoleProcess").Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                pobjCompleteProcessesDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
            Next

            pobjColumnNames.Clear()
            pobjColumnsToDelete.Clear()

            ' As in StopProcesses, the employee XML keeps only LookupID.
            pobjColumnNames.Add("LookupID")

            For Each objDataColumn As DataColumn In objEmployeeDataSet.Tables(0).Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                objEmployeeDataSet.Tables(0).Columns.Remove(strColumnName)
            Next

            Dim objDatabase As New Database("p_obj_production_console_action_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjCompleteProcessesDataSet.GetXml())
            objDatabase.Add("@ModificationType", 2)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            ' Always 1 here; StopProcessesWithOffcuts has no DisplayInstances parameter, unlike
            ' StopProcesses.
            objDatabase.Add("@DisplayInstances", 1)

            objDatabase.Add("@Employees", objEmployeeDataSet.GetXml())
            If Not FacilityID = -1 Then
                objDatabase.Add("@LocationFacilityID", FacilityID)
            End If
            If Not MovedOn = "" Then objDatabase.Add("@MovedOn", MovedOn)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub MoveProcessesWithOffcuts(ByVal pobjDataSet As DataSet, Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1 _
                               , Optional ByVal ProductionStageID As Integer = -1, Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal pintEmployeeID As Integer = 0 _
                               , Optional ByVal MovedOn As String = "", Optional ByVal FacilityID As Integer = -1)

            Dim pobjColumnNames As New ArrayList
            Dim pobjColumnsToDelete As New ArrayList

            Dim pobjMovedDataSet As DataSet = pobjDataSet.Copy

            ' Delete on a row that is not newly Added only marks it Deleted and leaves it in Rows,
            ' so the loop is not disturbed. This holds for rows left Unchanged or Modified after
            ' GetProcessesToMoveWithOffcuts.
            For Each dsrResultDataRow As DataRow In pobjMovedDataSet.Tables("NestingResultItemListing").Rows
                ' CBool on a DBNull Complete throws InvalidCastException, so every listing row
                ' must carry a True or False value.
                If Not CBool(dsrResultDataRow("Complete")) Then dsrResultDataRow.Delete()
            Next

            '      NestingResultItemListing
            '        NestingResultItemListingID
            '        NestingResultAllocationID
            '        ProductionWorkOrderProcessQuantityID
            '        QuantityToProcess
            '        ProductionWorkstationID
            '        ProcessType
            '        ItemLocationOnHold

            'Bring in the offcuts from the result allocation table
            'We're basically going to propigate the offcut information for each NestingResultAllocation into its associated NestingResultItemListing record (oneway back-propigation)
            'then linearize the incoming dataset into a data set acceptable to the p_obj_production_console_move_processes stored procedure.

            pobjMovedDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
            pobjMovedDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
            pobjMovedDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
            pobjMovedDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))

            Dim ItemListingDataRows() As DataRow
            Dim ItemListingDataRow As DataRow
            ' Select returns only current rows by default, so rows marked Deleted above receive no
            ' offcut values.
            For Each AllocationDataRow As DataRow In pobjMovedDataSet.Tables("NestingResultAllocation").Rows
                ItemListingDataRows = pobjMovedDataSet.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & AllocationDataRow("NestingResultAllocationID").ToString)
                For Each ItemListingDataRow In ItemListingDataRows
                    ItemListingDataRow("OffcutLength") = AllocationDataRow("OffcutLength")
                    ItemListingDataRow("OffcutWidth") = AllocationDataRow("OffcutWidth")
                    ItemListingDataRow("OffcutArea") = AllocationDataRow("OffcutArea")
                    ItemListingDataRow("OffcutDXF") = AllocationDataRow("OffcutDXF")
                Next
            Next
            pobjMovedDataSet.Relations.Remove("ItemSource")
            pobjMovedDataSet.Tables.Remove("NestingResultAllocation")
            pobjMovedDataSet.Tables("NestingResultItemListing").TableName = "ProductionConsoleProcess"
            ' AcceptChanges here also physically removes the rows marked Deleted above, so only
            ' Complete rows reach the XML.
            pobjMovedDataSet.AcceptChanges()


            pobjColumnNames.Add("ProductionWorkOrderProcessQuantityID")
            pobjColumnNames.Add("ProductionWorkOrderProcessID")

            pobjColumnNames.Add("ItemLocationID")
            pobjColumnNames.Add("ProductionWorkstationID")
            pobjColumnNames.Add("ProcessType")
            pobjColumnNames.Add("QuantityAtProcess")
            pobjColumnNames.Add("CuttingPlanID")
            pobjColumnNames.Add("ContractMarkPhaseLotID")
            pobjColumnNames.Add("MarkID")
            pobjColumnNames.Add("LotID")
            pobjColumnNames.Add("OffcutLength")
            pobjColumnNames.Add("OffcutWidth")
            pobjColumnNames.Add("OffcutArea")
            ' The keep list is the same as in MoveProcesses, so neither Complete nor WIPBatch is
            ' sent to the move procedure.
            pobjColumnNames.Add("OffcutDXF")

            For Each objDataColumn As DataColumn In pobjMovedDataSet.Tables("ProductionConsoleProcess").Columns
                If Not pobjColumnNames.Contains(objDataColumn.ColumnName) Then
                    pobjColumnsToDelete.Add(objDataColumn.ColumnName)
                End If
            Next

            For Each strColumnName As String In pobjColumnsToDelete
                pobjMovedDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
            Next


            Dim objDatabase As New Database("p_obj_production_console_move_processes", ConnectString, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", pobjMovedDataSet.GetXml())
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            ' Always 1 here, unlike MoveProcesses, where the caller chooses the value and False is
            ' the default.
            objDatabase.Add("@DisplayInstances", 1)
            If Not FacilityID = -1 Then
                objDatabase.Add("@LocationFacilityID", FacilityID)
            End If
            If Not MovedOn = "" Then objDatabase.Add("@MovedOn", MovedOn)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

#End Region

    End Class
End Namespace
