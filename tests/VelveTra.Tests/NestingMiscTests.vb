Imports VelveTra.Base
Imports VelveTra.CadInterfaces
Imports VelveTra.Helpers
Imports VelveTra.Nesting
Imports VelveTra.QS
Imports Xunit

' NEST-01 to NEST-06 and MISC-01 to MISC-05: nesting, EDI, CAD interfaces, QS, reports and contacts.
Public Class NestingMiscTests
    Inherits StandInTest

    <Fact>
    Public Sub NEST01_NestingOptionsPerWorkstation()
        ' The first row is tied to workstation 3, and the second has a DBNull workstation, which
        ' reads as the default settings.
        Given("p_obj_nesting_getbyid", T("Table", "id,ProductionWorkStationID,SawBladeThick,GripEndZone,AngleFillerGap", 1, 3, 2.0, 50.0, 1.0, 1, DBNull.Value, 4.0, 60.0, 2.0), T("Table1", "X", 1))
        Dim nesting As New Nesting.Nesting(User, Url)
        ' With True, both rows come back, in a DataSet named NestingObject whose second table is
        ' Nesting_Meta.
        Dim defaults As DataSet = nesting.GetByID(1, True)
        Assert.Equal({"NestingObject", "Nesting_Meta"}, {defaults.DataSetName, defaults.Tables(1).TableName})
        Assert.Equal(2, defaults.Tables(0).Rows.Count)
        ' Asking for workstation 3 must give only its row, with a blade thickness of 2.0.
        Assert.Equal(2.0, nesting.GetByWorkstationID(1, 3).Tables("Nesting").Rows.Cast(Of DataRow)().Single()("SawBladeThick"))

        ' Setting the workstation first makes Update add it to the XML and set
        ' workstationvalueset.
        nesting.ProductionWorkStationID = 3
        Dim options As DataSet = Data(T("Nesting", "NestingID,SawBladeThick,GripEndZone,AngleFillerGap", 1, 3.5, 70.0, 1.5))
        nesting.Update(options)
        Assert.Contains("<ProductionWorkstationID>3</ProductionWorkstationID>", LastCall("p_obj_nesting_update")("XML"))
        Assert.True(nesting.workstationvalueset)
        Dim workstation As DataSet = nesting.GetByID(1)
        ' The later read uses workstation 3 and must show the values just saved.
        Assert.Equal(New Object() {3.5, 70.0, 1.5}, {workstation.Tables(0).Rows(0)("SawBladeThick"), workstation.Tables(0).Rows(0)("GripEndZone"), workstation.Tables(0).Rows(0)("AngleFillerGap")})
        Assert.Equal("3", LastCall("p_obj_nesting_getbyid")("ProductionWorkStationID"))
        ' An Error table in the update reply must make Update throw.
        Given("p_obj_nesting_update", T("Error", "Message", "Locked"))
        Assert.ThrowsAny(Of Exception)(Sub() nesting.Update(Data(T("Nesting", "NestingID,SawBladeThick,GripEndZone,AngleFillerGap", 1, 9.0, 90.0, 9.0))))
        ' After the refused update the blade thickness reads 2.0, so the rejected 9.0 was not
        ' kept.
        Assert.Equal(2.0, CDbl(nesting.GetByID(1).Tables(0).Rows(0)("SawBladeThick")))
        ' The DataSet is cast to Object to choose the Delete overload that sends its rows as XML.
        nesting.Delete(CType(Data(T("Nesting", "NestingID", 1)), Object))
        Assert.Contains("<NestingID>1</NestingID>", LastCall("p_obj_contractnesting_deletebyid")("XML"))
    End Sub

    <Fact>
    Public Sub NEST02_ItemNestResultIsStoredAndDeleted()
        Dim nesting As New Nesting.Nesting(User, Url)
        ' The four numbers map to SourceTypeID, SourceKey, SourceSubKey and ItemID in that order.
        nesting.InsertItemNest(Data(T("Nest", "Bar,Length", 1, 6000.0)), 2, 40, 1, 3)
        Dim stored = LastCall("p_obj_nest_insert_result")
        Assert.Equal({"2", "40", "1", "3"}, {stored("SourceTypeID"), stored("SourceKey"), stored("SourceSubKey"), stored("ItemID")})
        Assert.Contains("<Length>6000</Length>", stored("XML"))
        nesting.DeleteNest(2, 40)
        Assert.Equal({"2", "40"}, {LastCall("p_obj_nest_delete_result")("SourceTypeID"), LastCall("p_obj_nest_delete_result")("SourceKey")})
    End Sub

    <Fact>
    Public Sub NEST03_EdiFilesAreCreatedAndSentToSuppliers()
        Given("p_obj_production_edi_suppliers_select", T("Table", "ContractID,Supplier", 5, "Steel Ltd"))
        Given("p_obj_production_edi_suppliers_select_not_sent_to", T("Table", "EDIBatchNo,Supplier", "B1", "Other Ltd"))
        Given("p_obj_production_edifiles_sent", T("Table", "ContractListingID,File", 3, "E-1"))
        For Each create As String In {"fabricator_createprelim", "fabricator_createdetailed", "supplier_createprelim", "supplier_createdetailed"}
            ' Each create procedure replies with an address table and an item table; the caller
            ' names them EMail and Table.
            Given("p_obj_production_edifile_" & create, T("Table", "Address", create & "@example"), T("Table1", "Item", "IPE200"))
        Next
        Given("p_obj_production_edifile_send_again", Numbered(2))
        Given("p_obj_production_edifile_resend", Numbered(2))
        Given("p_obj_production_edifile_cancel", T("Table", "EDIFileId,Cancelled", 7, 1))
        Dim edi As New EDI(User, Url)

        Assert.Equal("Steel Ltd", edi.GetSuppliers(5, 1, Data(T("Item", "ItemID", 3))).Tables(0).Rows(0)("Supplier"))
        Assert.Equal("Other Ltd", edi.GetSuppliersNotSentTo("B1", 5, 12).Tables(0).Rows(0)("Supplier"))
        Assert.Equal("E-1", edi.GetSentEDIFiles(1, 3).Tables(0).Rows(0)("File"))
        ' The prelim fabricator type goes to createprelim, and CutToLength is left null there.
        Dim prelim As DataSet = edi.EDIFileFabricatorInsert(5, CADInterfaceType.EDIPrelimFabricator, "<Items/>", 4, 12, 0, 1, 2, True)
        Assert.Equal({"EMail", "Table"}, Names(prelim))
        Assert.Equal("fabricator_createprelim@example", prelim.Tables("EMail").Rows(0)("Address"))
        Assert.Null(LastCall("p_obj_production_edifile_fabricator_createprelim")("CutToLength"))
        ' With 9 in place of the prelim type, the detailed procedure is used and the True flag
        ' arrives as CutToLength "1".
        edi.EDIFileFabricatorInsert(5, 9, "<Items/>", 4, 12, 0, 1, 2, True)
        Assert.Equal("1", LastCall("p_obj_production_edifile_fabricator_createdetailed")("CutToLength"))
        ' For supplier files, EDIPrelimSupplier picks the prelim procedure; the fabricator type
        ' passed next picks the detailed one.
        Assert.Equal("supplier_createprelim@example", edi.EDIFileSupplierInsert(5, CADInterfaceType.EDIPrelimSupplier).Tables("EMail").Rows(0)("Address"))
        Assert.Equal("supplier_createdetailed@example", edi.EDIFileSupplierInsert(5, CADInterfaceType.EDIPrelimFabricator).Tables("EMail").Rows(0)("Address"))
        ' The send-again and resend replies from Numbered(2) get the same EMail and Table names.
        Assert.Equal({"EMail", "Table"}, Names(edi.EDIFileSendAgain(4, 5, 12)))
        Assert.Equal({"EMail", "Table"}, Names(edi.EDIFileResend(7, "NC1", 1)))
        Assert.Equal(1, edi.EDIFileCancel(7).Tables(0).Rows(0)("Cancelled"))
        edi.UpdateEDIFileToSent(7, 1)
        edi.EDIFileCheckIfSent(7)
        Assert.Equal({"7", "7"}, {LastCall("p_obj_production_edifiles_updatetosent")("EDIFileID"), LastCall("p_obj_production_edifiles_checkifsent")("EDIFileID")})
    End Sub

    <Fact>
    Public Sub NEST04_ReceivedEdiFilesBecomeNestsAndOrders()
        Given("p_obj_production_edifile_received", T("R", "EDIFileID,ID", 21, "MSG-1"))
        Given("p_obj_production_edifiles_received", T("Table", "CadInterfaceTypeID,File", 0, "R-1"))
        Given("p_obj_production_edifiles_received_count", T("Table", "Files", 2))
        Given("p_obj_production_edifile_getfromtable", T("Table", "EDIFileID,Item", 21, "IPE200"))
        Given("p_obj_production_edifiles_fabricator_select_prelim_items", T("Table", "BarNo,StatusID,Length", 1, 0, 12000.0), T("Table1", "BarNo,StatusID,Mark", 1, 0, "B1", 1, 0, "B2"))
        Given("p_obj_production_edifiles_nesting_insert", T("Table", "EDIFileId,PurchaseOrder", 21, "PO-9"))
        Given("p_obj_contractnesting_salesorder_insert", T("R", "SalesOrderID", 31))
        Given("p_obj_production_edifiles_purchaseorder_insert", T("R", "PurchaseOrderID,PrelimDetail", 32, 1))
        Dim edi As New EDI(User, Url)
        ' The EDIFileID column of the reply, 21, is the returned id.
        Assert.Equal(21, edi.EDIFileReceived("MSG-1", "<EDI/>", "supplier@example"))
        Assert.Equal("R-1", edi.GetReceivedEDIFiles(1).Tables(0).Rows(0)("File"))
        Assert.Equal(2, edi.ReceivedEDIFileCount(1).Tables(0).Rows(0)("Files"))
        Dim file As DataSet = edi.GetEDIFileData(21, 1, 2)
        ' The file data comes back as a DataSet named CADFile with a table named Item.
        Assert.Equal({"CADFile", "Item"}, {file.DataSetName, file.Tables(0).TableName})
        ' The bars and marks are related on BarNo and StatusID, so bar 1 must have both marks, B1
        ' and B2.
        Dim items As DataSet = edi.EDIFileSelectItems(21, CADInterfaceType.EDIPrelimSupplier)
        Assert.Equal(2, items.Tables("ParentBar").Rows(0).GetChildRows("Marks").Length)
        ' The Marks relation is nested, so in XML each mark sits inside its bar.
        Assert.True(items.Relations("Marks").Nested)
        ' The purchase order result table is named PurchaseOrders.
        Assert.Equal("PO-9", edi.EDIFileNestingInsert(21, 4, items, 1, True).Tables("PurchaseOrders").Rows(0)("PurchaseOrder"))
        ' The returned ids, 31 and 32, are read from the first column of each reply.
        Assert.Equal(31, edi.EDIFileSalesOrderInsert(5, Data(T("Result", "ID", 1))))
        Assert.Equal(32, edi.PurchaseOrderInsert(5, 1))
    End Sub

    <Fact>
    Public Sub NEST05_CadInterfacesWithScriptAndCustomFields()
        Dim cad As New CadInterface(User, Url)
        Dim fields As DataTable = T("CustomFields", "ColumnName,ColumnMapping,SystemObjectID", "String1", "PHASE", 1)
        ' The interface record and its custom fields table are inserted together.
        Dim id As Integer = cad.Insert(Data(T("CADInterface", "Name,Script", "Tekla", "Parse()"), fields))
        Dim inserted = LastCall("p_obj_cadinterface_insert")
        ' Script goes as its own parameter, and CustomFields as separate XML that is kept out of
        ' the main XML.
        Assert.Equal("Parse()", inserted("Script"))
        Assert.Contains("<ColumnMapping>PHASE</ColumnMapping>", inserted("CustomFields"))
        Assert.DoesNotContain("CustomFields", inserted("XML"))
        ' A copy is passed because a DataTable can belong to only one DataSet, and fields already
        ' belongs to the one built for the insert.
        cad.Update(Data(T("CADInterface", "CADInterfaceID,Name,Script", id, "Tekla", "Parse(2)"), fields.Copy()))
        Assert.Equal("Parse(2)", StandIn.Store.Records("cadinterface")(id).Tables(0).Rows(0)("Script"))

        ' The stored custom fields come back as XML text in a column and must be turned into a
        ' CustomFields table.
        Given("p_obj_cadinterface_getbyid", T("Table", "id,Name,CustomFields", 1, "Tekla", "<NewDataSet><CustomFields><ColumnName>String1</ColumnName><ColumnMapping>PHASE</ColumnMapping></CustomFields></NewDataSet>"),
              T("Table1", "X", 1))
        Dim record As DataSet = cad.GetByID(1)
        Assert.Equal("PHASE", record.Tables("CustomFields").Rows(0)("ColumnMapping"))
        ' SystemObjectID is added even though the stored XML lacks it.
        Assert.True(record.Tables("CustomFields").Columns.Contains("SystemObjectID"))
        Given("p_obj_cadinterface_getbyid", T("Table", "id,Name,CustomFields", 2, "SDS2", DBNull.Value), T("Table1", "X", 1))
        Dim empty As DataSet = cad.GetByID(2)
        ' A DBNull CustomFields value still gives an empty table with all four columns in this
        ' order.
        Assert.Equal({"ColumnName", "ColumnMapping", "DataType", "SystemObjectID"}, empty.Tables("CustomFields").Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
    End Sub

    <Fact>
    Public Sub NEST06_UserFieldsOfASystemObjectForCadMapping()
        Given("p_obj_userfield_get", UserFieldRow(False, "String1", "Bool2"))
        ' The enum value is sent by name, ContractMarkItem, rather than by number.
        Dim fields As DataSet = New CadInterface(User, Url).GetUserFieldData(CInt(SystemObjectEnum.ContractMarkItem))
        Assert.Equal("ContractMarkItem", LastCall("p_obj_userfield_get")("SystemObjectName"))
        Dim rows As DataRow() = fields.Tables("UserFieldInfo").Rows.Cast(Of DataRow)().ToArray()
        Assert.Equal({"String1", "Bool2"}, rows.Select(Function(r) r("ColumnName").ToString()).ToArray())
        ' DataType holds the enum numbers as text, for String and Boolean.
        Assert.Equal({CInt(DataTypeEnum.String).ToString(), CInt(DataTypeEnum.Boolean).ToString()}, rows.Select(Function(r) r("DataType").ToString()).ToArray())
        ' Each row is stamped with the asked system object id.
        Assert.All(rows, Sub(r) Assert.Equal(CInt(SystemObjectEnum.ContractMarkItem), r("SystemObjectID")))
        Given("p_obj_userfield_get", T("Table", "String1Active"))
        Assert.Empty(New CadInterface(User, Url).GetUserFieldData(99).Tables(0).Rows)
        ' An unknown object id, 99, is sent as an empty name and gives no rows.
        Assert.Equal("", LastCall("p_obj_userfield_get")("SystemObjectName"))
    End Sub

    <Fact>
    Public Sub MISC01_RecordUpkeepOfTheQsObjects()
        ' Each QS object uses its own business object name as its table name, so the same steps
        ' work for all five.
        For Each record As BaseBusinessObject In New BaseBusinessObject() {New QSCategory(User, Url), New QSAnalysisCategory(User, Url), New QSCategoryRule(User, Url), New QSAnalysisCategoryRule(User, Url), New QSCategorySet(User, Url)}
            Dim name As String = record.GetBusinessObjectName
            Dim id As Integer = record.Insert(Data(T(name, "Name", "Q-" & name)))
            Assert.Equal("Q-" & name, record.GetByID(id).Tables(name).Rows(0)("Name"))
            record.Delete(id)
        Next
        ' The last object in the list stores under qs_category_set, and its delete must leave that
        ' store empty.
        Assert.Empty(StandIn.Store.Records("qs_category_set"))
    End Sub

    <Fact>
    Public Sub MISC02_QsAnalysisIsBuiltFromCategoriesSetsAndRules()
        Given("p_obj_qs_analysis_category_add", T("R", "NewID,QSCategoryID", 50, 4))
        Given("p_obj_qs_analysis_category_set_add", T("R", "Added,QSCategorySetID", 3, 2))
        Given("p_obj_qs_analysis_category_getrules", T("Table", "id,Rule", 50, "Beams"))
        Given("p_obj_qs_analysis_category_copy", T("R", "Copied", 2))
        Given("p_obj_qs_analysis_category_delete_itemlistings", T("R", "Deleted,QSAnalysisListingID", 7, 9))
        Given("p_obj_qs_analysis_category_save_as_new", T("R", "NewID", 51))
        Given("p_obj_qs_category_getrules", T("Table", "id,Rule", 4, "Columns"))
        Given("p_obj_qs_category_save_as_new", T("R", "NewID", 52))
        Dim analysis As New QSAnalysisCategory(User, Url)
        ' Each call returns the first column of its reply: 50, then 3.
        Assert.Equal(50, analysis.AddExistingCategory(10, 4, "Steel", "Main steel"))
        Assert.Equal(3, analysis.AddExistingCategorySet(10, 2))
        Assert.Equal("Beams", analysis.GetRules(50).Tables("QSAnalysisCategoryRules").Rows(0)("Rule"))
        ' The category rows are sent as XML in QSAnalysisCategories, and the Copied count 2 is
        ' returned.
        Assert.Equal(2, analysis.CopyCategory(10, Data(T("Category", "QSAnalysisCategoryID", 50))))
        Assert.Contains("<QSAnalysisCategoryID>50</QSAnalysisCategoryID>", LastCall("p_obj_qs_analysis_category_copy")("QSAnalysisCategories"))
        ' The Deleted count, 7, is returned for listing 9.
        Assert.Equal(7, analysis.DeleteItemListing(9))
        Assert.Equal(51, analysis.SaveAsNew(Data(T("QSAnalysisCategory", "Name", "Steel 2"))))
        Dim category As New QSCategory(User, Url)
        ' The rules for a plain category come back in a DataSet named QSCategoryRules.
        Assert.Equal("QSCategoryRules", category.Getrules(4).DataSetName)
        Assert.Equal(52, category.SaveAsNew(Data(T("QSCategory", "Name", "Columns 2"))))
    End Sub

    <Fact>
    Public Sub MISC03_ReportDefinitionsWithTheirFile()
        Dim report As New Report.Report(User, Url)
        ' The report file content goes as its own File parameter.
        Dim id As Integer = report.Insert(Data(T("Report", "Name,File", "Stock", "rpt-bytes")))
        Assert.Equal("rpt-bytes", LastCall("p_obj_report_insert")("File"))
        ' A DBNull file on update must go as null, while the name change is still stored.
        report.Update(Data(T("Report", "ReportID,Name,File", id, "Stock list", DBNull.Value)))
        Assert.Null(LastCall("p_obj_report_update")("File"))
        Assert.Equal("Stock list", StandIn.Store.Records("report")(id).Tables(0).Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub MISC04_ReportsAreRunWithTheirParameterValues()
        Dim report As New Report.Report(User, Url)
        Dim id As Integer = report.Insert(Data(T("Report", "Name,StoredProcedure,File", "Stock", "p_rpt_stock", DBNull.Value)))
        ' The reply rows are keyed by p1, and the empty first value is expected to pick the "*"
        ' row only.
        Given("p_rpt_stock", T("Table", "p1,Item", "*", "IPE200", "HEA", "HEA100"))
        ' The DBNull second value is sent as a null p2.
        Dim results As DataSet = report.Execute(id, New Object() {"", DBNull.Value})
        Assert.Equal({"Results", "Results", "IPE200"}, {results.DataSetName, results.Tables(0).TableName, results.Tables(0).Rows.Cast(Of DataRow)().Single()("Item").ToString()})
        ' Execute records the name of the procedure it ran.
        Assert.Equal("p_rpt_stock", report.mStoreProcedureExecuteName)
        Assert.Null(LastCall("p_rpt_stock")("p2"))
        Dim blank As Integer = report.Insert(Data(T("Report", "Name,StoredProcedure,File", "Layout only", "", DBNull.Value)))
        ' A report with no procedure gives a Results table with no columns.
        Assert.Empty(report.Execute(blank, Nothing).Tables("Results").Columns)
        Dim silent As Integer = report.Insert(Data(T("Report", "Name,StoredProcedure,File", "Purge", "p_rpt_purge", DBNull.Value)))
        ' With the third argument False, Execute returns a DataSet with no tables.
        Assert.Empty(report.Execute(silent, Nothing, False).Tables)

        Given("p_obj_report_parameter_get_list_values", T("Table", "Sql,Value", "SELECT Name FROM Grade", "S355"))
        ' The list query runs with Nothing parameters, which go as a null p1.
        Assert.Equal("S355", report.GetReportParameterQueryList(1, "SELECT Name FROM Grade", Nothing, Nothing).Rows(0)("Value"))
        Assert.Null(LastCall("p_obj_report_parameter_get_list_values")("p1"))
        Given("p_obj_report_getbulk_id", T("Table", "ReportID", 3))
        Given("p_obj_report_getbulk_parameters", T("Table", "Parameter", "From"))
        ' Both bulk lookups rename their result tables, to BulkReports and BulkReportParameters.
        Assert.Equal("BulkReports", report.GetBulkReports().TableName)
        Assert.Equal("BulkReportParameters", report.GetBulkReportParameters("<Reports/>").TableName)
        Given("p_obj_report_getbulk_id", Numbered(2))
        ' With the differently shaped reply from Numbered(2), GetBulkReports returns Nothing.
        Assert.Null(report.GetBulkReports())
    End Sub

    <Fact>
    Public Sub MISC05_ContactsEmailSizePickListAndImport()
        Given("p_obj_contact_get_emailsize", T("R", "MaxSize", 10.5))
        Given("p_obj_contact_address_picklist", T("Table", "ID,TypeID,Contact,Name", 4, 2, True, "Ann"))
        Dim contact As New Contact.Contact(User, Url)
        ' The MaxSize value 10.5 is returned as a number.
        Assert.Equal(10.5, contact.GetMaxEmailSize(Data(T("Contact", "Name", "Ann"))))
        ' The pick list is filtered on the Contact flag, so True finds Ann and False finds no
        ' rows.
        Assert.Equal("Ann", contact.GetAddressContactPickList(4, 2, True).Tables(0).Rows(0)("Name"))
        Assert.Empty(contact.GetAddressContactPickList(4, 2, False).Tables(0).Rows)
        ' The three numbers map to companyoption, addressoption and contactoption in that order,
        ' and the contacts go as XML.
        contact.OutlookImport(Data(T("Contact", "Name", "Bob")), 1, 2, 3)
        Dim imported = LastCall("p_obj_contact_outlook_import")
        Assert.Equal({"1", "2", "3"}, {imported("companyoption"), imported("addressoption"), imported("contactoption")})
        Assert.Contains("<Name>Bob</Name>", imported("xml"))
    End Sub

End Class
