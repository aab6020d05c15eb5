Imports System.IO
Imports VelveTra.Estimating
Imports Xunit

' EST-01 to EST-14: estimating through the database stand-in.
Public Class EstimateTests
    Inherits StandInTest

    ''' <summary>
    ''' GUID text is passed to every CAD listing call in EST03 and is expected back unchanged in
    ''' their SessionGUID parameters.
    ''' </summary>
    Private Const Session As String = "5f0c7f3e-0000-4000-8000-000000000002"

    <Fact>
    Public Sub EST01_EstimatesAreReadSearchedAndNamed()
        Dim estimate As New Estimate(User, Url)
        ' The insert carries an Estimate_Meta table alongside Estimate. Reading it back must give
        ' a DataSet named EstimateObject whose Estimate table keeps the inserted name.
        Dim id As Integer = estimate.Insert(Data(T("Estimate", "Name", "E-100"), T("Estimate_Meta", "X", 1)))
        Assert.Equal("EstimateObject", estimate.GetByID(id).DataSetName)
        Assert.Equal("E-100", estimate.GetByID(id).Tables("Estimate").Rows(0)("Name"))

        ' The canned row holds name E-1* and rows 5, the same values as in the search array. The
        ' search result table is expected renamed Estimate.
        Given("p_obj_estimate_search_lite", T("Found", "name,rows,Name2", "E-1*", 5, "E-100"))
        Dim found As DataSet = estimate.StruCadLiteSearch(New Object() {5, DBNull.Value, "E-1*"})
        Assert.Equal("Estimate", found.Tables(0).TableName)
        Assert.Equal("E-100", found.Tables(0).Rows(0)("Name2"))
        ' The id parameter is expected to arrive as null for this search.
        Assert.Null(LastCall("p_obj_estimate_search_lite")("id"))

        ' GetNextEstimateName takes its answer from the second table, which lists a default per
        ' column. The Name row's default, E-101, is returned, while the first table's Name is
        ' null.
        Given("p_obj_estimate_getbyid", T("Table", "id,Name", 0, DBNull.Value), T("Table1", "ColumnName,Default", "Notes", DBNull.Value, "Name", "E-101"))
        Assert.Equal("E-101", estimate.GetNextEstimateName())
    End Sub

    <Fact>
    Public Sub EST02_EstimatesAreCreatedAndSavedAsNew()
        ' Two rows let one canned result serve both inserts: Insert("E-200", ...) must return
        ' NewID 21, and StruCadLiteInsert("Lite", ...) NewID 22, in each case the row whose Name
        ' matches.
        Given("p_obj_estimate_insert_alt", T("R", "NewID,Name", 21, "E-200", 22, "Lite"))
        Given("p_obj_estimate_saveasnew", T("R", "NewID,id", 23, 21))
        Dim estimate As New Estimate(User, Url)
        Assert.Equal(21, estimate.Insert("E-200", 1, 2, 0, "Shed"))
        Dim created = LastCall("p_obj_estimate_insert_alt")
        ' The call records FittingsMode 2 and Description Shed from the arguments, and
        ' UsageEnabled and FacilityID both arrive as "1". StruCadLiteInsert then uses the same
        ' procedure with UsageEnabled "0" and its XML.
        Assert.Equal({"1", "2", "Shed", "1"}, {created("UsageEnabled"), created("FittingsMode"), created("Description"), created("FacilityID")})
        Assert.Equal(22, estimate.StruCadLiteInsert("Lite", "<Items/>"))
        Assert.Equal({"0", "<Items/>"}, {LastCall("p_obj_estimate_insert_alt")("UsageEnabled"), LastCall("p_obj_estimate_insert_alt")("XML")})
        ' SaveAsNew for source estimate 21 returns NewID 23, from the row whose id is 21.
        Assert.Equal(23, estimate.SaveAsNew("E-201", 21, Data(T("Estimate", "Name", "E-201"))))
    End Sub

    <Fact>
    Public Sub EST03_CadListingIsImportedIntoAnEstimate()
        Given("p_obj_estimate_cadlisting_parse", T("Table", "EstimateID,Mark", 21, "B1"))
        Given("p_obj_estimate_cadlisting_get", T("Table", "ID,Mark", 21, "B1"))
        Dim estimate As New Estimate(User, Url)
        Dim listing As DataSet = Data(T("CAD", "Mark", "B1"))
        ' Parsing returns the listing under the table name EstimateCADListing, and CADListingGet
        ' is expected to use the same name.
        Assert.Equal("B1", estimate.CADListingParse(listing, 21, 3, Session).Tables("EstimateCADListing").Rows(0)("Mark"))
        Assert.Equal("EstimateCADListing", estimate.CADListingGet(21, Session).Tables(0).TableName)
        estimate.CADListingPerformPlateLogic(21, Session)
        estimate.CADListingLoad(listing, Session)
        estimate.CADListingCreateEstimate(listing, "E-300", 1, True, 2, Session)
        ' CADListingLoad must make exactly one load call, sending PersistCrossReferences as "1";
        ' Single fails if the procedure was called more than once.
        Assert.Equal("1", CallsTo("p_obj_estimate_cadlisting_load").Single()("PersistCrossReferences"))
        Dim created = LastCall("p_obj_estimate_cadlisting_createestimate")
        ' CADListingCreateEstimate(listing, "E-300", 1, True, 2, Session) records Name E-300 and
        ' LabourMatrix 2. EstimateType and FittingsMode both arrive as "1", from the 1 and the
        ' True.
        Assert.Equal({"E-300", "1", "1", "2", Session}, {created("Name"), created("EstimateType"), created("FittingsMode"), created("LabourMatrix"), created("SessionGUID")})
        estimate.CADListingDelete(21, Session, True)
        ' CADListingDelete sends its True flag as NewEstimate "1".
        Assert.Equal({"21", "1", Session}, {LastCall("p_obj_estimate_cadlisting_delete")("ID"), LastCall("p_obj_estimate_cadlisting_delete")("NewEstimate"), LastCall("p_obj_estimate_cadlisting_delete")("SessionGUID")})
    End Sub

    <Fact>
    Public Sub EST04_EstimatesAreCalculatedPricedAndNested()
        Given("p_obj_estimate_calculate", T("Total", "id,Value", 21, 1500.0))
        Given("p_obj_estimate_get_review_unitprices", T("Price", "id,Item,Rate", 21, "IPE200", 0.9))
        Given("p_obj_estimate_getbyid_summary", T("Summary", "id,Weight", 21, 12.5, 22, 1.0, 22, 2.0))
        Given("p_obj_estimate_get_nesting_inputs", T("Input", "id,subsectionid,Item", 21, 0, "IPE200", 21, 4, "HEA100"))
        Given("p_obj_estimate_get_nesting_results", T("Result", "id,Bars", 21, 3))
        Dim estimate As New Estimate(User, Url)

        ' Calculate returns the calculate procedure's result, here Value 1500.
        Assert.Equal(1500.0, estimate.Calculate(21).Tables(0).Rows(0)("Value"))
        ' StruCadLiteCalculate reuses the calculate procedure, with PersistMaterialPrices "1", p1
        ' "4" and the rates XML as CheckRatesXML.
        estimate.StruCadLiteCalculate(21, "<Rates/>")
        Dim lite = LastCall("p_obj_estimate_calculate")
        Assert.Equal({"1", "4", "<Rates/>"}, {lite("PersistMaterialPrices"), lite("p1"), lite("CheckRatesXML")})
        ' The weight, area and value calculation goes through the itemlisting_all procedure for
        ' the same estimate.
        estimate.StruCadLiteCalculateWeightAreaValue(21)
        Assert.Equal("21", LastCall("p_obj_estimate_calculate_itemlisting_all")("id"))
        Assert.Equal(0.9, estimate.GetReviewPrices(21).Tables(0).Rows(0)("Rate"))
        ' The summary has one row for id 21 and two for id 22. GetByID_Summary returns the single
        ' row for 21 and Nothing for 22, so a duplicated id gives no row rather than the first
        ' one.
        Assert.Equal(12.5, estimate.GetByID_Summary(21)("Weight"))
        Assert.Null(estimate.GetByID_Summary(22))
        ' The inputs hold a subsection 0 row and a subsection 4 row; asking for subsection 4 must
        ' give just HEA100.
        Assert.Equal("HEA100", estimate.GetNestingInputs(21, 4).Tables(0).Rows.Cast(Of DataRow)().Single()("Item"))
        Assert.Equal(3, estimate.GetNestingResults(21).Tables(0).Rows(0)("Bars"))
    End Sub

    <Fact>
    Public Sub EST05_FacilityItemsAreRemoved()
        ' Each object uses its own remove-by-facility procedure, sending the ID and the facility
        ' in argument order.
        Call New Estimate(User, Url).RemoveItemsByFacility(21, 2)
        Call New EstimateAssembly(User, Url).RemoveItemsByFacility(31, 3)
        Assert.Equal({"21", "2"}, {LastCall("p_obj_estimate_remove_items_by_facility")("ID"), LastCall("p_obj_estimate_remove_items_by_facility")("FacilityID")})
        Assert.Equal({"31", "3"}, {LastCall("p_obj_estimateassembly_remove_items_by_facility")("ID"), LastCall("p_obj_estimateassembly_remove_items_by_facility")("FacilityID")})
    End Sub

    <Fact>
    Public Sub EST06_EnquiriesAreMaintained()
        Dim enquiry As New Enquiry(User, Url)
        ' Notes is DBNull in the inserted row and is expected to reach the insert procedure as an
        ' empty string.
        Dim id As Integer = enquiry.Insert(Data(T("Enquiry", "Name,Notes", "Q-1", DBNull.Value)))
        Assert.Equal("", LastCall("p_obj_enquiry_insert")("Notes"))
        Dim record As DataSet = Data(T("Enquiry", "EnquiryID,Name,Notes", id, "Q-1", "Call back"))
        ' Update sends the new Notes, and the stored enquiry record for that id then holds them.
        enquiry.Update(record)
        Assert.Equal("Call back", LastCall("p_obj_enquiry_update")("Notes"))
        Assert.Equal("Call back", StandIn.Store.Records("enquiry")(id).Tables(0).Rows(0)("Notes"))

        ' GetNextName works like GetNextEstimateName: the first table's Name is null, so the Name
        ' default from the second table, Q-2, is returned.
        Given("p_obj_enquiry_getbyid", T("Table", "Name", DBNull.Value), T("Table1", "ColumnName,Default", "Name", "Q-2"))
        Assert.Equal("Q-2", enquiry.GetNextName())
        Given("p_obj_enquiry_childenquiries_withadjustedvalues", T("Child", "ID,Value", id, 10.0))
        Assert.Equal(10.0, enquiry.ChildEnquiriesWithAdjustedValues(id).Tables(0).Rows(0)("Value"))
    End Sub

    <Fact>
    Public Sub EST07_SubsectionsAreSetCopiedAndListed()
        Given("p_obj_estimate_subsection_copy", T("R", "NewID,SourceSubsectionID", 44, 4))
        Given("p_obj_estimate_subsection_get_extras", Numbered(2))
        Given("p_obj_estimate_subsection_get_itemlisting", T("Item", "id,Item", 4, "IPE200"), T("Meta", "X", 1))
        Given("p_obj_estimate_subsection_get_itemlisting_lite", T("Item", "id,Item", 4, "IPE200"), T("Meta", "X", 1))
        Dim subsection As New EstimateSubSection(User, Url)

        subsection.AddSubsectionSet(21, 6)
        Assert.Equal("6", LastCall("p_obj_estimate_subsection_set")("SubsectionSetID"))
        ' CopySubsection returns the canned NewID 44. A unit argument of 0 is sent as a null
        ' UnitID, while 7 is sent as "7".
        Assert.Equal(44, subsection.CopySubsection(21, 4, "Roof", 2.0, "copy", 0, 1))
        Assert.Null(LastCall("p_obj_estimate_subsection_copy")("UnitID"))
        subsection.CopySubsection(21, 4, "Roof", 2.0, "copy", 7, 0)
        Assert.Equal("7", LastCall("p_obj_estimate_subsection_copy")("UnitID"))
        ' GetExtras renames its two result tables EstimateExtra and EstimateExtra_Meta.
        Assert.Equal({"EstimateExtra", "EstimateExtra_Meta"}, Names(subsection.GetExtras(4)))
        ' The listing procedure's Item table comes back as ItemListing, and the lite variant is
        ' named EstimateSubSectionObject.
        Assert.Equal("IPE200", subsection.GetItemListing(4).Tables("ItemListing").Rows(0)("Item"))
        Assert.Equal("EstimateSubSectionObject", subsection.GetItemListing_Lite(4).DataSetName)
        ' MoveToSubsection sends the target subsection and the XML, and DeleteItemExtras sends the
        ' extra's name as ExtraName.
        subsection.MoveToSubsection(5, "<Items/>")
        subsection.DeleteItemExtras(5, "Paint")
        Assert.Equal({"5", "<Items/>"}, {LastCall("p_obj_estimate_itemlisting_move_to_subsection")("EstimateSubsectionID"), LastCall("p_obj_estimate_itemlisting_move_to_subsection")("XML")})
        Assert.Equal("Paint", LastCall("p_obj_estimate_subsection_delete_item_extras")("ExtraName"))
    End Sub

    <Fact>
    Public Sub EST08_ExtrasAreAddedCopiedAndRated()
        Given("p_obj_estimate_extra_get_item_rates", T("Table", "Item,Rate", "IPE200", 2.5))
        Dim extra As New EstimateExtra(User, Url)
        ' AddExtraGroup(21, 3, 4, 0, True) takes the estimate first but sends 3 as ExtraGroupID.
        ' ItemListingID 0 is sent as "0" rather than null, and FinalExtra True as "1".
        extra.AddExtraGroup(21, 3, 4, 0, True)
        Dim added = LastCall("p_obj_estimate_extragroup_add")
        Assert.Equal({"3", "21", "4", "0", "1"}, {added("ExtraGroupID"), added("EstimateID"), added("EstimateSubSectionID"), added("ItemListingID"), added("FinalExtra")})
        extra.SubSectionCopyExtra(21, 4, 5)
        Assert.Equal("5", LastCall("p_obj_estimate_subsection_copy_extras")("TargetSubsectionID"))
        ' Item extra rates come back in a table named ItemExtraRate.
        Assert.Equal(2.5, extra.GetItemExtraRates(Data(T("Item", "ItemID", 3))).Tables("ItemExtraRate").Rows(0)("Rate"))
    End Sub

    <Fact>
    Public Sub EST09_ItemListingLinesWithExtrasFittingsAndAssemblies()
        Given("p_obj_estimate_itemlisting_get_extras", Numbered(2))
        Given("p_obj_estimate_itemlisting_get_fittings", Numbered(2))
        Given("p_obj_estimate_itemlisting_getbyid_lite", T("Item", "id,Item", 7, "IPE200"), T("Meta", "X", 1))
        Given("p_obj_estimate_itemlisting_saveasnew", T("R", "NewID", 70))
        Given("p_obj_estimate_itemlisting_assembly_add", T("R", "NewID,Name", 71, "A1"))
        Given("p_obj_estimate_itemlisting_assembly_get", T("Assembly", "ItemListingID,Name", 7, "A1"))
        Given("p_obj_estimate_itemlisting_assembly_update", T("R", "Updated,AssemblyName", 1, "A2"))
        Dim listing As New EstimateItemListing(User, Url)

        ' The extras and the fittings of a listing line each come back as a named pair of data and
        ' meta tables.
        Assert.Equal({"EstimateExtra", "EstimateExtra_Meta"}, Names(listing.GetExtras(7)))
        Assert.Equal({"EstimateItemFitting", "EstimateItemFitting_Meta"}, Names(listing.GetItemFittings(7)))
        Assert.Equal("IPE200", listing.GetItemListingByID_Lite(7).Tables("ItemListing").Rows(0)("Item"))
        ' SaveAsNew and AddAssembly return NewID from the canned row, and UpdateAssembly returns
        ' the Updated value, 1.
        Assert.Equal(70, listing.SaveAsNew(Data(T("ItemListing", "Item", "IPE200"))))
        Assert.Equal(71, listing.AddAssembly(4, 2, "A1", "Frame", 3))
        Assert.Equal("A1", listing.GetAssembly(7).Tables("Assembly").Rows(0)("Name"))
        Assert.Equal(1, listing.UpdateAssembly("g-1", "A2", "Frame", 4))

        Dim lines As DataSet = Data(T("ItemListing", "ItemListingID,ItemID,Item,Quantity", 7, 3, "IPE200", 2))
        ' InsertExtras must drop the Quantity column from the lines XML while keeping ItemID, and
        ' must leave the EstimateExtra_Meta table out of NewItemExtra.
        listing.InsertExtras(lines, Data(T("EstimateExtra", "Name", "Paint"), T("EstimateExtra_Meta", "X", 1)))
        Dim inserted = LastCall("p_obj_estimate_itemlisting_insert_extras")
        Assert.DoesNotContain("Quantity", inserted("xml"))
        Assert.Contains("<ItemID>3</ItemID>", inserted("xml"))
        Assert.DoesNotContain("EstimateExtra_Meta", inserted("NewItemExtra"))
        ' DeleteExtras sends the same lines as XML, which contains ItemListingID 7.
        listing.DeleteExtras(lines)
        Assert.Contains("<ItemListingID>7</ItemListingID>", LastCall("p_obj_estimate_itemlisting_delete_extras")("xml"))
        ' AddFittingGroup(7, 2, 5) sends 2 as FittingGroupID, 7 as ItemListingID and 5 as
        ' Quantity.
        Call New EstimateItemFitting(User, Url).AddFittingGroup(7, 2, 5)
        Assert.Equal({"2", "7", "5"}, {LastCall("p_obj_estimate_fittinggroup_add")("FittingGroupID"), LastCall("p_obj_estimate_fittinggroup_add")("ItemListingID"), LastCall("p_obj_estimate_fittinggroup_add")("Quantity")})

        ' An insert followed by Delete must leave the estimate_itemlisting store empty.
        Dim id As Integer = listing.Insert(Data(T("ItemListing", "Item", "HEA100")))
        listing.Delete(id)
        Assert.Empty(StandIn.Store.Records("estimate_itemlisting"))
    End Sub

    <Fact>
    Public Sub EST10_ItemUsagesProcessesSupplierAndFittingPercentages()
        Given("p_obj_estimate_itemlisting_getitemusages", T("Usage", "ItemID,FacilityID,Usage", 3, 1, "Beam"))
        Given("p_obj_estimate_itemlisting_getusageprocesses", T("Process", "ItemUsageID,ItemID,Process", 5, 3, "Saw"))
        ' Item 3 has one supplier row but item 4 has two. ItemGetEstimateSupplier returns the lone
        ' row for item 3 and Nothing for item 4.
        Given("p_obj_estimate_itemlisting_getsupplier", T("Supplier", "ItemID,EstimateSupplier,Name", 3, 2, "Steel Ltd", 4, 2, "A", 4, 2, "B"))
        Given("p_obj_estimate_itemlisting_getusagefittingpercentages", T("Fitting", "ItemUsageID,Percent", 5, 12.0))
        Dim listing As New EstimateItemListing(User, Url)

        ' The usage and process methods return a DataTable rather than a DataSet, so rows are read
        ' from it directly.
        Assert.Equal("Beam", listing.ItemGetItemUsages(3).Rows(0)("Usage"))
        Assert.Equal("Saw", listing.GetItemUsageProcesses(5, 3, 6000, 0).Rows(0)("Process"))
        Assert.Equal("Steel Ltd", listing.ItemGetEstimateSupplier(3, 2)("Name"))
        Assert.Null(listing.ItemGetEstimateSupplier(4, 2))
        Assert.Equal(12.0, listing.GetFittingProperties(5, 6000)("Percent"))
        ' The assembly item reads usages and processes through the same procedures as the listing,
        ' so it sees the same canned rows.
        Dim assemblyItem As New EstimateAssemblyItem(User, Url)
        Assert.Equal("Beam", assemblyItem.GetItemUsages(3).Rows(0)("Usage"))
        Assert.Equal("Saw", assemblyItem.GetItemUsageProcesses(5, 3, 6000, 0).Rows(0)("Process"))
        ' With the usages result replaced by Numbered(2), ItemGetItemUsages is expected to return
        ' Nothing.
        Given("p_obj_estimate_itemlisting_getitemusages", Numbered(2))
        Assert.Null(listing.ItemGetItemUsages(3))
    End Sub

    <Fact>
    Public Sub EST11_AssembliesAndAssemblyItems()
        Given("p_obj_estimateassembly_get_estimateassemblyitems", T("Table", "id,Item", 31, "IPE200"))
        Given("p_obj_estimateassembly_save_as_new", T("R", "NewID", 32))
        Given("p_obj_estimateassemblyitem_get_extras", Numbered(2))
        Given("p_obj_estimateassemblyitem_get_fittings", Numbered(2))
        Given("p_obj_estimateassemblyitem_save_as_new", T("R", "NewID", 33))
        ' Added 1 pairs with FittingGroupID 2 and Added 0 with 9, so AddFittingGroup returns True
        ' for group 2 and False for group 9.
        Given("p_obj_estimateassemblyitemfittinggroup_insert", T("R", "Added,FittingGroupID", 1, 2, 0, 9))
        Given("p_obj_estimateassemblyitemfitting_save_as_new", T("R", "NewID", 34))
        Dim assembly As New EstimateAssembly(User, Url)
        Assert.Equal("IPE200", assembly.GetEstimateAssemblyItems(31).Tables("EstimateAssemblyItem").Rows(0)("Item"))
        ' 40000 is above the 16-bit limit of 32767, and it must still be sent intact as "40000".
        Dim largeID As Integer = 40000
        assembly.GetEstimateAssemblyItems(largeID)
        Assert.Equal("40000", LastCall("p_obj_estimateassembly_get_estimateassemblyitems")("id"))
        Assert.Equal(32, assembly.SaveAsNew(Data(T("EstimateAssembly", "Name", "Frame"))))
        Dim item As New EstimateAssemblyItem(User, Url)
        Assert.Equal({"EstimateAssemblyItemExtra", "EstimateAssemblyItemExtra_Meta"}, Names(item.GetExtras(5)))
        ' GetFittings names its result DataSet EstimateAssemblyItemObject.
        Assert.Equal("EstimateAssemblyItemObject", item.GetFittings(5).DataSetName)
        Assert.Equal(33, item.SaveAsNew(Data(T("EstimateAssemblyItem", "Item", "IPE200"))))
        Dim fitting As New EstimateAssemblyItemFitting(User, Url)
        Assert.True(fitting.AddFittingGroup(5, 2, 4))
        Assert.False(fitting.AddFittingGroup(5, 9, 4))
        Assert.Equal(34, fitting.SaveAsNew(Data(T("EstimateAssemblyItemFitting", "Name", "Cleat"))))
    End Sub

    <Fact>
    Public Sub EST12_ExtrasGroupsFittingsProcessesAndSets()
        Given("p_obj_extra_getextratypes_search", T("Table", "Type", "Paint"))
        Given("p_obj_extra_getcalculationtypes_search", T("Table", "Type", "Per tonne"))
        Dim extra As New Extra(User, Url)
        ' The extra type and calculation type lookups come back as the tables ExtraTypes and
        ' CALCULATIONTYPE.
        Assert.Equal("Paint", extra.GetExtraTypesEx().Tables("ExtraTypes").Rows(0)("Type"))
        Assert.Equal("Per tonne", extra.GetCalculationTypesEx().Tables("CALCULATIONTYPE").Rows(0)("Type"))

        ' Six objects run the generic insert, read and delete, after which the fittinggroup store
        ' is checked to be empty.
        For Each record As Base.BaseBusinessObject In New Base.BaseBusinessObject() {extra, New ExtraGroup(User, Url), New Fitting(User, Url), New FittingGroup(User, Url), New Process(User, Url), New EstimateAssemblyItemExtra(User, Url)}
            Dim id As Integer = record.Insert(Data(T(record.GetBusinessObjectName, "Name", "R1")))
            Assert.Equal("R1", record.GetByID(id).Tables(record.GetBusinessObjectName).Rows(0)("Name"))
            record.Delete(id)
        Next
        Assert.Empty(StandIn.Store.Records("fittinggroup"))
        ' The two exported rows differ in SetTypeID. Export(2) must return only the XML of the
        ' type 2 row, wrapped in a root element.
        Given("p_obj_estimatesubsectionset_export", T("X", "XML,SetTypeID", "<Set>Roof</Set>", 2, "<Set>Wall</Set>", 3))
        Assert.Equal("<root><Set>Roof</Set></root>", New SubsectionSet(User, Url).Export(2))
    End Sub

    <Fact>
    Public Sub EST13_PriceMatrixAndItemExtraRates()
        ' The two prices for item 4 differ by gradeid: 700 for grade 2 and 720 for grade 3. Table5
        ' carries the user defined columns.
        Given("p_obj_itempricematrix_getbyid", T("Table", "id,gradeid,Price", 4, 2, 700.0, 4, 3, 720.0), T("Table1", "X", 1), T("Table2", "X", 1), T("Table3", "X", 1), T("Table4", "X", 1), T("Table5", "Column", "Galv"))
        Given("p_obj_itempricematrix_get_user_defined_item_extras", T("Table", "Extra", "Galv"))
        Given("p_obj_item_extra_rates_export", T("X", "XML", "<ItemExtraRates><Rate>1</Rate></ItemExtraRates>"))
        Dim matrix As New ItemPriceMatrix(User, Url)

        ' A third argument of 3 narrows the matrix to grade 3, leaving one row, while without it
        ' both rows come back. The result is named PriceMatrixObject, with Table5 renamed
        ' UserDefinedColumns.
        Dim prices As DataSet = matrix.GetItemPriceMatrix(4, 1, 3)
        Assert.Equal("PriceMatrixObject", prices.DataSetName)
        Assert.Equal(720.0, prices.Tables("PriceMatrix").Rows.Cast(Of DataRow)().Single()("Price"))
        Assert.Equal("Galv", prices.Tables("UserDefinedColumns").Rows(0)("Column"))
        Assert.Equal(2, matrix.GetItemPriceMatrix(4, 1).Tables("PriceMatrix").Rows.Count)
        ' Update keeps the AdditionWeight_Meta table in the XML it sends, and passes its second
        ' argument as FacilityID.
        matrix.Update(Data(T("PriceMatrix", "Price", 710.0), T("AdditionWeight_Meta", "X", 1)), 2)
        Assert.Contains("AdditionWeight_Meta", LastCall("p_obj_itempricematrix_update")("XML"))
        Assert.Equal("2", LastCall("p_obj_itempricematrix_update")("FacilityID"))
        ' fromgradeid 2 and togradeid 3 come from the second and third arguments, and the boolean
        ' flags travel as "1" or "0".
        matrix.CopyGradePrices(4, 2, 3, True, False, True, False, True, False, True, False)
        Dim copied = LastCall("p_obj_itempricematrix_copygradeprices")
        Assert.Equal({"2", "3", "1", "0", "1"}, {copied("fromgradeid"), copied("togradeid"), copied("stockist"), copied("mill"), copied("BOQstockist")})
        Assert.Equal("Galv", matrix.GetUserDefinedItemExtras().Tables("UserDefinedItemExtra").Rows(0)("Extra"))
        matrix.UpdateUserDefinedItemExtras(Data(T("UserDefinedItemExtra", "Extra", "Paint")))
        Assert.Contains("Paint", LastCall("p_obj_itempricematrix_update_user_defined_item_extras")("xml"))
        ' ExportItemExtraRates returns the exported XML text.
        Assert.Contains("<Rate>1</Rate>", matrix.ExportItemExtraRates())

        ' The import file holds two ItemExtraRates elements, for items 3 and 4. Both must go in a
        ' single procedure call and produce two stored records.
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Rates><ItemExtraRates><ItemID>3</ItemID></ItemExtraRates><ItemExtraRates><ItemID>4</ItemID></ItemExtraRates></Rates>")
        Assert.True(matrix.ImportItemExtraRates(file, 2))
        Assert.Single(CallsTo("p_obj_item_extra_rates_import"))
        Assert.Equal(2, StandIn.Store.Records("item_extra_rates").Count)
    End Sub

    <Fact>
    Public Sub EST14_ItemUsagesAreCopiedCreatedAndFound()
        Given("p_obj_itemusage_getby_itemid", T("Usage", "id,Name", 3, "Beam"))
        Given("p_obj_itemusage_search_ex", T("Table", "name,p1,Name2", "B*", "*", "Beam"))
        Dim usage As New ItemUsage(User, Url)
        ' Copying a usage onto itself, with source and target both 5, makes no procedure call at
        ' all.
        usage.BatchUpdate_CopyUsage(5, 5, True, True, True)
        Assert.Empty(StandIn.Store.Calls)
        ' CopyFittings is "0", matching the fourth argument, the only False.
        usage.BatchUpdate_CopyUsage(6, 5, True, False, True)
        Assert.Equal({"6", "5", "0"}, {LastCall("p_obj_itemusage_batchupdate_copyusage")("TargetItemUsageID"), LastCall("p_obj_itemusage_batchupdate_copyusage")("SourceItemUsageID"), LastCall("p_obj_itemusage_batchupdate_copyusage")("CopyFittings")})
        ' CreateFittingsPercentages is "0", matching the last flag, the only False.
        usage.BatchUpdate_CreateUsage(3, 5, "Column", True, True, False)
        Assert.Equal({"3", "Column", "0"}, {LastCall("p_obj_itemusage_batchupdate_createusage")("TargetItemID"), LastCall("p_obj_itemusage_batchupdate_createusage")("UsageName"), LastCall("p_obj_itemusage_batchupdate_createusage")("CreateFittingsPercentages")})
        ' GetByItemID names its DataSet ItemUsageObject.
        Dim byItem As DataSet = usage.GetByItemID(3)
        Assert.Equal("ItemUsageObject", byItem.DataSetName)
        Assert.Equal("Beam", byItem.Tables(0).Rows(0)("Name"))
        ' The search array mixes DBNull and an empty string. The canned row's name B* matches the
        ' pattern, and p2 is expected to arrive as null.
        Dim found As DataSet = usage.Search_Ex(New Object() {DBNull.Value, DBNull.Value, "B*", "", DBNull.Value})
        Assert.Equal("Beam", found.Tables(0).Rows(0)("Name2"))
        Assert.Null(LastCall("p_obj_itemusage_search_ex")("p2"))
    End Sub

End Class
