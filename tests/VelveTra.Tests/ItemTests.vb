Imports System.IO
Imports VelveTra.Item
Imports Xunit
Imports StockItem = VelveTra.Item.Item

' ITEM-01 to ITEM-12: items, stock and sections through the database stand-in.
Public Class ItemTests
    Inherits StandInTest

    ''' <summary>
    ''' A fixed session GUID keys the supplier work area in ITEM11, and it is echoed back in every
    ''' call there.
    ''' </summary>
    Private Const Session As String = "5f0c7f3e-0000-4000-8000-000000000003"

    <Fact>
    Public Sub ITEM01_StockItemsAreMaintained()
        ' HasSuppliers is set before Insert so that the flag reaches the insert call as "1".
        Dim item As New StockItem(User, Url) With {.HasSuppliers = True}
        ' Notes is DBNull here, and the ItemSupplier table travels with the item in the same
        ' insert.
        Dim id As Integer = item.Insert(Data(T("Item", "Name,Notes", "IPE200", DBNull.Value), T("ItemSupplier", "SupplierID", 4)))
        ' The DBNull Notes is expected to arrive as an empty string, not as null.
        Assert.Equal({"", "1"}, {LastCall("p_obj_item_insert")("Notes"), LastCall("p_obj_item_insert")("HasSuppliers")})
        item.Update(Data(T("Item", "ItemID,Name", id, "IPE200A")))
        ' The update table has no Notes column, yet Notes still goes as ""; the stored record must
        ' show the new name.
        Assert.Equal({"", "IPE200A"}, {LastCall("p_obj_item_update")("Notes"), StandIn.Store.Records("item")(id).Tables("Item").Rows(0)("Name").ToString()})
        ' The second argument 1 is expected to reach the procedure as ExcludeSystemSuppliers "1".
        item.BatchUpdate(Data(T("Item", "ItemID", id)), 1)
        ' The suppliers 4 and 5 map to OriginalSupplier and NewSupplier in that order.
        item.CopySupplierLengths(Data(T("Item", "ItemID", id)), 4, 5)
        ' The item id is passed separately from the lengths and must arrive as ItemID.
        item.NestingWizardItemBatchUpdate(Data(T("Length", "Length", 12000.0)), id)
        Assert.Equal("1", LastCall("p_obj_item_batchupdate")("ExcludeSystemSuppliers"))
        Assert.Equal({"4", "5"}, {LastCall("p_obj_item_copysupplierlengths")("OriginalSupplier"), LastCall("p_obj_item_copysupplierlengths")("NewSupplier")})
        Assert.Equal(id.ToString(), LastCall("p_obj_item_batchupdate_nesting_wizard")("ItemID"))

        ' The reply maps names to ids, and it includes a name with an apostrophe to check that
        ' quoting survives the round trip.
        Given("p_obj_item_check_items_exist", T("Table", "Name,ItemID", "IPE 200", 7, "O'Brien", 8))
        ' The first row already has ItemID 3; the other two have null ids that must be filled from
        ' the reply.
        Dim picked As DataSet = Data(T("Picked", "SourceItemCrossReference,ItemID,Quantity", "HEA100", 3, 1, "IPE 200", DBNull.Value, 2, "O'Brien", DBNull.Value, 1))
        ' CheckItemsExist changes the passed DataSet in place and its return is not used.
        item.CheckItemsExist(picked)
        ' The ids are matched by SourceItemCrossReference against the reply's Name: HEA100 keeps
        ' 3, "IPE 200" gets 7, "O'Brien" gets 8.
        Assert.Equal({"3", "7", "8"}, picked.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemID").ToString()).ToArray())
        ' The XML sent must carry the name as an element but leave out the Quantity column.
        Dim sent As String = LastCall("p_obj_item_check_items_exist")("XML")
        Assert.Contains("<Name>IPE 200</Name>", sent)
        Assert.DoesNotContain("Quantity", sent)
    End Sub

    <Fact>
    Public Sub ITEM02_ItemsAreLookedUp()
        Given("p_obj_item_getbyid_ex", T("Item", "id,Name", 3, "IPE200"))
        Given("p_obj_item_get_steelpicker_sectionsize", T("Size", "id,Size", 2, "200"))
        Given("p_obj_item_get_steelpicker_grade", T("Grade", "id,SectionSize,ItemID,Grade", 2, "200", 0, "S355"))
        Given("p_obj_item_get_alternategrades", T("Alt", "id,Grade", 3, "S275"))
        Given("p_obj_item_get_linear", T("R", "NonLinear", 0))
        Dim item As New StockItem(User, Url)
        ' ItemGetExtended returns the first row for a known id, and Nothing when the reply has no
        ' row for that id, as with 4.
        Assert.Equal("IPE200", item.ItemGetExtended(3)("Name"))
        Assert.Null(item.ItemGetExtended(4))
        Assert.Equal("200", item.ItemGetSteelPickerSectionSize(2).Tables(0).Rows(0)("Size"))
        Assert.Equal("S355", item.ItemGetSteelPickerGrade(2, "200").Tables(0).Rows(0)("Grade"))
        Assert.Equal("S275", item.GetAlternateGradeItems(3).Tables(0).Rows(0)("Grade"))
        ' A NonLinear value of 0 reads as linear, so this is True; the 2 set next must give False.
        Assert.True(item.CheckForLinear(Data(T("Item", "ItemID", 3))))
        Given("p_obj_item_get_linear", T("R", "NonLinear", 2))
        Assert.False(item.CheckForLinear(Data(T("Item", "ItemID", 3))))
    End Sub

    <Fact>
    Public Sub ITEM03_WeightAreaValueUnitPriceAndLength()
        ' Each reply puts the wanted value in its first column; the extra columns check that only
        ' that one is read.
        Given("p_obj_item_get_weight", T("R", "Weight,tnItemID,tnOrderUnitID", 44.8, 3, 2))
        Given("p_obj_item_get_area", T("R", "Area", DBNull.Value))
        Given("p_obj_item_get_value", T("R", "Value,tnUnitPrice", 120.5, 0.9))
        Given("p_obj_item_get_unit_price_without_itemid", T("R", "Price,UnitID", 2.5, 4))
        Given("p_obj_item_get_unit_price", T("R", "Price,tnTotalPrice", 3.5, 100))
        Given("p_obj_item_get_item_length_from_weight", T("R", "Length,Weight", 6000.0, 134.4))
        Dim item As New StockItem(User, Url)
        ' The Weight column comes back as is: 44.8.
        Assert.Equal(44.8, item.GetWeight(3, 2, 6000, 0, 1, 2))
        ' A DBNull area is expected to come back as 0.0 rather than fail the conversion.
        Assert.Equal(0.0, item.GetArea(3, 2, 6000, 0, 0))
        ' In this call tnOrderUnitID is expected to be sent as null.
        Assert.Null(LastCall("p_obj_item_get_area")("tnOrderUnitID"))
        Assert.Equal(120.5, item.GetValue(3, 2, 6000, 0, 44.8, 0.9, 1, 0))
        ' The six-argument overload, which has no item id, goes to the _without_itemid procedure
        ' and returns 2.5.
        Assert.Equal(2.5, item.GetUnitPrice(2, 6000, 4, 0, 44.8, 120))
        ' The seven-argument overload takes the item id and uses p_obj_item_get_unit_price, which
        ' gives 3.5.
        Assert.Equal(3.5, item.GetUnitPrice(3, 2, 6000, 0, 44.8, 100, 1))
        ' The length, 6000, is read from the Length column of the reply.
        Assert.Equal(6000.0, item.GetLengthFromLinearWeight(3, 134.4))
    End Sub

    <Fact>
    Public Sub ITEM04_PriceMatrixAndRates()
        ' The matrix reply holds only section type 2, so asking for 5 must give an empty table
        ' instead of Nothing.
        Given("p_obj_item_get_price_matrix", T("Table", "sectiontypeid,Price", 2, 700.0))
        Given("p_obj_item_get_rates", T("Table", "GetRateOption,ItemID,Rate", 1, 3, 0.8))
        Dim item As New StockItem(User, Url)
        ' The result table is renamed to PriceMatrix.
        Assert.Equal(700.0, item.GetPriceMatrix(2).Tables("PriceMatrix").Rows(0)("Price"))
        Assert.Empty(item.GetPriceMatrix(5).Tables(0).Rows)
        item.UpdatePriceMatrix(Data(T("PriceMatrix", "Price", 710.0)))
        ' The price 710.0 is serialized without decimals as <Price>710</Price>.
        Assert.Contains("<Price>710</Price>", LastCall("p_obj_item_update_price_matrix")("XML"))
        ' The rates come back in a table named Items, and the facility argument 2 is sent as
        ' FacilityID.
        Assert.Equal(0.8, item.ItemGetRates(Data(T("Item", "ItemID", 3)), 1, 2).Tables("Items").Rows(0)("Rate"))
        Assert.Equal("2", LastCall("p_obj_item_get_rates")("FacilityID"))
    End Sub

    <Fact>
    Public Sub ITEM05_HistoryAndStatusAsRelatedTables()
        ' The three tables are chained by ItemInventoryID and then by TransactionID, so each
        ' transaction row reaches its detail lines.
        Given("p_obj_item_history", T("Table", "ItemInventoryID", 9), T("Table1", "ItemInventoryID,TransactionID,TransactionName", 9, 1, "Receipt"),
              T("Table2", "TransactionID,TransactionLineType", 1, "Line"))
        Dim item As New StockItem(User, Url)
        Dim history As DataSet = item.ItemHistory(9)
        ' The relation names Transactions and Transaction Details come from ItemHistory and are
        ' walked here from the renamed Item History table.
        Dim transaction As DataRow = history.Tables("Item History").Rows(0).GetChildRows("Transactions").Single()
        Assert.Equal("Line", transaction.GetChildRows("Transaction Details").Single()("TransactionLineType"))
        Given("p_obj_item_history", T("Table", "ItemInventoryID", 9))
        ' When the reply has only the first table, no relations may be added.
        Assert.Equal(0, item.ItemHistory(9).Relations.Count)

        ' Eleven tables are given because ItemStatus relates them by name; here the keys are
        ' single columns such as ItemID, InventoryStatus and WorkOrderType.
        Given("p_obj_item_view_status", T("Table", "ItemID", 3), T("Table1", "ItemID,InventoryStatus", 3, "Free"), T("Table2", "InventoryStatus,Classification", "Free", "A"),
              T("Table3", "ItemID", 3), T("Table4", "ItemID", 3), T("Table5", "ItemID,WorkOrderType", 3, 1), T("Table6", "WorkOrderType,ProductionWorkOrderID", 1, 50),
              T("Table7", "ProductionWorkOrderID,Process", 50, "Saw"), T("Table8", "ItemID", 3), T("Table9", "ItemID", 3), T("Table10", "ItemID", 3))
        ' The optional production work order id 50 is passed, and the MarkID that was not given
        ' must go as null.
        Dim status As DataSet = item.ItemStatus(3, 50)
        ' This walks Item Details to open orders, then to order details, then to processes, down
        ' to "Saw".
        Assert.Equal("Saw", status.Tables("Item Details").Rows(0).GetChildRows("Open Production Work Orders")(0).GetChildRows("Production Work Order Details")(0).GetChildRows("Production Process Details")(0)("Process"))
        Assert.Equal("A", status.Tables("Current Inventory Status").Rows(0).GetChildRows("Inventory Status Details")(0)("Classification"))
        Assert.Equal("50", LastCall("p_obj_item_view_status")("ProductionWorkOrderID"))
        Assert.Null(LastCall("p_obj_item_view_status")("MarkID"))

        ' ItemStatus1 links on compound keys (FacilityID with InventoryStatusID or
        ' WorkOrderTypeID), unlike ItemStatus.
        Given("p_obj_item_view_status", T("Table", "ItemID", 3), T("Table1", "ItemID,FacilityID,InventoryStatusID", 3, 1, 2), T("Table2", "FacilityID,InventoryStatusID,Qty", 1, 2, 5),
              T("Table3", "ItemID", 3), T("Table4", "ItemID", 3), T("Table5", "ItemID,FacilityID,WorkOrderTypeID", 3, 1, 1), T("Table6", "FacilityID,WorkOrderTypeID,ProductionWorkOrderID", 1, 1, 50),
              T("Table7", "ProductionWorkOrderID,Process", 50, "Weld"), T("Table8", "ItemID", 3), T("Table9", "ItemID", 3), T("Table10", "ItemID", 3))
        Dim status1 As DataSet = item.ItemStatus1(3)
        ' Qty 5 is reached through the two-column key FacilityID 1 and InventoryStatusID 2.
        Assert.Equal(5, status1.Tables("Current Inventory Status").Rows(0).GetChildRows("Inventory Status Details")(0)("Qty"))
        ' Ten relations are expected; adding 1 makes the count match the eleven tables given.
        Assert.Equal(11, status1.Relations.Count + 1)
        Given("p_obj_item_view_status", Numbered(4))
        ' With the differently shaped reply from Numbered(4), ItemStatus returns Nothing rather
        ' than throwing.
        Assert.Null(item.ItemStatus(3))
    End Sub

    <Fact>
    Public Sub ITEM06_PricesAndSupplierLengthsAreExportedAndImported()
        Given("p_obj_item_export_unitprices", T("X", "XML", "<ItemSupplierUnitPrices><Price>1.5</Price></ItemSupplierUnitPrices>"))
        Given("p_obj_item_export_customerprices", T("X", "XML", "<ItemCustomerPrices/>"))
        Given("p_obj_item_export_supplierlength", T("X", "XML", "<ItemSupplierLengths><Length>12000</Length></ItemSupplierLengths>"))
        Dim item As New StockItem(User, Url)
        ' The unit price export is indented: each section starts on a new line with two spaces.
        Assert.Contains(Environment.NewLine & "  <ItemSupplierUnitPrices>", item.ExportUnitPrices())
        ' The customer price export is wrapped in a root element and must match exactly, with no
        ' indentation.
        Assert.Equal("<root><ItemCustomerPrices/></root>", item.ExportCustomerPrices())
        Assert.Contains("<Length>12000</Length>", item.ExportSupplierLengths())

        ' Each of the three imports gets a Status 0 reply, which reads as success.
        For Each import As String In {"unitprices", "customerprices", "supplierlength"}
            Given("p_obj_item_import_" & import, T("R", "Status", 0))
        Next
        Dim file As String = Path.GetTempFileName()
        ' One file holds all three sections, and each import must send only its own section, told
        ' apart by ItemID 3, 4 and 5.
        IO.File.WriteAllText(file, "<Prices><ItemSupplierUnitPrices><ItemID>3</ItemID></ItemSupplierUnitPrices><ItemCustomerPrices><ItemID>4</ItemID></ItemCustomerPrices><ItemSupplierLengths><ItemID>5</ItemID></ItemSupplierLengths></Prices>")
        ' The import result is a string, "True" or "False", not a Boolean.
        Assert.Equal("True", item.ImportUnitPrices(file))
        item.ImportCustomerPrices(file)
        item.ImportSupplierLengths(file)
        ' A missing file gives "False" instead of an exception.
        Assert.Equal("False", item.ImportSupplierLengths(file & ".missing"))
        Assert.Contains("<ItemID>3</ItemID>", LastCall("p_obj_item_import_unitprices")("XML"))
        Assert.Contains("<ItemID>4</ItemID>", LastCall("p_obj_item_import_customerprices")("XML"))
        Assert.Contains("<ItemID>5</ItemID>", LastCall("p_obj_item_import_supplierlength")("XML"))
        Assert.Equal("Item", item.GetBusinessObjectName)
    End Sub

    <Fact>
    Public Sub ITEM07_GradesAndPriceUnits()
        Dim grade As New Grade(User, Url)
        ' The cross reference is given GradeID 0 before the grade exists.
        Dim id As Integer = grade.Insert(Data(T("Grade", "Name", "S355"), T("GradeCrossReference", "GradeID,Reference", 0, "355")))
        Dim record As DataSet = grade.GetByID(id)
        ' After the insert the cross-reference row must carry the new grade id.
        Assert.Equal(id.ToString(), record.Tables(1).Rows(0)("GradeID"))

        Dim unit As New Essentials.Item.ItemPriceUnit(User, Url)
        Dim unitID As Integer = unit.Insert(Data(T("ItemPriceUnit", "Name", "Tonne")))
        ' Exactly one record is stored for the price unit.
        Assert.Single(StandIn.Store.Records("itempriceunit"))
        unit.Update(Data(T("ItemPriceUnit", "ItemPriceUnitID,Name", unitID, "Tonnes")))
        Assert.Equal("Tonnes", StandIn.Store.Records("itempriceunit")(unitID).Tables(0).Rows(0)("Name"))
        Given("p_obj_itempriceunit_search", T("Table", "Name", "Tonne"))
        ' Three DBNull search values leave the search open, and the result table is renamed to
        ' ItemPriceUnit.
        Assert.Equal("ItemPriceUnit", unit.Search(New Object() {DBNull.Value, DBNull.Value, DBNull.Value}).Tables(0).TableName)
        unit.Delete(unitID)
        ' Delete passes the id under the parameter name id.
        Assert.Equal(unitID.ToString(), LastCall("p_obj_itempriceunit_deletebyid")("id"))
    End Sub

    <Fact>
    Public Sub ITEM08_InventoryIsMaintainedAndLookedUp()
        Given("p_obj_iteminventory_trans_getparent", T("Header", "TransActionLineID,Header", 5, "GRN-1"))
        ' The reply carries both marks and an error row keyed by phase, so phase 2 finds B1 and
        ' phase 3 hits the error.
        Given("p_obj_contract_detailedlisting_get_phase_marks", T("Mark", "PhaseID,Mark", 2, "B1"), T("Error", "PhaseID,Message", 3, "No phase"))
        Given("p_obj_purchaseorder_getitemsupplier", T("Supplier", "id,SupplierID,Name", 3, 4, "Steel Ltd"))
        Given("p_obj_iteminventoryshape_getbyid", T("Shape", "ItemInventoryShapeID,Shape", 6, "L-shape"))
        Given("p_obj_iteminventory_searchalternateitem", T("Alt", "ItemID,Length,ID", 3, 6000.0, 12))
        Dim inventory As New Inventory(User, Url)

        ' The header is returned in a DataSet named ItemTransactionHeader.
        Dim header As DataSet = inventory.gettransactionpointer(5)
        Assert.Equal({"ItemTransactionHeader", "GRN-1"}, {header.DataSetName, header.Tables(0).Rows(0)("Header").ToString()})
        Assert.True(inventory.releaselock(5))
        Assert.Equal("5", LastCall("p_obj_iteminventory_releaselock")("TransactionLineID"))
        Assert.Equal("B1", inventory.GetMarks(2).Tables(0).Rows(0)("Mark"))
        ' For phase 3, which has only an error row, GetMarks must return a DataSet with no tables.
        Assert.Empty(inventory.GetMarks(3).Tables)
        Assert.Equal("Steel Ltd", inventory.GetItemSupplier(3, 4).Tables(0).Rows(0)("Name"))
        ' GetShape returns the shape text, or Nothing for an unknown shape id such as 7.
        Assert.Equal("L-shape", inventory.GetShape(6))
        Assert.Null(inventory.GetShape(7))
        ' Facility 0 goes as a null FacilityID, and the table of inventory to skip is sent as XML
        ' in IgnoreInventory.
        Dim alternates As DataSet = inventory.GetAlternateInventory(3, 6000.0, 0, T("Ignore", "ItemInventoryID", 11))
        Assert.Equal(12, alternates.Tables(0).Rows(0)("ID"))
        Assert.Null(LastCall("p_obj_iteminventory_searchalternateitem")("FacilityID"))
        Assert.Contains("<ItemInventoryID>11</ItemInventoryID>", LastCall("p_obj_iteminventory_searchalternateitem")("IgnoreInventory"))

        Dim ids As DataSet = Data(T("Inventory", "ItemInventoryID", 11))
        ' The change type, value and description arrive as 1, 5 and Rise; the value 5.0 is sent as
        ' "5".
        inventory.BatchUpdatePricing(ids, 1, 5.0, "Rise")
        Assert.Equal({"1", "5", "Rise"}, {LastCall("p_obj_iteminventory_updatepricing")("changetype"), LastCall("p_obj_iteminventory_updatepricing")("changeValue"), LastCall("p_obj_iteminventory_updatepricing")("changeDescription")})
        ' Both Nothing and the empty string must reach the procedure as null, as the next check
        ' shows.
        inventory.BatchUpdateItemProperties(ids, "CE", Nothing, "")
        Dim properties = LastCall("p_obj_iteminventory_batchupdate")
        Assert.Equal({"CE", Nothing, Nothing}, {properties("CEMark"), properties("CastReference"), properties("CountryOfOrigin")})
    End Sub

    <Fact>
    Public Sub ITEM09_SectionTypesAndRegionImport()
        Given("p_obj_sectiontype_getbyid_ex", T("Table", "id,Name", 2, "UB"))
        ' The lookup reply has rows for both calc types, and each getter must pick its own row by
        ' name.
        Given("p_obj_lookup_search", T("Lookup", "name,Value", "LINEARWEIGHTCALCTYPEWITHEACH", "kg/m", "NONLINEARWEIGHTCALCTYPEWITHEACH", "kg/m2"))
        Dim section As New SectionType(User, Url)
        Assert.Equal("UB", section.GetExtended(2).Tables(0).Rows(0)("Name"))
        ' Named arguments set only the cost code and backflush; ApplyToBackFlush keeps its default
        ' and goes as "0".
        section.BatchUpdate(Data(T("SectionType", "SectionTypeID", 2)), tintCostCodeID:=4, tblnBackFlush:=True)
        Dim batch = LastCall("p_obj_sectiontype_batchupdate")
        Assert.Equal({"4", "1", "0"}, {batch("CostCodeID"), batch("BackFlush"), batch("ApplyToBackFlush")})
        Assert.Equal("kg/m", section.GetLinearWeightCalcWithEach().Tables(0).Rows(0)("Value"))
        Assert.Equal("kg/m2", section.GetNonLinearWeightCalcWithEach().Tables(0).Rows(0)("Value"))

        Dim file As String = Path.GetTempFileName()
        ' The file has two SectionRegion rows, for section types 2 and 3.
        IO.File.WriteAllText(file, "<Regions><SectionRegion><SectionTypeID>2</SectionTypeID><Region>UK</Region></SectionRegion><SectionRegion><SectionTypeID>3</SectionTypeID><Region>EU</Region></SectionRegion></Regions>")
        ' Each region row makes its own import call, so two are expected, and the first extra
        ' argument, 7, is sent as p1.
        Assert.True(section.Import(file, 1, New Object() {7}))
        Assert.Equal(2, CallsTo("p_obj_sectiontype_import").Count)
        Assert.Equal("7", LastCall("p_obj_sectiontype_import")("p1"))
        ' The last stored section record holds the second row's region, EU.
        Assert.Equal("EU", StandIn.Store.Records("sectiontype").Values.Last().Tables("SectionRegion").Rows(0)("Region"))
    End Sub

    <Fact>
    Public Sub ITEM10_SectionLibraryIsExportedImportedAndEdited()
        Dim section As New SectionType(User, Url)
        ' Three section types are inserted so that the export below has three ids to ask for.
        section.Insert(Data(T("SectionType", "Name", "UB")))
        section.Insert(Data(T("SectionType", "Name", "UC")))
        section.Insert(Data(T("SectionType", "Name", "UD")))
        ' The replies come in id order 1, 2, 3 with RIDs 1, 2, 1, yet the merged export is
        ' expected grouped by RID: 1:UB, 1:UC, 2:UD.
        Given("p_obj_sectionlibrary_export", T("X", "XML,SectionTypeID", "<SectionLibrary><Region RID=""1""><SectionType Name=""UB""/></Region></SectionLibrary>", 1,
                                                "<SectionLibrary><Region RID=""2""><SectionType Name=""UD""/></Region></SectionLibrary>", 2,
                                                "<SectionLibrary><Region RID=""1""><SectionType Name=""UC""/></Region></SectionLibrary>", 3))
        Given("p_obj_sectionlibrary_import", T("R", "Imported", True))
        Given("p_obj_sectionwizard_get_all_data", Numbered(4))
        Given("p_obj_sectionwizard_process", T("R", "ApplyMaskToNewData,Changed", True, 3))
        Dim wizard As New SectionWizard(User, Url)

        Dim library As New Xml.XmlDocument
        ' Export returns one document with every SectionLibrary under a root element.
        library.LoadXml(wizard.Export())
        Assert.Equal({"1:UB", "1:UC", "2:UD"}, library.SelectNodes("/root/SectionLibrary/Region/SectionType").Cast(Of Xml.XmlElement)().Select(Function(e) CType(e.ParentNode, Xml.XmlElement).GetAttribute("RID") & ":" & e.GetAttribute("Name")).ToArray())
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<SectionLibrary><Region RID=""1""/></SectionLibrary>")
        Assert.True(wizard.Import(file))
        ' The file is sent re-serialized, which is why a space appears before "/>".
        Assert.Equal("<SectionLibrary><Region RID=""1"" /></SectionLibrary>", LastCall("p_obj_sectionlibrary_import")("XML"))
        ' GetAllSectionData is expected to name its four tables SectionType, SectionTypeGrade,
        ' Section and SectionGrade.
        Assert.Equal({"SectionType", "SectionTypeGrade", "Section", "SectionGrade"}, Names(wizard.GetAllSectionData(1)))
        ' The reply's Changed value 3 is read back, and the third argument False is sent as
        ' RemoveEmptyParents "0".
        Assert.Equal(3, wizard.UpdateAllSectionData("<Changes/>", True, False).Tables(0).Rows(0)("Changed"))
        Assert.Equal("0", LastCall("p_obj_sectionwizard_process")("RemoveEmptyParents"))
    End Sub

    <Fact>
    Public Sub ITEM11_SupplierWorkArea()
        Given("p_obj_essentials_itemsuppliers_getlist", T("Table", "SessionGUID,Item", Session, "IPE200"))
        Given("p_obj_essentials_itemsuppliers_getsuppliers", T("Table", "Supplier", "Steel Ltd"))
        Given("p_obj_essentials_itemsuppliers_getlengths", T("Table", "Length", 12000.0))
        Dim suppliers As New Essentials.Item.ItemSupplier(User, Url)
        ' The list comes back as a DataSet named EssentialsItemSuppliers with an Items table.
        Dim items As DataSet = suppliers.GetItemList(Session)
        Assert.Equal({"EssentialsItemSuppliers", "IPE200"}, {items.DataSetName, items.Tables("Items").Rows(0)("Item").ToString()})
        ' The supplier and length lists take the item DataSet along with the session.
        Assert.Equal("Steel Ltd", suppliers.GetSupplierList(Session, items).Tables("Suppliers").Rows(0)("Supplier"))
        Assert.Equal(12000.0, suppliers.GetLengthsList(Session, items).Tables("Lengths").Rows(0)("Length"))
        ' The calls run in order: edits to suppliers and lengths, then the write to item
        ' suppliers, then cleanup of the session's work area.
        suppliers.UpdateSuppliers(Session, items)
        suppliers.UpdateLengths(Session, items)
        suppliers.UpdateItemSuppliers(Session)
        suppliers.CleanUpWorkArea(Session)
        ' The items DataSet is sent as XML in the xml parameter.
        Assert.Contains("IPE200", LastCall("p_obj_essentials_itemsuppliers_updatesuppliers")("xml"))
        Assert.Equal({Session, Session, Session}, {LastCall("p_obj_essentials_itemsuppliers_updatelengths")("SessionGUID"), LastCall("p_obj_essentials_itemsuppliers_update")("SessionGUID"), LastCall("p_obj_essentials_itemsuppliers_cleanup")("SessionGUID")})
    End Sub

    <Fact>
    Public Sub ITEM12_LocationList()
        Given("p_obj_essentials_locations_getlist", T("Table", "Location", "Bay 1"))
        Dim locations As New Essentials.Item.ItemLocation(User, Url)
        ' The location list comes back as a DataSet named EssentialsLocations with a Locations
        ' table.
        Dim list As DataSet = locations.GetLocationList()
        Assert.Equal({"EssentialsLocations", "Bay 1"}, {list.DataSetName, list.Tables("Locations").Rows(0)("Location").ToString()})
        ' A row is edited in place so that the update must send the changed value.
        list.Tables(0).Rows(0)("Location") = "Bay 2"
        locations.UpdateLocationList(list)
        Assert.Contains("<Location>Bay 2</Location>", LastCall("p_obj_essentials_locations_update")("xml"))
    End Sub

End Class
