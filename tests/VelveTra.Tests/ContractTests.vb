Imports VelveTra.ContractManagement
Imports VelveTra.ContractManagement.Detailed
Imports Xunit
Imports CustomerListing = VelveTra.ContractManagement.Customer.ContractListing
Imports DetailedListing = VelveTra.ContractManagement.Detailed.ContractListing

' CON-01 to CON-18 (CON-17 is in ConNestingTests): contract management through the database stand-in.
Public Class ContractTests
    Inherits StandInTest

    ''' <summary>
    ''' A fixed session GUID; the CAD listing tests check that it reaches each procedure's
    ''' SessionGUID parameter unchanged.
    ''' </summary>
    Private Const Session As String = "5f0c7f3e-0000-4000-8000-000000000001"

    ''' <summary>The fifteen result sets of a contract, in the order the procedure returns them.</summary>
    Private Shared Function ContractTables() As DataTable()
        ' Table7 and Table9 share AddressID 1, and Table11 and Table13 share 2. These matches let
        ' GetByID link Ann under Address and Bob under OffSiteAddress.
        Return {T("Table", "ContractID,Name", 5, "C-1001"), T("Table1", "X", 1), T("Table2", "ContractPhaseID,Name", 1, "Phase 1"), T("Table3", "X", 1),
                T("Table4", "Stage", "Deposit"), T("Table5", "X", 1), T("Table6", "Total", 10.0), T("Table7", "AddressID,Line1", 1, "Mill Rd"), T("Table8", "X", 1),
                T("Table9", "AddressID,Name", 1, "Ann"), T("Table10", "X", 1), T("Table11", "OffSiteAddressID,Line1", 2, "Yard"), T("Table12", "X", 1),
                T("Table13", "AddressID,Name", 2, "Bob"), T("Table14", "X", 1)}
    End Function

    <Fact>
    Public Sub CON01_ContractsWithPhasesAndArchiving()
        Given("p_obj_contract_getbyid", ContractTables())
        ' Four plain tables, which GetByIDLight renames by position to Contract, ContractPhase,
        ' ContractInvoiceSchedule and ContractInvoiceTotals.
        Given("p_sup_contract_getbyid", Numbered(4))
        Given("p_obj_contract_phase_getbyid", T("Phase", "id,Name", 5, "Phase 1", 6, "Other"))
        ' Phase 3 has HasLines 1 and phase 4 has 0; phase 9 is absent, and CheckPhaseHasMarks
        ' treats an absent phase like a zero (False).
        Given("p_obj_contract_phase_hasmarks", T("R", "PhaseID,HasLines", 3, 1, 4, 0))
        Given("p_obj_contract_archive_checkcanarchive", T("Blocker", "ID,Reason", 5, "Open orders"))
        Dim contract As New Contract(User, Url)

        ' The full read names the set ContractObject and links Contact rows to Address and
        ' OffSiteContact rows to OffSiteAddress.
        Dim full As DataSet = contract.GetByID(5)
        Assert.Equal("ContractObject", full.DataSetName)
        Assert.Equal("Ann", full.Tables("Address").Rows(0).GetChildRows("Contact")(0)("Name"))
        Assert.Equal("Bob", full.Tables("OffSiteAddress").Rows(0).GetChildRows("OffSiteContact")(0)("Name"))
        Assert.Equal({"Contract", "ContractPhase", "ContractInvoiceSchedule", "ContractInvoiceTotals"}, Names(contract.GetByIDLight(5)))
        ' The light read leaves the username parameter without a value.
        Assert.Null(LastCall("p_sup_contract_getbyid")("username"))
        ' Two phase rows are given, yet only "Phase 1" comes back for contract 5.
        Assert.Equal("Phase 1", contract.GetContractPhases(5).Tables("ContractPhase").Rows.Cast(Of DataRow)().Single()("Name"))
        Given("p_obj_contract_phase_update", T("R", "Result", 2))
        ' UpdateContractPhases returns the Result value, 2, from the procedure's first row.
        Assert.Equal(2, contract.UpdateContractPhases(Data(T("ContractPhase", "Name", "Phase 2"))))
        Assert.True(contract.CheckPhaseHasMarks(3))
        Assert.False(contract.CheckPhaseHasMarks(4))
        Assert.False(contract.CheckPhaseHasMarks(9))
        Assert.Equal("Open orders", contract.CheckIfCanArchive(5).Tables(0).Rows(0)("Reason"))
        ' Archive and UnArchive each send the contract ID as ID.
        contract.Archive(5)
        contract.UnArchive(5)
        Assert.Equal({"5", "5"}, {LastCall("p_obj_contract_archive")("ID"), LastCall("p_obj_contract_unarchive")("ID")})
    End Sub

    <Fact>
    Public Sub CON02_ContractListsLotsNestsBatchesMarksItemsAndReports()
        ' Two lots exist, on phases 2 and 3. With no phase both come back; passing phase 2 leaves
        ' only L1.
        Given("p_obj_contract_get_lots", T("Lot", "id,PhaseID,Lot", 5, 2, "L1", 5, 3, "L2"))
        Given("p_obj_contract_get_nestresult", T("Nest", "id,Name", 5, "N1"))
        Given("p_obj_contract_get_batches", T("Batch", "id,Name", 5, "B1"))
        ' The mark row sits on phase 2, lot 7. The item row also sits on lot 7, so asking for lot
        ' 8 returns no item rows.
        Given("p_obj_contract_detailedlisting_get_contractmarkphaselotmarks", T("Mark", "id,PhaseID,LotID,Mark", 5, 2, 7, "M1"))
        Given("p_obj_contract_detailedlisting_get_contractmarkphaselotmarkitems", T("Item", "id,PhaseID,LotID,Item", 5, 2, 7, "P1"))
        Given("p_obj_contract_getchildobject_ids", T("Child", "ContractID,ObjectID", 5, 40))
        ' Two reports share module 3 and differ in MyReports; asking with True returns only
        ' "Mine".
        Given("p_obj_contract_getreports", T("Report", "ModuleID,MyReports,Name", 3, True, "Mine", 3, False, "All"))
        Given("p_obj_contract_getreportmodules", T("Module", "ContractID,Name", 5, "Sales"))
        Dim contract As New Contract(User, Url)

        Assert.Equal(2, contract.GetContractLots(5).Tables(0).Rows.Count)
        Assert.Equal("L1", contract.GetContractLots(5, 2).Tables(0).Rows.Cast(Of DataRow)().Single()("Lot"))
        Assert.Equal("N1", contract.GetContractNestResults(5).Tables(0).Rows(0)("Name"))
        Assert.Equal("B1", contract.GetContractBatches(5).Tables(0).Rows(0)("Name"))
        Assert.Equal("M1", contract.GetContractMarkPhaseLotMarks(5, 2, 7).Tables(0).Rows(0)("Mark"))
        Assert.Equal(0, contract.GetContractMarkPhaseLotMarkItems(5, 2, 8).Tables(0).Rows.Count)
        Assert.Equal(40, contract.GetContractChildItems(5).Tables(0).Rows(0)("ObjectID"))
        Assert.Equal("Mine", contract.GetContractReports(3, 5, True).Tables(0).Rows.Cast(Of DataRow)().Single()("Name"))
        Assert.Equal("Sales", contract.GetContractReportsModules(5, False).Tables(0).Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub CON03_RecordUpkeepOfTheContractObjects()
        Dim customerContract As New Customer.CustomerContract(User, Url)
        ' A customer contract is inserted with its meta table and read back by the returned ID.
        Dim id As Integer = customerContract.Insert(Data(T("Contract", "Name", "CC-1"), T("Contract_Meta", "X", 1)))
        Assert.Equal("CC-1", customerContract.GetByID(id).Tables("Contract").Rows(0)("Name"))
        ' The first Allocation insert gets ID 1.
        Assert.Equal(1, New Allocation(User, Url).Insert(Data(T("ItemReservation", "ItemID,Quantity", 3, 2))))

        Given("p_obj_contractpriority_getbyid", Numbered(3))
        ' The priority read returns three tables named ContractPriority, NonPrioritised and
        ' Prioritised.
        Assert.Equal({"ContractPriority", "NonPrioritised", "Prioritised"}, Names(New ContractPriority(User, Url).GetByID(1)))
        ' Update keys the stored record by the ContractBatchID column (4). CustomerContractBatch
        ' writes to its own store, keyed 6.
        Call New ContractBatch(User, Url).Update(Data(T("ContractBatch", "ContractBatchID,Name", 4, "B4")))
        Assert.Equal("B4", StandIn.Store.Records("contract_batch")(4).Tables(0).Rows(0)("Name"))
        Call New CustomerContractBatch(User, Url).Update(Data(T("ContractBatch", "ContractBatchID,Name", 6, "B6")))
        Assert.True(StandIn.Store.Records("customer_contract_batch").ContainsKey(6))

        Dim drawing As New ContractDrawing(User, Url)
        Dim drawingID As Integer = drawing.Insert(Data(T("ContractDrawing", "Name", "D-100")))
        Assert.Equal("D-100", drawing.GetByID(drawingID).Tables("ContractDrawing").Rows(0)("Name"))
        ' The detailed-listing item procedure's result is renamed to ContractItem.
        Given("p_obj_contract_detailedlisting_contractitem_getbyid", T("Item", "id,Name", 8, "Plate"))
        Assert.Equal("Plate", New ContractItem(User, Url).GetByID(8).Tables("ContractItem").Rows(0)("Name"))

        ' UpdateEx sends its second argument as ContractListingID (12) and the rows as XML, such
        ' as <LotID>2</LotID> for the lot list.
        Call New Customer.ContractPrelimSequenceList(User, Url).UpdateEx(Data(T("Seq", "SequenceID", 1)), 12)
        Call New ContractSequenceLott(User, Url).UpdateEx(Data(T("Lott", "LotID", 2)), 13)
        Assert.Equal("12", LastCall("p_obj_customer_listing_sequencelist_updateex")("ContractListingID"))
        Assert.Contains("<LotID>2</LotID>", LastCall("p_obj_contract_sequencelott_updateex")("XML"))
    End Sub

    <Fact>
    Public Sub CON03_ObjectsRefuseWhatTheyDoNotName()
        ' ContractBatch refuses insert and ContractItem refuses delete, and neither reaches the
        ' database.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New ContractBatch(User, Url).Insert(Data(T("ContractBatch", "Name", "B"))))
        Assert.Equal("This object does not support insert functionality", ex.Message)
        Assert.Throws(Of Exception)(Sub() Call New ContractItem(User, Url).Delete(3))
        Assert.Empty(StandIn.Store.Calls)
    End Sub

    <Fact>
    Public Sub CON04_CustomerListingsAreCreatedReadAndCalculated()
        Given("p_obj_customer_listing_get_listings", T("Listing", "id,Name", 3, "Prelim 1"))
        Given("p_obj_customer_listing_get_batch_listing", T("Batch", "id,Name", 5, "Batch 1"))
        Given("p_obj_customer_listing_insert_alt", T("R", "NewID,ID", 31, 5))
        Given("p_obj_customer_listing_contract_insert", T("R", "NewID,CustomerID,EDIFileID", 32, 2, 9))
        Dim listing As New CustomerListing(User, Url)

        ' The listings set is named ContractListings; the batch listing set is named
        ' ContractBatchListing.
        Dim listings As DataSet = listing.GetListings(3)
        Assert.Equal("ContractListings", listings.DataSetName)
        Assert.Equal("Prelim 1", listings.Tables(0).Rows(0)("Name"))
        Assert.Equal("ContractBatchListing", listing.GetBatchListings(5).DataSetName)
        ' The integer Insert returns NewID 31 from insert_alt, and ContractInsert returns NewID
        ' 32. The overload taking a data set is a separate path and gets ID 1 from the store.
        Assert.Equal(31, listing.Insert(5))
        Assert.Equal(32, listing.ContractInsert(2, 9))
        listing.Calculate(31)
        Assert.Equal("31", LastCall("p_obj_customer_listing_calculate")("ID"))
        Assert.Equal(1, listing.Insert(Data(T("ContractListing", "Name", "Prelim 2"))))
    End Sub

    <Fact>
    Public Sub CON05_CustomerCadListingImportInStages()
        Dim listing As New CustomerListing(User, Url)
        Dim cad As DataSet = Data(T("CADListing", "Mark,Quantity", "B1", 2))
        ' The parse sends the contract (5), the CAD interface (3) and the session as separate
        ' parameters.
        listing.CADListingParse(cad, 5, 3, Session)
        Assert.Equal({"5", "3", Session}, {LastCall("p_obj_customer_listing_cadlisting_parse")("ContractID"), LastCall("p_obj_customer_listing_cadlisting_parse")("cadinterfaceid"), LastCall("p_obj_customer_listing_cadlisting_parse")("SessionGUID")})

        Given("p_obj_customer_listing_cadlisting_get", T("Table", "ID,CountOnly,Mark", 5, False, "B1"), T("Table1", "X", 1), T("Table2", "Type,Count", "Beam", 1))
        ' The get renames its three result sets to ContractPrelimCADListing,
        ' ContractPrelimCADListing_Meta and RecordTypeCounts.
        Assert.Equal({"ContractPrelimCADListing", "ContractPrelimCADListing_Meta", "RecordTypeCounts"}, Names(listing.CADListingGet(5, Session)))
        Given("p_obj_customer_listing_cadlisting_get", T("Count", "Rows,ID,CountOnly", 14, 5, True))
        ' With True this overload returns the Rows count, 14, instead of a data set.
        Assert.Equal(14, listing.CADListingGet(5, True, Session))

        listing.CADListingRevalidateMarks(5, cad, True, Session)
        listing.CADListingAutoMark(cad, 2, Session)
        listing.CADListingPerformPlateLogic(5)
        Given("p_obj_customer_listing_cadlisting_load", T("R", "Loaded,ContractID,EDIFileID", 12, 5, 0))
        ' CADListingLoad returns the Loaded count, 12.
        Assert.Equal(12, listing.CADListingLoad(5, cad, Session))
        ' Booleans are sent as "1" or "0": True arrives as New "1", alongside ID 31 and ContractID
        ' 5.
        listing.CADListingDelete(31, Session, True, 5)
        Dim deleted = LastCall("p_obj_customer_listing_cadlisting_delete")
        Assert.Equal({"31", "1", "5"}, {deleted("ID"), deleted("New"), deleted("ContractID")})
        Assert.Equal({"1", "0"}, {LastCall("p_obj_customer_listing_cadlisting_revalidatemark")("UserRevalidate"), LastCall("p_obj_customer_listing_cadlisting_automark")("InvalidMarksOnly")})
    End Sub

    <Fact>
    Public Sub CON06_CustomerMarksAndTheirStatus()
        Given("p_obj_customer_listing_mark_getbyid", T("Mark", "id,contractlistingid,Mark", 7, 3, "B1"), T("Meta", "X", 1), T("Seq", "Sequence", "S1"))
        Given("p_obj_customer_listing_mark_status", T("Mark", "ContractPrelimMarkID,Mark", 7, "B1"), T("Seq", "ContractPrelimMarkID,Status", 7, "Cut", 7, "Welded"))
        Dim mark As New Customer.ContractCustomerMark(User, Url)

        ' GetByIDEx names the set ContractPrelimMarkObject and exposes the third result set as
        ' ContractPrelimMarkSequence.
        Dim found As DataSet = mark.GetByIDEx(7, 3)
        Assert.Equal("ContractPrelimMarkObject", found.DataSetName)
        Assert.Equal("S1", found.Tables("ContractPrelimMarkSequence").Rows(0)("Sequence"))
        ' UpdateItemStatus sends the item as id and the status as statusid.
        mark.UpdateItemStatus(11, 4)
        Assert.Equal({"11", "4"}, {LastCall("p_obj_customer_listing_mark_updatestatus")("id"), LastCall("p_obj_customer_listing_mark_updatestatus")("statusid")})
        ' The two status rows for mark 7 become child rows of its Mark row through the
        ' MarkSequence relation.
        Dim status As DataSet = mark.GetMarkStatus(7)
        Assert.Equal(2, status.Tables("Mark").Rows(0).GetChildRows("MarkSequence").Length)
    End Sub

    <Fact>
    Public Sub CON07_DetailedCadListingImportInStages()
        ' CADListingParse returns the Rows value, 20.
        Given("p_obj_contract_detailedlisting_cadlisting_parse", T("R", "Rows,ContractID", 20, 5))
        Given("p_obj_contract_detailedlisting_cadlisting_get", Numbered(3))
        Given("p_obj_contract_detailedlisting_cadlisting_load_markitems", T("Source", "ContractID,ItemID", 5, 3))
        Given("p_obj_contract_detailedlisting_cadlisting_load_update_totals", T("R", "Marks,ContractID", 18, 5))
        Dim listing As New DetailedListing(User, Url)
        Dim cad As DataSet = Data(T("ContractDetailedCADListing", "ContractDetailedCADListingID,ItemID,Mark", 1, 0, "B1", 2, 0, "B2"))
        ' Accepting changes marks both rows unchanged, so only edits made after this point count
        ' as changes.
        cad.AcceptChanges()

        Assert.Equal(20, listing.CADListingParse(cad, 5, 3, Session))
        Assert.Equal({"ContractDetailedCADListing", "ContractDetailedCADListing_Meta", "RecordTypeCounts"}, Names(listing.CADListingGet(5, Session)))
        ' Only B2 is edited. The revalidate XML then holds that row with ItemID 77, taken from the
        ' New table for listing row 2, and leaves out the unchanged B1.
        cad.Tables(0).Rows(1)("Mark") = "B2A"
        listing.CADListingRevalidateMarks(Session, 5, cad, False, T("New", "ContractDetailedCADListingID,ItemID", 2, 77))
        Dim sent As String = LastCall("p_obj_contract_detailedlisting_cadlisting_revalidatemark")("XML")
        Assert.Contains("<ItemID>77</ItemID>", sent)
        Assert.DoesNotContain("<Mark>B1</Mark>", sent)
        ' With no modified rows, the XML is an empty "<NewDataSet />" even though the New table
        ' carries 78. The True argument arrives as UserRevalidate "1".
        cad.AcceptChanges()
        listing.CADListingRevalidateMarks(Session, 5, cad, True, T("New", "ContractDetailedCADListingID,ItemID", 2, 78))
        Assert.Equal({"<NewDataSet />", "1"}, {LastCall("p_obj_contract_detailedlisting_cadlisting_revalidatemark")("XML"), LastCall("p_obj_contract_detailedlisting_cadlisting_revalidatemark")("UserRevalidate")})
        ' Without a revisions set, LoadMarks sends no XML.
        listing.CADListingLoadMarks(5, Session)
        Assert.Null(LastCall("p_obj_contract_detailedlisting_cadlisting_load_marks")("XML"))
        ' The first table of the mark-items load is named SourceItems.
        Assert.Equal("SourceItems", listing.CADListingLoadMarkItems(5, Session, True, False).Tables(0).TableName)
        listing.CADListingLoadPhaseLots(5, Session)
        ' CADListingLoadUpdateTotals returns the Marks count, 18.
        Assert.Equal(18, listing.CADListingLoadUpdateTotals(5, Session))
        ' This delete overload sends New "0".
        listing.CADListingDelete(Session, 31)
        Assert.Equal({"31", "0"}, {LastCall("p_obj_contract_detailedlisting_cadlisting_delete")("ID"), LastCall("p_obj_contract_detailedlisting_cadlisting_delete")("New")})
    End Sub

    <Fact>
    Public Sub CON07_LoadMarksSendsOnlyTheIgnoredRevisionsThatAreNotSkipped()
        ' Rows are (Ignore, RevisionStatus): New (1, 0), Changed (1, 1), Removed (1, 2), Kept (0,
        ' 1). With IgnoreChangeItems set, New and Removed are sent. Changed is dropped along with
        ' the change items, and Kept is not marked Ignore.
        Dim revisions As DataSet = Data(T("Revision", "Mark,Ignore,RevisionStatus", "New", 1, 0, "Changed", 1, 1, "Removed", 1, 2, "Kept", 0, 1))
        Call New DetailedListing(User, Url).CADListingLoadMarks(5, Session, revisions, IgnoreChangeItems:=True)
        Dim sent = LastCall("p_obj_contract_detailedlisting_cadlisting_load_marks")
        Assert.Contains("<Mark>New</Mark>", sent("XML"))
        Assert.Contains("<Mark>Removed</Mark>", sent("XML"))
        Assert.DoesNotContain("Changed", sent("XML"))
        Assert.DoesNotContain("Kept", sent("XML"))
        Assert.Equal({"0", "1", "0"}, {sent("IgnoreNewItems"), sent("IgnoreChangeItems"), sent("IgnoreRemoveItems")})
    End Sub

    <Fact>
    Public Sub CON08_RevisionsFromAReimport()
        Given("p_obj_contract_detailedlisting_cadlisting_revised_items_get_prepare", T("R", "Status,ContractID", 3, 5))
        ' Table4 holds two rows for work order 8, which the results link under the
        ' ProductionWorkOrder row through ItemSource.
        Given("p_obj_contract_detailedlisting_cadlisting_revised_items_get_result_items", T("Table", "Mark", "B1"), T("Table1", "X", 1), T("Table2", "X", 1),
              T("Table3", "ProductionWorkOrderID,Name", 8, "WO-8"), T("Table4", "ProductionWorkOrderID,Contract", 8, "C-1", 8, "C-2"))
        Dim listing As New DetailedListing(User, Url)

        ' The prepare step returns its Status as a Byte, 3 here.
        Assert.Equal(CByte(3), listing.CADListingGetRevisions_Prepare(5, Session))
        listing.CADListingGetRevisions_NewItems(5, Session)
        listing.CADListingGetRevisions_ChangeItems(5, Session)
        listing.CADListingGetRevisions_RemoveItems(5, Session)
        listing.CADListingGetRevisions_Status(5, Session)
        Dim results As DataSet = listing.CADListingGetRevisions_Results(5, Session)
        Assert.Equal(2, results.Tables("ProductionWorkOrder").Rows(0).GetChildRows("ItemSource").Length)
        ' The hold flags arrive as "1" or "0" in argument order: remove sends HoldMarkItems 1 and
        ' HoldRemovedSiblingMarkItems 0.
        listing.CADListingRemoveMarkItems(5, Session, True, False)
        listing.CADListingReviseMarkItems(5, Session, True, True)
        Assert.Equal({"1", "0"}, {LastCall("p_obj_contract_detailedlisting_cadlisting_revised_items_remove")("HoldMarkItems"), LastCall("p_obj_contract_detailedlisting_cadlisting_revised_items_remove")("HoldRemovedSiblingMarkItems")})
        Assert.Equal("1", LastCall("p_obj_contract_detailedlisting_cadlisting_revised_items_revise")("HoldRevisedSiblingMarkItems"))
        ' Each revision stage has its own procedure, named by the stage suffix, and each one
        ' received the session.
        For Each stage As String In {"new_items", "change_items", "remove_items", "status_items"}
            Assert.Equal(Session, LastCall("p_obj_contract_detailedlisting_cadlisting_revised_items_get_" & stage)("SessionGUID"))
        Next
    End Sub

    <Fact>
    Public Sub CON09_DetailedListingQueries()
        Given("p_obj_contract_detailedlisting_get_marks", T("Mark", "id,DisplayPhases,Mark", 3, 1, "B1"))
        Given("p_obj_contract_detailedlisting_get_markitems", T("Item", "id,MarkItem", 9, "P1"))
        Given("p_obj_contract_detailedlisting_get_totals", T("Totals", "id,Weight", 3, 1.5), T("ByContract", "X", 1))
        Given("p_obj_contract_detailedlisting_get_production_locations", T("Loc", "id,WorkOrderTypeID,Location", 3, 2, "Bay 1", 3, 3, "Bay 2"))
        Given("p_obj_contract_detailedlisting_get_document_status", T("Doc", "ListingTypeID,Status", 1, "Issued", 2, "Draft"))
        Given("p_obj_contract_detailedlisting_get_all_listed_markitems", T("Item", "id,MarkItem", 3, "P1"))
        Dim listing As New DetailedListing(User, Url)

        ' GetMarks names the set ContractListingObject and its table Marks. Asking only for phases
        ' leaves DisplayInstances without a value.
        Dim marks As DataSet = listing.GetMarks(3, pblnDisplayPhases:=True)
        Assert.Equal("ContractListingObject", marks.DataSetName)
        Assert.Equal("B1", marks.Tables("Marks").Rows(0)("Mark"))
        Assert.Null(LastCall("p_obj_contract_detailedlisting_get_marks")("DisplayInstances"))
        ' The mark-items call leaves MarkGUID without a value.
        Assert.Equal("P1", listing.GetMarkItems(9, Guid.Empty, True).Tables("MarkItems").Rows(0)("MarkItem"))
        Assert.Null(LastCall("p_obj_contract_detailedlisting_get_markitems")("MarkGUID"))
        Assert.Equal(1.5, listing.GetListingTotals(3).Tables(0).Rows(0)("Weight"))
        ' The Long overload of GetListingTotals sends its value as ContractID.
        listing.GetListingTotals(CLng(5))
        Assert.Equal("5", LastCall("p_obj_contract_detailedlisting_get_totals")("ContractID"))
        ' Two location rows are given. The marks query returns only Bay 1 and the mark-items query
        ' only Bay 2.
        Assert.Equal("Bay 1", listing.GetMarksAtProductionLocation(3).Tables(0).Rows.Cast(Of DataRow)().Single()("Location"))
        Assert.Equal("Bay 2", listing.GetMarkItemsAtProductionLocation(3, True).Tables(0).Rows.Cast(Of DataRow)().Single()("Location"))
        ' Of the two document-status rows, only the Draft one comes back.
        Assert.Equal("Draft", listing.GetMarkItemsByDocumentDrawingStatus(3).Tables(0).Rows.Cast(Of DataRow)().Single()("Status"))
        Assert.Equal("MarkItems", listing.GetAllListedMarkItems(3).Tables(0).TableName)
        ' Each of these integer-keyed queries names its result ContractListingObject.
        For Each query As Func(Of Integer, DataSet) In New Func(Of Integer, DataSet)() {AddressOf listing.GetDrawings, AddressOf listing.GetMarksOnHold, AddressOf listing.GetMarksAtProductionStage,
                                                         AddressOf listing.GetMarkItemsAtProductionStage, AddressOf listing.GetMarksAtProductionProcess,
                                                         AddressOf listing.GetMarkItemsAtProductionProcess, AddressOf listing.GetMarksBySiteDeliveryNote}
            Assert.Equal("ContractListingObject", query(3).DataSetName)
        Next
        ' The second argument is sent as Type.
        listing.GetMarkItemsByUnit(3, 2)
        Assert.Equal("2", LastCall("p_obj_contract_detailedlisting_markitem_at_units")("Type"))
    End Sub

    <Fact>
    Public Sub CON10_MarksAndDrawingsAreCopied()
        Given("p_obj_contract_detailedlisting_copy_drawing_search", T("Drawing", "FromContractListingID,DrawingName,Name", 3, "D*", "D-100"))
        Given("p_obj_contract_detailedlisting_mark_save_as_new", T("R", "NewID", 41))
        Given("p_obj_contract_detailedlisting_drawing_save_as_new", T("R", "NewID", 42))
        Dim listing As New DetailedListing(User, Url)
        ' CopyMark sends the source mark as FromContractMarkID and the target listing as
        ' ToContractListingID.
        listing.CopyMark(7, 4)
        Assert.Equal({"7", "4"}, {LastCall("p_obj_contract_detailedlisting_copy_mark")("FromContractMarkID"), LastCall("p_obj_contract_detailedlisting_copy_mark")("ToContractListingID")})
        Assert.Equal("D-100", listing.CopyDrawingsSearch(3, 4, "D*").Tables(0).Rows(0)("Name"))
        ' CopyMark on ContractMark and CopyDrawing on ContractDrawing return the NewID of their
        ' save-as-new procedure (41 and 42), and the mark reaches it as XML.
        Assert.Equal(41, New ContractMark(User, Url).CopyMark(Data(T("ContractMark", "Mark", "B1"))))
        Assert.Equal(42, New ContractDrawing(User, Url).CopyDrawing(Data(T("ContractDrawing", "Name", "D-100"))))
        Assert.Contains("<Mark>B1</Mark>", LastCall("p_obj_contract_detailedlisting_mark_save_as_new")("XML"))
    End Sub

    <Fact>
    Public Sub CON11_MarksAndMarkItemsAreMaintained()
        Dim guid As Guid = New Guid("11111111-2222-3333-4444-555555555555")
        Given("p_obj_contract_detailedlisting_mark_getbyid", T("Mark", "id,MarkGUID,Mark", 7, guid.ToString(), "B1"))
        Given("p_obj_contract_detailedlisting_mark_get_parentmarks", T("Parent", "id,Mark", 7, "A1"))
        Given("p_obj_contract_get_marks", T("Mark", "id,Mark", 5, "B1"))
        Given("p_obj_contract_detailedlisting_rephase_marks", T("R", "NewID,PhaseID", 70, 2))
        ' BlackFlagMark(3, ...) comes back True against these rows. BlackFlagMarkItem later has no
        ' rows given for its procedure and comes back False.
        Given("p_obj_contract_detailedlisting_mark_blackflag", T("R", "Failed,ListingType", False, 2, True, 3))
        Dim mark As New ContractMark(User, Url) With {.MarkGUID = guid}

        Assert.Equal("B1", mark.GetByID(7).Tables("ContractMark").Rows(0)("Mark"))
        Assert.Equal("A1", mark.GetAssemblyMarks(7).Tables(0).Rows(0)("Mark"))
        Assert.Equal("ContractMarkObject", mark.GetContractMarks(5).DataSetName)
        ' RephaseMarks returns NewID 70.
        Assert.Equal(70, mark.RephaseMarks(12, 2, 3))
        ' UpdateMarkChildren True becomes "1", the finish text passes unchanged, and a bundle of 0
        ' is sent as "0".
        mark.BatchUpdate(7, 1, True, "note", False, "Galv", 14, 0)
        Assert.Equal({"1", "Galv", "0"}, {LastCall("p_obj_contract_detailedlisting_mark_batchupdate")("UpdateMarkChildren"), LastCall("p_obj_contract_detailedlisting_mark_batchupdate")("PaintFinish"), LastCall("p_obj_contract_detailedlisting_mark_batchupdate")("ContractBundleID")})
        mark.HoldMark(7, "Awaiting steel")
        mark.UnHoldMark(7)
        Assert.Equal("Awaiting steel", LastCall("p_obj_contract_detailedlisting_mark_hold")("OnHoldNotes"))
        Assert.True(mark.BlackFlagMark(3, Data(T("GUID", "MarkGUID", guid.ToString()))))

        Given("p_obj_contract_detailedlisting_markitem_getbyid", T("Item", "id,MarkItem", 9, "P1"))
        Given("p_obj_contract_detailedlisting_markitem_check_exists", T("Item", "ContractItemID,MarkItem", 4, "P1"))
        Given("p_obj_contract_detailedlisting_get_contractitems", T("Item", "id,ItemTypeID,Name", 3, 1, "Beam"))
        Given("p_obj_contract_detailedlisting_get_contractitems_prodcon", T("Item", "id,ItemTypeID,Name", 3, 1, "Beam"))
        ' RecalculateUnits is set before Update, so the update sends "0" for it.
        Dim item As New ContractMarkItem(User, Url) With {.RecalculateUnits = False}
        Dim record As DataSet = item.GetByID(9)
        Assert.Equal("P1", record.Tables("ContractMarkItem").Rows(0)("MarkItem"))
        item.Update(Data(T("ContractMarkItem", "ContractMarkItemID,Notes", 9, "bevel")))
        Assert.Equal("0", LastCall("p_obj_contract_detailedlisting_markitem_update")("RecalculateUnits"))
        ' Note text is wrapped in |~ markers in the sent XML: "bevel" arrives as "|~bevel|~".
        Assert.Contains("<Notes>|~bevel|~</Notes>", LastCall("p_obj_contract_detailedlisting_markitem_update")("XML"))
        Assert.Equal("P1", item.GetExistingMarkItem(4).Tables(0).Rows(0)("MarkItem"))
        Assert.Equal("Beam", item.GetContractItems(3, 1).Tables(0).Rows(0)("Name"))
        Assert.Equal("Beam", item.GetContractItemsProdCon(3, 1).Tables(0).Rows(0)("Name"))
        ' The item batch update sends IgnoreForProcurement "1", AppendNotes "1" and
        ' ContractBundleID "3".
        item.BatchUpdate(Data(T("Item", "ContractMarkItemID", 9)), 1, 0, 1, 0, "", True, "", 3)
        Assert.Equal({"1", "1", "3"}, {LastCall("p_obj_contract_detailedlisting_markitem_batchupdate")("IgnoreForProcurement"), LastCall("p_obj_contract_detailedlisting_markitem_batchupdate")("AppendNotes"), LastCall("p_obj_contract_detailedlisting_markitem_batchupdate")("ContractBundleID")})
        item.HoldMarkItem(9, "Check")
        item.UnHoldMarkItem(9)
        Assert.Equal("9", LastCall("p_obj_contract_detailedlisting_markitem_unhold")("id"))
        Assert.False(item.BlackFlagMarkItem(3, Data(T("GUID", "MarkItemGUID", guid.ToString()))))
    End Sub

    <Fact>
    Public Sub CON12_MarkStatusThroughPhasesLotsAndItems()
        Dim guid As Guid = New Guid("11111111-2222-3333-4444-555555555555")
        ' Key columns chain the five sets: mark 7, phase 70, lot 700, item 7000, and a purchase
        ' order on item 7000. GetMarkStatus nests them so the order is reachable four relations
        ' down.
        Given("p_obj_contract_detailedlisting_mark_status", T("Mark", "MarkID,Mark", 7, "B1"), T("Phase", "MarkID,ContractMarkPhaseID", 7, 70),
              T("Lot", "ContractMarkPhaseID,ContractMarkPhaseLotID", 70, 700), T("Item", "ContractMarkPhaseLotID,ContractMarkPhaseLotItemID", 700, 7000),
              T("PO", "ContractMarkPhaseLotItemID,PurchaseOrder", 7000, "PO-1"))
        Given("p_tekla_get_mark_status", T("Status", "ListingTypeID,Contract,Status", 2, "C-1", "Cut"))
        Dim mark As New ContractMark(User, Url)

        Dim status As DataSet = mark.GetMarkStatus(7)
        Dim item As DataRow = status.Tables("Mark").Rows(0).GetChildRows("MarkPhase")(0).GetChildRows("MarkPhaseLot")(0).GetChildRows("MarkPhaseLotItem")(0)
        Assert.Equal("PO-1", item.GetChildRows("MarkPhaseLotItemPurchaseOrder")(0)("PurchaseOrder"))
        ' The plain status read sends ContractListingID "0".
        Assert.Equal({"0", ""}, {LastCall("p_obj_contract_detailedlisting_mark_status")("ContractListingID"), LastCall("p_obj_contract_detailedlisting_mark_status")("MarkName")})
        ' The GUID read yields four relations, and the GUID reaches MarkGUID as its string form.
        Assert.Equal(5, mark.GetMarkStatusForGuid(3, guid).Relations.Count + 1)
        Assert.Equal(guid.ToString(), LastCall("p_obj_contract_detailedlisting_mark_status")("MarkGUID"))
        ' The Tekla read filters by its arguments: contract "C-1" with type 2 returns Cut, and 3
        ' with type 3 returns no rows. Neither call sends username.
        Assert.Equal("Cut", mark.GetMarkStatusForTekla("C-1", CByte(2), "<x/>").Tables(0).Rows(0)("Status"))
        Assert.Equal(0, mark.GetMarkStatusForTekla(3, CByte(3), "<x/>").Tables(0).Rows.Count)
        Assert.Null(LastCall("p_tekla_get_mark_status")("username"))
    End Sub

    <Fact>
    Public Sub CON13_CamDataOfContractItems()
        Given("p_obj_contractitemcam_getlatest", T("Table", "id,WorkstationID,NestedCAM,File", 8, 2, False, "a.nc"), T("Table1", "X", 1))
        Given("p_obj_contract_detailedlisting_get_contractitemcam", T("Table", "ContractID,NonMasterCAM,File", 5, 1, "b.nc"))
        Dim cam As New ContractItemCAM(User, Url)

        ' GetLatest renames its two result sets to ContractItemCAM and ContractItemCAM_Meta.
        Dim latest As DataSet = cam.GetLatest(8, 4, 2)
        Assert.Equal({"ContractItemCAM", "ContractItemCAM_Meta"}, Names(latest))
        Assert.Equal("a.nc", latest.Tables(0).Rows(0)("File"))
        ' Both insert overloads store a record, so the CAM store holds two. The boolean overload's
        ' call sends WorkOrderCAM "0".
        cam.ContractItemCamInsert(Data(T("ContractItemCAM", "ContractItemID,File", 8, "c.nc")), 4, 2)
        cam.ContractItemCamInsert(Data(T("ContractItemCAM", "ContractItemID,File", 8, "d.nc")), True, False)
        Assert.Equal(2, StandIn.Store.Records("contractitemcam").Count)
        Assert.Equal("0", LastCall("p_obj_contractitemcam_insert")("WorkOrderCAM"))
        ' The check reads record 1, c.nc, with MasterCAMOnly "0".
        Assert.Equal("c.nc", cam.CheckForNonMasterCAM(1).Tables("ContractItemCAM").Rows(0)("File"))
        Assert.Equal("0", LastCall("p_obj_contractitemcam_getbyid")("MasterCAMOnly"))
        Assert.Equal("b.nc", cam.CheckForNonMasterCAMForContract(5).Tables("ContractItemCAM").Rows(0)("File"))
    End Sub

    ''' <summary>
    ''' A one-facility table shared by the wizard tests, which send it as Facilities XML.
    ''' </summary>
    Private Shared ReadOnly Facilities As DataTable = T("Facility", "FacilityID", 1)

    <Fact>
    Public Sub CON14_NestingWizardGathersWhatToNestAndFromWhere()
        Given("p_obj_contractnesting_getcustomerwizard", Numbered(5))
        Given("p_obj_contractnesting_getdetailedwizard", Numbered(7))
        Dim source As DataSet = Data(T("Item", "ItemID", 3))

        ' The customer wizard renames its five result sets. The comma list "4,6" becomes one
        ' InventoryLocationID element for each entry.
        Dim customer As DataSet = New Customer.ContractNesting(User, Url).GetCustomerWizard(source, 5, 2, 1, 1, True, False, False, Facilities, 1, "4,6", 6000, 12000, 500)
        Assert.Equal({"RequiredItems", "ItemSource", "ItemLengths", "PurchaseOrders", "SourceItems"}, Names(customer))
        Dim sent = LastCall("p_obj_contractnesting_getcustomerwizard")
        Assert.Equal({"4", "2", "1", "0"}, {sent("MaterialSource"), sent("PrelimAllocations"), sent("UseFreeInventory"), sent("UseFreePurchaseOrders")})
        Assert.Contains("<InventoryLocationID>6</InventoryLocationID>", sent("InventoryLocations"))
        Assert.Contains("<Facilities>", sent("Facilities"))
        ' An empty location list sends no InventoryLocationID element.
        Call New Customer.ContractNesting(User, Url).GetCustomerWizard(source, 5, 2, 1, 1, True, False, False, Facilities, 1, "", 6000, 12000, 500)
        Assert.DoesNotContain("InventoryLocationID", LastCall("p_obj_contractnesting_getcustomerwizard")("InventoryLocations"))

        ' The detailed wizard returns seven sets, the last two being PrelimMapping and
        ' LengthsMapping. It sends MaterialSource 3, IncludeCAM 1 and ProductionWorkstationID 9.
        Dim detailed As DataSet = New ContractDetailedNesting(User, Url).GetDetailedWizard(source, 5, 2, 3, 1, True, True, True, True, Facilities, 1, "4", 6000, 12000, 500, 9)
        Assert.Equal({"PrelimMapping", "LengthsMapping"}, Names(detailed).Skip(5).ToArray())
        Assert.Equal({"3", "1", "9"}, {LastCall("p_obj_contractnesting_getdetailedwizard")("MaterialSource"), LastCall("p_obj_contractnesting_getdetailedwizard")("IncludeCAM"), LastCall("p_obj_contractnesting_getdetailedwizard")("ProductionWorkstationID")})
        Given("p_obj_contractnesting_getdetailedwizard", Numbered(8))
        ' The old wizard names its eighth set "Price Unit", with a space, and sends no BatchID.
        Dim old As DataSet = New ContractDetailedNesting(User, Url).GetDetailedWizard_Old(source, 5, True, False, True, False, True, False, 0)
        Assert.Equal("Price Unit", old.Tables(7).TableName)
        Assert.Null(LastCall("p_obj_contractnesting_getdetailedwizard")("BatchID"))
    End Sub

    <Fact>
    Public Sub CON15_AllocateStockAndRaiseOrdersFromANest()
        Given("p_obj_contractnesting_allocate_and_order", T("Order", "id,PurchaseOrder", 12, "PO-12"))
        Dim allocation As DataSet = Data(T("NestingResultAllocation", "NestingResultAllocationID", 1))
        ' The customer version sends all four flags, with Mode 2. The detailed version sends no
        ' Mode.
        Assert.Equal("PO-12", New Customer.ContractNesting(User, Url).AllocateandOrder(12, allocation, True, False, True, 2).Tables(0).Rows(0)("PurchaseOrder"))
        Assert.Equal({"1", "0", "1", "2"}, {LastCall("p_obj_contractnesting_allocate_and_order")("CreatePO"), LastCall("p_obj_contractnesting_allocate_and_order")("AutoReleasePO"), LastCall("p_obj_contractnesting_allocate_and_order")("AllocateStock"), LastCall("p_obj_contractnesting_allocate_and_order")("Mode")})
        Assert.Equal("PO-12", New ContractDetailedNesting(User, Url).AllocateandOrder(12, allocation, False, True, False).Tables(0).Rows(0)("PurchaseOrder"))
        Assert.Null(LastCall("p_obj_contractnesting_allocate_and_order")("Mode"))
    End Sub

    ''' <summary>A nest result as the nesting screen holds it, with every column that the save drops.</summary>
    Private Shared Function NestResult() As DataSet
        ' Two bars with StockIDs 3 and 7 on lengths 30 and 31. UnitPrice is 0 while
        ' SupplierUnitPrice is 1.5 and 2.5, and Accept (False, True) is the reverse of the grouped
        ' rows.
        Dim lengths As DataTable = T("CoveredAvailableLength", "LinkID,ItemID,StockID,AvailableLengthsID,Accept,UnitPrice,SupplierUnitPrice,Item,Cost,Weight,Area,PurchaseOrder,Source,SourceType,WasteDivider,YardReference,TrackingNumber,CastReference,CEMark",
                                     1, 3, 3, 30, False, 0.0, 1.5, "IPE", 1.0, 1.0, 1.0, "", "", "", 1, "", "", "", "",
                                     2, 3, 7, 31, True, 0.0, 2.5, "IPE", 1.0, 1.0, 1.0, "", "", "", 1, "", "", "", "")
        Dim grouped As DataTable = T("GroupedCoveredAvailableLength", "LinkID,Accept", 1, True, 2, False)
        Dim groupedMarks As DataTable = T("GroupedCoveredMarkItem", "LinkID", 1)
        Dim marks As DataTable = T("CoveredMarkItem", "ItemID,StockID,AvailableLengthsID,ItemListingID,ItemGroupID,Drawing,ParentMark,Mark,MarkItem,Quantity,Length,Width,Phase,Lot,ItemTypeID",
                                   3, 7, 31, 501, 1, "", "", "", "", 1, 1.0, 1.0, "", "", 1)
        Dim uncovered As DataTable = T("UnCoveredMarkItem", "ItemListingID,Drawing,ParentMark,Mark,MarkItem,Length,Width,Phase,Lot,Item,ItemTypeID", 502, "", "", "", "", 1.0, 1.0, "", "", "", 1)
        Dim result As DataSet = Data(lengths, grouped, groupedMarks, marks, uncovered, T("RollingReferences", "Reference", "R-1"))
        ' The relation is created without constraints (False), so grouped rows are linked to mark
        ' rows by LinkID without unique or foreign-key constraints.
        result.Relations.Add("ItemSource", grouped.Columns("LinkID"), groupedMarks.Columns("LinkID"), False)
        Return result
    End Function

    <Fact>
    Public Sub CON16_NestingRunsAreSavedReloadedPricedAndDeleted()
        Given("p_obj_contractnesting_save", T("Table", "PurchaseOrder", "PO-1"), T("Table1", "NestResultID", 12))
        Dim nesting As New ContractNesting(User, Url)
        Dim settings As DataSet = Data(T("Nesting", "Name,MillsValueChanged,NestingID,Kerf", "Default", False, 4, 3.0))
        Dim required As DataSet = Data(T("RequiredItems", "ItemID", 3), T("ItemSource", "ItemID", 3), T("ItemLengths", "Length", 12000.0))
        Dim result As DataSet = NestResult()

        Dim saved As DataSet = nesting.ContractNestingSave(result, settings, required, 3, 4, 2, 2, 1, True, False, True, "Run 1", "First", 0, 1,
                                                           ContractNesting.enuNestSourceType.DetailListing, True, False, "4,6", 1, 0, New Date(2027, 1, 4), False, False, "")
        Assert.Equal({"PurchaseOrders", "NestingResult"}, Names(saved))
        Dim sent As New DataSet
        sent.ReadXml(New IO.StringReader(LastCall("p_obj_contractnesting_save")("XML")))
        Dim sentLengths As DataTable = sent.Tables("CoveredAvailableLength")
        ' The saved bars carry StockIDs 8 and 9, not the 3 and 7 held in the result.
        Assert.Equal({"8", "9"}, sentLengths.Rows.Cast(Of DataRow)().Select(Function(r) r("StockID").ToString()).ToArray())
        ' Accept follows the grouped rows by LinkID (1 True, 2 False), and UnitPrice takes
        ' SupplierUnitPrice (1.5, 2.5).
        Assert.Equal({"true", "false"}, sentLengths.Rows.Cast(Of DataRow)().Select(Function(r) r("Accept").ToString().ToLower()).ToArray())
        Assert.Equal({"1.5", "2.5"}, sentLengths.Rows.Cast(Of DataRow)().Select(Function(r) r("UnitPrice").ToString()).ToArray())
        ' The covered mark item on length 31 follows that bar to StockID 9, and its ItemListingID
        ' 501 is sent as ContractMarkPhaseLotItemID.
        Assert.Equal("9", sent.Tables("CoveredMarkItem").Rows(0)("StockID"))
        Assert.Equal("501", sent.Tables("CoveredMarkItem").Rows(0)("ContractMarkPhaseLotItemID"))
        Assert.False(sentLengths.Columns.Contains("Cost"))
        ' NestingOptions carries the listing, the saved name, POFacilityID and the rolling
        ' references, and drops NestingID.
        Dim options As DataRow = sent.Tables("NestingOptions").Rows(0)
        Assert.Equal({"3", "Run 1", "1"}, {options("ContractListingID"), options("SavedNestName"), options("POFacilityID")})
        Assert.Contains("R-1", options("RollingReferences").ToString())
        Assert.False(sent.Tables("NestingOptions").Columns.Contains("NestingID"))
        ' The caller's result still holds StockID 3, so the save's changes do not reach it.
        Assert.Equal("3", result.Tables("CoveredAvailableLength").Rows(0)("StockID").ToString())

        Dim locations As String = "<NewDataSet><InventoryLocations><InventoryLocationID>4</InventoryLocationID></InventoryLocations></NewDataSet>"
        Dim stored As DataTable() = Numbered(10)
        ' The seventh result set holds the inventory locations as an XML string.
        stored(6) = T("Table6", "id,InventoryLocations", 12, locations)
        Given("p_obj_contractnesting_getbyid", stored)
        Dim reloaded As DataSet = nesting.ContractNestingRetrieve(12)
        ' Ten sets come back plus an InventoryLocations table read from that string, whose first
        ' value is 4.
        Assert.Equal({"WeldedBars", "Nesting", "NestingResultAllocation", "NestingResultItemListing", "Messages", "InventoryLocations"}, Names(reloaded).Skip(5).ToArray())
        Assert.Equal("4", reloaded.Tables("InventoryLocations").Rows(0)(0).ToString())

        Given("p_obj_contractnesting_results_insert", T("R", "NewID,ContractListingID,IsDetailed", 13, 3, 0))
        ' A PrelimListing insert returns NewID 13. Against the same row, which has IsDetailed 0,
        ' the DetailListing insert returns 0.
        Assert.Equal(13, nesting.Insert(ContractNesting.enuNestSourceType.PrelimListing, 3, "Batch 1", 4, 1))
        Assert.Equal(0, nesting.Insert(ContractNesting.enuNestSourceType.DetailListing, 3, "Batch 1", 4, 0, -1.0, 5.0, True, 1))
        Dim inserted = LastCall("p_obj_contractnesting_results_insert")
        ' ProductionWorkstationID and SawbladeThick arrive without values, while GripendZone is
        ' "5" and NonUseEndZone "1".
        Assert.Equal({Nothing, Nothing, "5", "1"}, {inserted("ProductionWorkstationID"), inserted("SawbladeThick"), inserted("GripendZone"), inserted("NonUseEndZone")})
        nesting.Delete(13)
        Assert.Equal("13", LastCall("p_obj_contractnesting_results_delete")("id"))

        Given("p_obj_contractnesting_results_getbyid", Numbered(4))
        ' GetResults renames its four sets to StockListing, ItemListing, UnCutItems and
        ' UnCutMarks.
        Assert.Equal({"StockListing", "ItemListing", "UnCutItems", "UnCutMarks"}, Names(nesting.GetResults(ContractNesting.enuNestSourceType.DetailListing, 12, Data(T("Mark", "MarkID", 1)), 1)))
        Given("p_obj_contractnesting_updateprices", T("Price", "Mode,Price", 1, 9.5))
        Assert.Equal(9.5, nesting.UpdatePrices(Data(T("Item", "ItemID", 3)), 1).Tables(0).Rows(0)("Price"))
        ' Only the known price columns are sent, so the extra "Other" column never reaches the
        ' procedure.
        Dim bars As DataTable = T("Bar", "PriceUnitID,Length,Weight,Area,Cost,ContractCurrencyID,SupplierCurrencyID,Other", 2, 6000.0, 50.0, 1.0, 10.0, 1, 1, "x")
        nesting.GetWeldedBarPriceUnit(bars, 1)
        Assert.DoesNotContain("Other", LastCall("p_obj_contractnesting_get_weldedbar_priceunit")("XML"))
        Dim shapes As DataSet = Data(T("Shapes", "ShapeID", 4))
        nesting.GetNestedShapeData(shapes)
        ' The shapes go out as NestingResultItemDesign rows. Line endings are normalised so the
        ' prefix check holds with LF or CRLF.
        Assert.StartsWith("<NewDataSet>" & vbCrLf & "  <NestingResultItemDesign>", LastCall("p_obj_nesting_getshapedata")("XML").Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
    End Sub

    <Fact>
    Public Sub CON16_PrelimSaveRenamesItsIdsAndReadsTheSalesOrder()
        ' The prelim save reads three sets, among them a SalesOrder.
        Given("p_obj_contractnesting_save", T("Table", "PurchaseOrder", "PO-1"), T("Table1", "SalesOrder", "SO-1"), T("Table2", "NestResultID", 12))
        Dim settings As DataSet = Data(T("Nesting", "Name,MillsValueChanged", "Default", False))
        Dim required As DataSet = Data(T("RequiredItems", "ItemID", 3), T("ItemSource", "ItemID", 3), T("ItemLengths", "Length", 12000.0))
        Dim saved As DataSet = New ContractNesting(User, Url).ContractNestingSave(NestResult(), settings, required, 3, 4, 2, 1, 1, True, False, True, "Run 1", "", 0, 1,
                                                           ContractNesting.enuNestSourceType.PrelimListing, True, False, "4", 1, 7, Nothing, False, False, "")
        Assert.Equal({"PurchaseOrders", "SalesOrder", "NestingResult"}, Names(saved))
        Dim xml As String = LastCall("p_obj_contractnesting_save")("XML")
        ' In a prelim save, the uncovered item's ItemListingID 502 is sent as SequenceID and the
        ' delivery location 7 is included. RollingReferences is not sent as escaped XML.
        Assert.Contains("<SequenceID>502</SequenceID>", xml)
        Assert.Contains("<DeliveryLocationID>7</DeliveryLocationID>", xml)
        Assert.DoesNotContain("<RollingReferences>&lt;", xml)
    End Sub

    Private Sub GivenCuttingPlans()
        ' Allocations 1 and 2 (6000 and 12000 long) each own one item listing, 10 and 11, all
        ' under nest 12.
        Given("p_obj_contractnesting_uncutting_getcuttingplans", T("Table", "NestingResultAllocationID,Quantity,Length", 1, 1, 6000.0, 2, 1, 12000.0),
              T("Table1", "NestingResultItemListingID,NestingResultAllocationID", 10, 1, 11, 2), T("Table2", "NestingResultID", 12))
    End Sub

    <Fact>
    Public Sub CON18_NestIsReversed()
        GivenCuttingPlans()
        Dim uncut As New ContractNestingUnCut(User, Url)
        ' The picked row has no lot-item ID, sequence 44 and mark item 9.
        Dim source As DataSet = Data(T("Picked", "ContractMarkPhaseLotItemID,SequenceID,MarkItemID", DBNull.Value, 44, 9))

        Dim plans As DataSet = uncut.GetCuttingPlans(source)
        ' Only SequenceID 44 is sent; the lot-item ID and the mark-item column are left out.
        Assert.Equal("<NewDataSet>" & Environment.NewLine & "  <Table>" & Environment.NewLine & "    <SequenceID>44</SequenceID>" & Environment.NewLine & "  </Table>" & Environment.NewLine & "</NewDataSet>", LastCall("p_obj_contractnesting_uncutting_getcuttingplans")("XML"))
        ' Allocation 1 links to its one item listing through ItemSource, and each listing gets an
        ' Uncut column that starts False.
        Assert.Single(plans.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource"))
        Assert.False(CBool(plans.Tables("NestingResultItemListing").Rows(0)("Uncut")))

        plans.Tables("NestingResultAllocation").Rows(0)("Uncut") = True
        plans.Tables("NestingResultAllocation").Rows(1)("Uncut") = True
        ' The required stock and item lists place listing 11 on length 2.
        Dim required As DataSet = Data(T("StockListing", "AvailableLengthsID,Accept,StockID,Cost,Items,ItemID,Length,Quantity,EstimateCuttingTime,NRAAux1,NRAAux2,NRAAux3", 2, True, 1, 1.0, 1, 3, 6000.0, 1, 0.0, "", "", ""),
                                       T("ItemListing", "AvailableLengthsID,ItemListingID,StockID,Length,ItemID,EstimateCuttingTime,NRIAux1,NRIAux2,NRIAux3", 2, 11, 1, 3000.0, 3, 0.0, "", "", ""))
        uncut.Uncut(plans, required, 1, 2, True)
        Dim sent = LastCall("p_obj_contractnesting_uncutting_uncut")
        ' Allocation 1 goes out as a complete cut bar without its Length column. Allocation 2 does
        ' not, while its listing 11 appears among the part cut bars.
        Assert.Contains("<NestingResultAllocationID>1</NestingResultAllocationID>", sent("CompleteCutBars"))
        Assert.DoesNotContain("<NestingResultAllocationID>2</NestingResultAllocationID>", sent("CompleteCutBars"))
        Assert.DoesNotContain("Length", sent("CompleteCutBars"))
        Assert.Contains("<NestingResultItemListingID>11</NestingResultItemListingID>", sent("PartCutBars"))
        ' The recovery option, recover-bar value and un-issue flag are sent as "1", "2" and "1".
        Assert.Equal({"1", "2", "1"}, {sent("RecoveryOption"), sent("RecoverCompleteBar"), sent("UnIssueMarkItems")})
    End Sub

    <Fact>
    Public Sub CON18_WithNoPickedRowsEveryColumnIsSent()
        GivenCuttingPlans()
        ' With no picked rows the XML is an empty "<NewDataSet />", and the third returned set is
        ' NestingResult.
        Dim source As DataSet = Data(New DataTable("Picked"))
        source.Tables(0).Columns.Add("SequenceID")
        source.Tables(0).Columns.Add("Mark")
        Dim plans As DataSet = New ContractNestingUnCut(User, Url).GetCuttingPlans(source)
        Assert.Equal("NestingResult", plans.Tables(2).TableName)
        Assert.Equal("<NewDataSet />", LastCall("p_obj_contractnesting_uncutting_getcuttingplans")("XML"))
    End Sub

End Class
