Imports System.IO
Imports VelveTra.Base
Imports VelveTra.SystemNotification
Imports VelveTra.SystemSettings
Imports VelveTra.Support
Imports Xunit

' SYS-01 to SYS-20 and SYS-24: system settings through the database stand-in.
Public Class SystemTests
    Inherits StandInTest

    ''' <summary>
    ''' One fixed session GUID is shared by the barcode tests. The same value is passed to parse,
    ''' get, move and delete, so it can be compared with what each procedure received.
    ''' </summary>
    Private Const Session As String = "5f0c7f3e-0000-4000-8000-000000000005"

    <Fact>
    Public Sub SYS01_RecordUpkeepOfTheSettings()
        ' Seventeen settings objects go through the same Insert then GetByID round trip. Each must
        ' derive its table name and its DataSet name from GetBusinessObjectName.
        Dim records As BaseBusinessObject() = {New CostCentre(User, Url), New CostCode(User, Url), New TaxCode(User, Url), New Currency(User, Url), New CurrencyConversion(User, Url),
                                               New ItemClassification(User, Url), New ItemLocation(User, Url), New Project(User, Url), New SystemSettings.ProductionProcess(User, Url),
                                               New SystemSettings.ProductionStage(User, Url), New SystemSettings.ProductionTemplate(User, Url), New ProductionWorkstation(User, Url),
                                               New Lookup(User, Url), New Facility(User, Url), New SystemOption(User, Url), New SystemTask(User, Url), New SystemUpdate(User, Url)}
        For Each record As BaseBusinessObject In records
            Dim name As String = record.GetBusinessObjectName
            ' Insert gets one row in a table named after the object, with a Name made unique per
            ' object. The returned id is the only key used to read it back.
            Dim id As Integer = record.Insert(Data(T(name, "Name", "S-" & name)))
            Dim found As DataSet = record.GetByID(id)
            ' GetByID is expected to name the DataSet after the object name plus "Object" and to
            ' keep the object's table name. For SystemUpdate that gives "SystemUpdateObject" and
            ' table "SystemUpdate".
            Assert.Equal(name & "Object", found.DataSetName)
            Assert.Equal("S-" & name, found.Tables(name).Rows(0)("Name"))
        Next
        ' StandIn.Store is read here by the lower-cased object name. Exactly one systemupdate
        ' record is expected because the loop inserted SystemUpdate once.
        Assert.Single(StandIn.Store.Records("systemupdate"))

        ' From here on, results for each named procedure are supplied with Given. The raw first
        ' table, called "Table", must come back renamed to the object's own table name.
        Given("p_obj_systemobjectnote_getbyid", T("Table", "id,Note", 4, "Check welds"))
        Dim note As New SystemObjectNote(User, Url)
        Assert.Equal("Check welds", note.GetByID(4).Tables("SystemObjectNote").Rows(0)("Note"))
        ' Update is checked against the store record under id 4 rather than through another
        ' GetByID. The assertion therefore sees what Update wrote and not the result supplied
        ' earlier.
        note.Update(Data(T("SystemObjectNote", "SystemObjectNoteID,Note", 4, "Done")))
        Assert.Equal("Done", StandIn.Store.Records("systemobjectnote")(4).Tables(0).Rows(0)("Note"))
        Given("p_obj_userrecentlyused_getbyid", T("Table", "id,Name", 1, "C-1001"))
        Assert.Equal("C-1001", New UserRecentlyUsed(User, Url).GetByID(1).Tables("UserRecentlyUsed").Rows(0)("Name"))
        Given("p_obj_systemreports_getbyid", Numbered(4))
        ' The third returned table, at index 2, must be named UserReport. The other tables' names
        ' are not checked.
        Assert.Equal("UserReport", New SystemReport(User, Url).GetByID(1).Tables(2).TableName)
        Given("p_obj_systemdataport_search", T("Table", "Name", "Items"))
        ' Search takes a criteria array of three DBNull slots. The first table of the result is
        ' expected renamed to SystemDataPort.
        Assert.Equal("SystemDataPort", New SystemDataPort(User, Url).Search(New Object() {DBNull.Value, DBNull.Value, DBNull.Value}).Tables(0).TableName)
        Given("p_obj_gradecrossreference_export", T("X", "XML", "<GradeCrossReference><Name>S355</Name></GradeCrossReference>"))
        ' Export is expected to return text holding the XML column of the export result, which is
        ' checked by looking for the grade name.
        Assert.Contains("S355", New GradeCrossReference(User, Url).Export())
    End Sub

    <Fact>
    Public Sub SYS02_LookupsCurrenciesAndRates()
        Given("p_obj_lookup_get_extended", T("Table", "lookup_name,p1,Value", "UNITS", 0, "kg"))
        Given("p_obj_lookup_get_lookupvaluekey", T("Table", "Key,lookupname,lookupvaluename", 12, "UNITS", "kg"))
        Given("p_obj_lookup_search_lookup", T("Table", "name,Value", "UNITS", "kg"))
        Given("p_obj_currency_getbyname", T("Table", "Name,Code", "Euro", "EUR"))
        Given("p_obj_currencyconversion_getcurrencyrate", T("Table", "Rate,FromCurrencyID,ToCurrencyID", 1.17, 1, 2))
        Dim lookup As New Lookup(User, Url)
        Dim extended As DataSet = lookup.GetExtendedLookup("UNITS")
        ' GetExtendedLookup is expected to name the DataSet Root and its first table Lookup. The
        ' Value column comes through unchanged.
        Assert.Equal({"Root", "Lookup", "kg"}, {extended.DataSetName, extended.Tables(0).TableName, extended.Tables(0).Rows(0)("Value").ToString()})
        ' GetLookupValueKey returns the Key column as an integer, 12 here, for the lookup name and
        ' value name passed.
        Assert.Equal(12, lookup.GetLookupValueKey("UNITS", "kg"))
        Assert.Equal("kg", lookup.GetLookupsByName("UNITS").Tables(0).Rows(0)("Value"))
        Assert.Equal("EUR", New Currency(User, Url).GetbyName("Euro").Tables(0).Rows(0)("Code"))
        Dim conversion As New CurrencyConversion(User, Url)
        ' The rate is supplied only for currency 1 to currency 2, at 1.17.
        Assert.Equal(1.17, conversion.GetCurrencyRate(1, 2, #12/15/2026#))
        ' Asking the other way round, from 2 to 1, is expected to give exactly 1.0. That is
        ' neither 1.17 nor its reciprocal.
        Assert.Equal(1.0, conversion.GetCurrencyRate(2, 1, #12/15/2026#))
        ' The date reaches the procedure as a parameter named Date, and it must parse back to the
        ' same value that was passed.
        Assert.Equal(#12/15/2026#, Date.Parse(LastCall("p_obj_currencyconversion_getcurrencyrate")("Date")))
    End Sub

    <Fact>
    Public Sub SYS03_FacilityDetailsLocationsAndTemplates()
        Given("p_obj_facility_getdetails", T("Table", "FacilityID,Name", 1, "Works"), T("Table1", "Location", "Bay 1"))
        Given("p_obj_facility_getreporttemplates", T("Table", "FacilityID,Template", 1, "Invoice"))
        Given("p_obj_facility_getdefaultnestingdetails", T("Table", "Kerf", 3.0))
        Dim facility As New Facility(User, Url)
        ' Both tables from getdetails are renamed, the first to Facility and the second to
        ' Locations. The facility id is 1.
        Assert.Equal({"Facility", "Locations"}, Names(facility.GetFacilityDetails(1)))
        ' GetFacilityDefaultLocations for the same facility is expected to yield a single Facility
        ' table.
        Assert.Equal({"Facility"}, Names(facility.GetFacilityDefaultLocations(1)))
        Assert.Equal("Invoice", facility.GetFacilityReportTemplate(1).Tables("FacilityReportTemplates").Rows(0)("Template"))
        ' GetDefaultFacilityNestingDetails takes no facility id. Its first table is named
        ' FacilityNestingDetails.
        Assert.Equal(3.0, facility.GetDefaultFacilityNestingDetails().Tables("FacilityNestingDetails").Rows(0)("Kerf"))
    End Sub

    <Fact>
    Public Sub SYS04_RolesWithTheirObjectActions()
        Dim role As New Role(User, Url)
        role.Insert(Data(T("Role", "Name", "Planner")))
        ' The criteria array carries a trailing-asterisk pattern in its third slot. Only the
        ' result's table name is asserted.
        Dim found As DataSet = role.Search(New Object() {DBNull.Value, DBNull.Value, "Plan*"})
        Assert.Equal("Role", found.Tables(0).TableName)
        ' Four tables are supplied. Table2 holds one system object and Table3 holds two actions
        ' for the same SystemObjectID, 7.
        Given("p_obj_role_getbyid", T("Table", "id,Name", 1, "Planner"), T("Table1", "X", 1), T("Table2", "SystemObjectID,Object", 7, "Contract"), T("Table3", "SystemObjectID,Action", 7, "Read", 7, "Update"))
        Dim record As DataSet = role.GetByID(1)
        ' GetByID must relate RoleObject to RoleObjectAction so that both actions for object 7
        ' become child rows of that object's row. GetChildRows fails unless the relation exists.
        Assert.Equal(2, record.Tables("RoleObject").Rows(0).GetChildRows("RoleObjectAction").Length)
    End Sub

    <Fact>
    Public Sub SYS05_LanguagesAndTranslations()
        Given("p_obj_language_getbyid", T("Table", "code,Name", "fr", "Français"), T("Table1", "Text,Translation", "Save", "Enregistrer"))
        Given("p_obj_language_get_language_settings", T("R", "RTL,LanguageCode", 1, "ar"))
        Given("p_obj_language_export", T("Table", "LanguageID,Name", 2, "French"), T("Table1", "Text,Translation", "Save", "Enregistrer"))
        Dim language As New Language(User, Url)
        ' Language GetByID takes the language code string rather than a numeric id. It returns a
        ' DataSet named LanguageObject with a LanguageStringTranslation table.
        Dim french As DataSet = language.GetByID("fr")
        Assert.Equal({"LanguageObject", "Enregistrer"}, {french.DataSetName, french.Tables("LanguageStringTranslation").Rows(0)("Translation").ToString()})
        ' GetRTLLanguageSetting is expected to return the RTL column of the first row as an
        ' integer, 1 for the code asked.
        Assert.Equal(1, language.GetRTLLanguageSetting("ar"))
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Language><Code>de</Code></Language>")
        ' Import reads the file and returns True. Its text must reach the import procedure
        ' unchanged as the XML parameter.
        Assert.True(language.Import(file))
        Assert.Equal("<Language><Code>de</Code></Language>", LastCall("p_obj_language_import")("XML"))
        Dim export As String = Path.GetTempFileName()
        ' With the translations-only flag set to True, the exported file must contain
        ' LanguageStringTranslation elements, and the flag must reach the procedure as "1".
        language.ExportLanguageFile(2, export, True)
        Assert.Contains("<LanguageStringTranslation>", IO.File.ReadAllText(export))
        Assert.Equal("1", LastCall("p_obj_language_export")("TranslationsOnly"))
    End Sub

    <Fact>
    Public Sub SYS06_CrossReferencesOfChosenSectionTypesAreImported()
        Dim file As String = Path.GetTempFileName()
        ' The file holds two regions, each with one section type. UB sits under UK and UC sits
        ' under US.
        IO.File.WriteAllText(file, "<?xml version=""1.0""?><root><ItemCrossReference><region name=""UK""><sectionType sectionTypeName=""UB""><item ref=""UB1""/></sectionType></region>" &
                                   "<region name=""US""><sectionType sectionTypeName=""UC""><item ref=""UC1""/></sectionType></region></ItemCrossReference></root>")
        Dim crossReference As New ItemCrossReference(User, Url)
        ' Only UC is added to SectionTypesToBeImported. Any region whose section types are not
        ' listed should not reach the database.
        crossReference.SectionTypesToBeImported.Add("UC")
        Assert.True(crossReference.Import(file))
        ' Single requires exactly one import call, holding every kept region.
        Dim sent As String = CallsTo("p_obj_itemcrossreference_import").Single()("XML")
        ' The sent XML wraps the file's root in an Import element. The UK region is gone, and the
        ' empty item element is written with a space before the slash, as the XML serialiser does.
        Assert.Equal("<Import><root><ItemCrossReference><region name=""US""><sectionType sectionTypeName=""UC""><item ref=""UC1"" /></sectionType></region></ItemCrossReference></root></Import>", sent)
    End Sub

    <Fact>
    Public Sub SYS07_UserReportsAndMyReports()
        Given("p_obj_userreport_checkname", T("R", "Used,Name", 1, "Stock"))
        Given("p_obj_userreport_getmainviews", T("Table", "ModuleID,View", 3, "Items"))
        Given("p_obj_userreport_getsecondaryviews", T("Table", "MainViewID,View", 5, "Suppliers"))
        Given("p_obj_userreport_getviewcolumns", T("Table", "SecondaryViewID,Column", 6, "Name"))
        Given("p_obj_userreport_execute", T("Table", "id,Item", 9, "IPE200"))
        Given("p_obj_userreport_delete_preview", T("Table", "Deleted", 1))
        ' Two existid rows are supplied. Id 4 with report type 2 has Exists "1", and id 5 with
        ' type 1 has "0"; Exists is a string.
        Given("p_obj_usermyreport_existid", T("R", "Exists,ID,ReportType", "1", 4, 2, "0", 5, 1))
        Dim report As New UserReport(User, Url)
        ' CheckName returns the Used column, 1 here, for a name that is already taken.
        Assert.Equal(1, report.CheckName("Stock", 0))
        Assert.Equal("Items", report.GetMainViews(3).Tables(0).Rows(0)("View"))
        ' GetSecondaryViews and GetViewColumns each take a pair of ids. The assertions read only
        ' the first row's view or column.
        Assert.Equal("Suppliers", report.GetSecondaryViews(5, 3).Tables(0).Rows(0)("View"))
        Assert.Equal("Name", report.GetViewColumns(5, 6).Tables(0).Rows(0)("Column"))
        Assert.Equal("IPE200", report.ExecuteReport(9, Nothing).Tables(0).Rows(0)("Item"))
        ' Without a parameter DataSet, the XML parameter of the execute procedure is expected to
        ' be null rather than an empty document.
        Assert.Null(LastCall("p_obj_userreport_execute")("XML"))
        report.ExecuteReport(9, Data(T("Parameter", "Name", "From")))
        ' Given a Parameter table, ExecuteReport must serialise it into the XML parameter, which
        ' is checked by finding the parameter name.
        Assert.Contains("From", LastCall("p_obj_userreport_execute")("XML"))
        Assert.Equal(1, report.DeletePreview().Tables(0).Rows(0)("Deleted"))

        Dim mine As New UserMyReport(User, Url)
        mine.AddReport(4, UserMyReport.enuReportType.User)
        ' enuReportType.User is expected to reach the add procedure as "2", alongside the report
        ' id 4.
        Assert.Equal({"4", "2"}, {LastCall("p_obj_usermyreport_add")("ID"), LastCall("p_obj_usermyreport_add")("ReportType")})
        Assert.True(mine.ReportExists(4, UserMyReport.enuReportType.User))
        Assert.False(mine.ReportExists(5))
        Assert.False(mine.ReportExists(0))
        ' There are three ReportExists checks above but only two existid calls. So one of those
        ' checks is expected to answer without calling the procedure.
        Assert.Equal(2, CallsTo("p_obj_usermyreport_existid").Count)
        mine.Delete(4, UserMyReport.enuReportType.User)
        ' Delete passes the report type, "2" here, to the deletebyid procedure.
        Assert.Equal("2", LastCall("p_obj_usermyreport_deletebyid")("ReportType"))
    End Sub

    <Fact>
    Public Sub SYS08_NavigationFromModules()
        Given("p_obj_systemmodule_get_module_objects", T("Table", "access_type,Object", "W", "Contract"))
        Given("p_obj_systemmodule_get_navigatation_form_details", Numbered(4))
        Dim modules As New SystemModule(User, Url)
        Assert.Equal("Contract", modules.GetModuleObjects("W").Tables("SystemObjects").Rows(0)("Object"))
        ' Four supplied tables are renamed in order: SystemObjects, ReportGroups, Reports and
        ' Videos.
        Assert.Equal({"SystemObjects", "ReportGroups", "Reports", "Videos"}, Names(modules.GetNavigationFormDetails(2)))
        Given("p_obj_systemmodule_get_navigatation_form_details", Numbered(3))
        ' When only three tables come back, GetNavigationFormDetails must still return them, three
        ' in all, rather than fail on the missing fourth.
        Assert.Equal(3, modules.GetNavigationFormDetails(2).Tables.Count)
    End Sub

    <Fact>
    Public Sub SYS09_ScheduledTasks()
        Given("p_obj_systemtask_todolist", T("Table", "Task", "Backup"))
        Given("p_obj_systemtask_execute", T("R", "ExecutionID", 77))
        Dim task As New SystemTask(User, Url)
        Assert.Equal("Backup", task.GetTodoList().Tables("SystemTasks").Rows(0)("Task"))
        task.AutoReshedule(3)
        ' AutoReshedule passes the task id to the reshedule procedure as TaskID.
        Assert.Equal("3", LastCall("p_obj_systemtask_reshedule")("TaskID"))
        ' An execution id of 0 starts a new execution. The XML omits SystemTaskExecutionID, and
        ' the ExecutionID that comes back, 77, is returned.
        Assert.Equal(77, task.Logexecution(3, 0, 1, "Started"))
        Assert.DoesNotContain("SystemTaskExecutionID", LastCall("p_obj_systemtask_execute")("XML"))
        task.Logexecution(3, 77, 2, "Done")
        ' Passing 77 back logs against that same execution by putting its id into the XML as
        ' SystemTaskExecutionID.
        Assert.Contains("<SystemTaskExecutionID>77</SystemTaskExecutionID>", LastCall("p_obj_systemtask_execute")("XML"))
    End Sub

    <Fact>
    Public Sub SYS10_SoftwareUpdates()
        Given("p_obj_systemupdate_getfile", T("Table", "VersionNo,File", "9.1", "upd.zip"))
        Given("p_obj_systemupdate_getupdateversion", T("Table", "Version", "9.2"))
        Dim update As New SystemUpdate(User, Url)
        Dim file As DataSet = update.GetUpdateFile("9.1")
        ' GetUpdateFile names the DataSet Update and returns the file row for the version asked.
        Assert.Equal({"Update", "upd.zip"}, {file.DataSetName, file.Tables(0).Rows(0)("File").ToString()})
        Assert.Equal("9.2", update.Getlatestversion(""))
        ' An empty version string is expected to reach the procedure as a null Version parameter.
        Assert.Null(LastCall("p_obj_systemupdate_getupdateversion")("Version"))
        Given("p_obj_systemupdate_getupdateversion", T("Table", "Version", "9.2"))
        ' Asking with 9.3, while the procedure reports 9.2, is expected to give "0" rather than
        ' the reported version.
        Assert.Equal("0", update.Getlatestversion("9.3"))
    End Sub

    <Fact>
    Public Sub SYS11_OptionsAndVersions()
        ' Options are rows keyed by SystemOptionID. The getters below must pick the value by id: 0
        ' for the database version and 95 for the supported client versions.
        Given("p_obj_systemoption_getall", T("Table", "SystemOptionID,Value", 0, "10.4", 95, "9.0;10.0"), T("Table1", "X", 1))
        Given("p_obj_systemoption_getoptionbyid", T("Table", "id,Value", 12, "On"), T("Error", "id,Message", 13, "No such option"))
        Given("p_obj_systemoption_getcurrency", T("Table", "CurrencyID,Code", 1, "GBP"))
        Dim options As New SystemOption(User, Url)
        ' GetAll renames its two tables to SystemOption and SystemOption_Meta.
        Assert.Equal({"SystemOption", "SystemOption_Meta"}, Names(options.GetAll()))
        Assert.Equal("10.4", options.GetDBVersion())
        Assert.Equal("9.0;10.0", options.GetClientSupportedVersions())
        Assert.Equal("GBP", options.GetSystemCurrencyCode())
        Assert.Equal("On", options.GetSpecificOption(12).Tables(0).Rows(0)("Value"))
        ' For id 13 the supplied result pairs the id with an Error row instead. GetSpecificOption
        ' is then expected to return Nothing rather than a DataSet.
        Assert.Null(options.GetSpecificOption(13))
        options.SetValue(12, "Off")
        ' SetValue passes the id and the new value as parameters named id and value.
        Assert.Equal({"12", "Off"}, {LastCall("p_obj_systemoption_set_value")("id"), LastCall("p_obj_systemoption_set_value")("value")})
        Given("p_obj_systemoption_getall", T("Table", "SystemOptionID,Value", 3, "x"))
        ' With no row for id 0, GetDBVersion falls back to the string "0".
        Assert.Equal("0", options.GetDBVersion())
    End Sub

    <Fact>
    Public Sub SYS12_FilesAreAttachedToRecords()
        Dim bytes As Byte() = {1, 2, 3, 250}
        Dim attachment As DataTable = T("SystemObjectAttachment", "SystemObjectID,SystemObjectKey,FileName", 7, 5, "drawing.pdf")
        ' FileImage is added as a Byte() column, so the row carries the file as binary rather than
        ' text.
        attachment.Columns.Add("FileImage", GetType(Byte()))
        attachment.Rows(0)("FileImage") = bytes
        Dim attachments As New SystemObjectAttachment(User, Url)
        Dim id As Integer = attachments.Insert(Data(attachment))
        ' Insert must send the bytes as a Base64 FileImage parameter and strip that column from
        ' the XML. The binary then travels once, outside the XML.
        Assert.Equal(Convert.ToBase64String(bytes), LastCall("p_obj_systemobjectattachment_insert")("FileImage"))
        Assert.DoesNotContain("FileImage", LastCall("p_obj_systemobjectattachment_insert")("XML"))

        Dim update As DataTable = T("SystemObjectAttachment", "SystemObjectAttachmentID,FileName", id, "drawing-b.pdf")
        update.Columns.Add("FileImage", GetType(Byte()))
        update.Rows(0)("FileImage") = bytes
        attachments.Update(Data(update))
        ' Update sends the file the same way, as a Base64 FileImage parameter.
        Assert.Equal(Convert.ToBase64String(bytes), LastCall("p_obj_systemobjectattachment_update")("FileImage"))
        Given("p_obj_systemobjectattachment_getbykey", T("Table", "SystemObjectID,SystemObjectKey,FileName", 7, 5, "drawing-b.pdf"))
        ' GetByID here takes two keys, the system object id and the record key, and names the
        ' DataSet SystemObjectAttachmentObject.
        Dim found As DataSet = attachments.GetByID(7, 5)
        Assert.Equal({"SystemObjectAttachmentObject", "drawing-b.pdf"}, {found.DataSetName, found.Tables("SystemObjectAttachment").Rows(0)("FileName").ToString()})
    End Sub

    <Fact>
    Public Sub SYS13_BarcodeInterfacesAndTheUploadWizard()
        Dim barcode As New BarcodeInterface(User, Url)
        Dim id As Integer = barcode.Insert(Data(T("BarcodeInterface", "Name,Script", "Hand scanner", "Split(',')")))
        ' The script travels as its own Script parameter beside the XML.
        Assert.Equal("Split(',')", LastCall("p_obj_barcodeinterface_insert")("Script"))
        barcode.Update(Data(T("BarcodeInterface", "BarcodeInterfaceID,Name,Script", id, "Hand scanner", "Split(';')")))
        ' The update must overwrite the stored record under the id returned by Insert.
        Assert.Equal("Split(';')", StandIn.Store.Records("barcodeinterface")(id).Tables(0).Rows(0)("Script"))

        Dim upload As DataSet = Data(T("BarcodeUpload", "Barcode", "B1*2"), T("BarcodeUpload_Meta", "X", 1))
        ' The upload carries a _Meta table, which must be left out of the parse XML. The last
        ' argument, 3, arrives as ProcessingOptions.
        barcode.BarcodeListingParse(upload, Session, id, 3)
        Assert.DoesNotContain("_Meta", LastCall("p_obj_barcode_upload_parse")("XML"))
        Assert.Equal("3", LastCall("p_obj_barcode_upload_parse")("ProcessingOptions"))
        Given("p_obj_barcode_upload_get", T("Table", "SessionGuid,Barcode", Session, "B1*2"), T("Table1", "X", 1), T("Table2", "Type,Count", "Mark", 1))
        ' With True as the second argument, three tables come back, renamed BarcodeUploads,
        ' BarcodeUploads_Meta and RecordTypeCounts.
        Assert.Equal({"BarcodeUploads", "BarcodeUploads_Meta", "RecordTypeCounts"}, Names(barcode.BarcodeListingGet(Session, True)))
        barcode.BarcodeListingRevalidateMarks(id, Session, upload, 1)
        barcode.BarcodeListingMove(upload, Session, 1, True)
        ' True for ignoring invalid processes arrives as "1". MovedOn is expected to be null
        ' because no move date is passed.
        Assert.Equal({"1", Nothing}, {LastCall("p_obj_barcode_upload_move")("IgnoreInvalidProcesses"), LastCall("p_obj_barcode_upload_move")("MovedOn")})
        barcode.RemoveTempWizardRecords(Session)
        Assert.Equal(Session, LastCall("p_obj_barcode_upload_delete")("SessionGUID"))
        ' Only one revalidate call is expected, from the single BarcodeListingRevalidateMarks
        ' above.
        Assert.Single(CallsTo("p_obj_barcode_upload_revalidatemark"))
    End Sub

    <Fact>
    Public Sub SYS14_RfAndInventoryBarcodesAreScanned()
        Given("p_obj_barcode_rf_validate", T("Table", "Barcode,Result", "B1", 0), T("Table1", "Process", "Paint"), T("Table2", "X", 1), T("Table3", "MarkItem", "P1"))
        Given("p_obj_barcode_rf_progress", T("R", "PTMID,MoveForwards", 88, 1))
        Given("p_obj_barcode_rf_add_item_to_delivery_note", T("Table", "PWOCID,Result", 30, 1))
        Given("p_obj_inventory_barcode_get", T("Table", "ID,Bar", 1, "IPE200"), T("Table1", "ID,MarkItem", 1, "P1", 1, "P2"))
        Dim barcode As New BarcodeInterface(User, Url)
        Dim scan As DataSet = barcode.RFBarcodingValidate(Session, "B1", 4, "2026-12-15 10:00", 1)
        ' The validate result's four tables are renamed in order to ReturnValue, Processes,
        ' ProposedMovements and MarkItemDetails.
        Assert.Equal({"ReturnValue", "Processes", "ProposedMovements", "MarkItemDetails"}, Names(scan))
        ' RFBarcodingProgress returns the PTMID column of the progress result, 88 here.
        Assert.Equal(88, barcode.RFBarcodingProgress(Session, 1))
        ' The delivery-note result's table is renamed ReturnValue, and its Result column is read
        ' back.
        Assert.Equal(1, barcode.RFAddItemToDeliveryNote(30, 2, 5).Tables("ReturnValue").Rows(0)("Result"))
        barcode.InventoryBarcodeListingParse(Data(T("Scan", "Barcode", "INV-1")), Session, 3)
        ' The third argument of InventoryBarcodeListingParse arrives as BarcodeInterfaceID.
        Assert.Equal("3", LastCall("p_obj_inventory_barcode_parse")("BarcodeInterfaceID"))
        Dim inventory As DataSet = barcode.InventoryBarcodeListingGet(Session)
        ' The two supplied tables share ID 1. The MarkItem rows P1 and P2 must come back as
        ' children of the InventoryBar row through a relation on ID.
        Assert.Equal(2, inventory.Tables("InventoryBar").Rows(0).GetChildRows("MarkItem").Length)
    End Sub

    <Fact>
    Public Sub SYS15_UsersLogInAndOut()
        Given("p_obj_user_login", T("Table", "UserName,Password,UserID", "ann", "secret", 3))
        Given("p_obj_user_get_sessions", T("Table", "SessionID", "S-1"))
        Dim users As New User(User, Url)
        Dim id As Integer = users.Insert(Data(T("User", "Name,Notes", "ann", DBNull.Value)))
        ' A DBNull Notes value is expected to reach the insert procedure as an empty string rather
        ' than null.
        Assert.Equal("", LastCall("p_obj_user_insert")("Notes"))
        users.Update(Data(T("User", "UserID,Name,Notes", id, "ann", "Welder")))
        Assert.Equal("Welder", LastCall("p_obj_user_update")("Notes"))
        ' Login returns the user's row with its UserID, 3.
        Assert.Equal(3, users.Login("ann", "secret", 1, "PC1").Tables(0).Rows(0)("UserID"))
        ' A non-matching password gives an empty first table rather than an exception.
        Assert.Empty(users.Login("ann", "wrong", 1, "PC1").Tables(0).Rows)
        Assert.Equal("S-1", users.GetSessions().Tables(0).Rows(0)("SessionID"))
        users.UpdateSession(3, "S-2", "S-1", "W1", "L1", "PC1")
        ' UpdateSession maps its arguments to id, SessionID, OldSessionID and ComputerName. The
        ' new session comes second and the old one third.
        Assert.Equal({"3", "S-2", "S-1", "PC1"}, {LastCall("p_obj_user_update_session")("id"), LastCall("p_obj_user_update_session")("SessionID"), LastCall("p_obj_user_update_session")("OldSessionID"), LastCall("p_obj_user_update_session")("ComputerName")})
        users.Logout("ann", "3", "S-2", "W1", "L1")
        ' Logout passes the user name and the current session id.
        Assert.Equal({"ann", "S-2"}, {LastCall("p_obj_user_logout")("UserName"), LastCall("p_obj_user_logout")("SessionID")})
    End Sub

    <Fact>
    Public Sub SYS16_PermissionsAndAllowedFacilities()
        ' Denials come back as Error rows keyed by object and action. A check is False when a row
        ' matches the asked action, and True when no row does.
        Given("p_sup_get_user_object_permissions", T("Error", "SystemObjectID,action,Message", 7, "ADMIN", "Not an administrator", 7, "Move", "Cannot move"))
        Given("p_obj_user_get_systemobject_permissions", T("Error", "Message", "Broken"))
        Given("p_obj_user_get_allowed_reports", T("Table", "Report", "Stock"))
        Given("p_obj_user_get_facilities_by_object", T("Table", "SystemObjectID,action,IncludeRead,FacilityID", 7, "Update", True, 2))
        Given("p_obj_user_get_reset_gridlayouts_enabled", T("Table", "Return", True))
        Dim users As New User(User, Url)
        ' Administrator matches the ADMIN row, so the check is False.
        Assert.False(users.VerifyUserPermissionsBySystemObjectID(7, BaseBusinessObject.enuPermissionType.Administrator))
        Assert.True(users.VerifyUserPermissionsBySystemObjectID(7, BaseBusinessObject.enuPermissionType.Delete))
        ' Delete has no denial row and so gives True. The action reaches the procedure upper-cased
        ' as DELETE.
        Assert.Equal("DELETE", LastCall("p_sup_get_user_object_permissions")("action"))
        ' The second check form takes an enuSystemAction. Move matches a denial row and is
        ' refused, while Read has none and is allowed.
        Assert.False(users.VerifyUserPermissionsBySystemObjectID1(7, BaseBusinessObject.enuSystemAction.Move))
        Assert.True(users.VerifyUserPermissionsBySystemObjectID1(7, BaseBusinessObject.enuSystemAction.Read))
        ' An Error table from the permissions procedure makes GetAllSystemObjectPermissions return
        ' Nothing.
        Assert.Null(users.GetAllSystemObjectPermissions())
        Assert.Equal("Stock", users.GetAllReportPermissions().Tables(0).Rows(0)("Report"))
        ' The object id, the action and the include-read flag narrow the facilities. The first
        ' allowed FacilityID is 2.
        Assert.Equal(2, users.GetUserFacilitiesBySystemObjectPermission(7, BaseBusinessObject.enuSystemAction.Update, True).Tables(0).Rows(0)("FacilityID"))
        Assert.True(users.GetUserCanResetLayoutsGlobally())
        Given("p_obj_user_get_reset_gridlayouts_enabled", T("Error", "Message", "No"))
        ' The first result's Return column gives True. After an Error result is supplied, the same
        ' call must give False.
        Assert.False(users.GetUserCanResetLayoutsGlobally())
    End Sub

    <Fact>
    Public Sub SYS17_PlanningCalendarsWithWeeksBasesAndExceptions()
        Dim calendars As New PlanningCalendar(User, Url)
        ' The facility id arrives as FacilityID, and the calendar's _Meta table must be left out
        ' of the insert XML.
        Dim facilityCalendar As Integer = calendars.FacilityCalendarInsert(2, Data(T("PlanningCalendar", "Name", "Works"), T("PlanningCalendar_Meta", "X", 1)))
        Assert.Equal("2", LastCall("p_obj_planningcalendar_insert")("FacilityID"))
        Assert.DoesNotContain("_Meta", LastCall("p_obj_planningcalendar_insert")("XML"))
        calendars.EmployeeCalendarInsert(4, Data(T("PlanningCalendar", "Name", "Ann")))
        calendars.ProductionWorkStationCalendarInsert(6, Data(T("PlanningCalendar", "Name", "Saw 1")))
        ' All three typed inserts use one procedure, each setting only its own owner parameter.
        ' The second call carries EmployeeID 4 and the third ProductionWorkStationID 6.
        Assert.Equal({"4", "6"}, {CallsTo("p_obj_planningcalendar_insert")(1)("EmployeeID"), CallsTo("p_obj_planningcalendar_insert")(2)("ProductionWorkStationID")})
        Assert.Equal("PlanningCalendar", calendars.FacilityCalendarSearch(2, New Object() {Nothing, Nothing, "Works"}).Tables(0).TableName)
        ' Criteria slots map to rows, id and name in that order. Here rows is null and name is
        ' "Works".
        Assert.Equal({"2", "Works", Nothing}, {LastCall("p_obj_planningcalendar_search")("FacilityID"), LastCall("p_obj_planningcalendar_search")("name"), LastCall("p_obj_planningcalendar_search")("rows")})
        ' An empty criteria array is accepted for a search.
        calendars.EmployeeCalendarSearch(4, New Object() {})
        calendars.ProductionWorkStationCalendarSearch(6, New Object() {10, 3})
        ' A two-slot array {10, 3} becomes rows "10" and id "3", which confirms that the slot
        ' order is rows, id, name.
        Assert.Equal({"6", "10", "3"}, {LastCall("p_obj_planningcalendar_search")("ProductionWorkStationID"), LastCall("p_obj_planningcalendar_search")("rows"), LastCall("p_obj_planningcalendar_search")("id")})

        Given("p_obj_planningcalendar_getbyid", T("Table", "id,Name", facilityCalendar, "Works"), T("Table1", "X", 1))
        ' Calendar GetByID renames its two tables to PlanningCalendar and PlanningCalendar_Meta.
        Assert.Equal({"PlanningCalendar", "PlanningCalendar_Meta"}, Names(calendars.GetByID(facilityCalendar)))
        calendars.Update(Data(T("PlanningCalendar", "PlanningCalendarID,Name", facilityCalendar, "Main works")))
        Assert.Equal("Main works", StandIn.Store.Records("planningcalendar")(facilityCalendar).Tables(0).Rows(0)("Name"))
        calendars.Delete(facilityCalendar)
        ' Delete must remove the calendar's record from the store entirely.
        Assert.False(StandIn.Store.Records("planningcalendar").ContainsKey(facilityCalendar))

        Given("p_obj_planningcalendar_getbasecalendars", Numbered(2))
        ' The base calendars of calendar 2 come back renamed PlanningCalendarBase and
        ' PlanningCalendarBase_Meta.
        Assert.Equal({"PlanningCalendarBase", "PlanningCalendarBase_Meta"}, Names(calendars.GetCalendarBaseInstances(2)))
        calendars.UpdateCalendarBaseInstances(2, Data(T("PlanningCalendarBase", "BaseID", 1)))
        ' UpdateCalendarBaseInstances passes the calendar id as id.
        Assert.Equal("2", LastCall("p_obj_planningcalendar_updatebasecalendars")("id"))

        ' The working week is inserted under calendar 2, and the returned id keys the later
        ' update, read and delete.
        Dim week As Integer = calendars.CalendarWorkingWeekInsert(2, Data(T("PlanningWorkWeek", "Name", "Standard")))
        calendars.CalendarWorkingWeekUpdate(Data(T("PlanningWorkWeek", "PlanningWorkWeekID,Name", week, "Winter")))
        Assert.Equal("Winter", StandIn.Store.Records("planningworkweek")(week).Tables(0).Rows(0)("Name"))
        Given("p_obj_planningcalendar_getworkweeks", T("Table", "id,Name", 2, "Winter"))
        Assert.Equal("Winter", calendars.GetCalendarWorkingWeeks(2).Tables("PlanningWorkWeek").Rows(0)("Name"))
        Given("p_obj_planningworkweek_getbyid", Numbered(6))
        ' The sixth table, at index 5, of a working week must be named PlanningWorkingTime_Meta.
        Assert.Equal("PlanningWorkingTime_Meta", calendars.CalendarWorkingWeekGetByID(week).Tables(5).TableName)
        calendars.CalendarWorkingWeekDeleteByID(week)
        ' Deleting the only week leaves the planningworkweek store empty.
        Assert.Empty(StandIn.Store.Records("planningworkweek"))

        Dim holiday As Integer = calendars.CalendarExceptionInsert(2, Data(T("PlanningException", "Name", "Christmas")))
        calendars.CalendarExceptionUpdate(Data(T("PlanningException", "PlanningExceptionID,Name", holiday, "Christmas Day")))
        Given("p_obj_planningcalendar_getexceptions", T("Table", "id,Name", 2, "Christmas Day"))
        Assert.Equal("Christmas Day", calendars.GetCalendarExceptions(2).Tables("PlanningException").Rows(0)("Name"))
        Given("p_obj_planningexception_getbyid", Numbered(4))
        ' The third table, at index 2, of an exception is expected to be named
        ' PlanningWorkingTime.
        Assert.Equal("PlanningWorkingTime", calendars.CalendarExceptionGetByID(holiday).Tables(2).TableName)
        calendars.CalendarExceptionDeleteByID(holiday)
        ' As with weeks, deleting the only exception empties its store.
        Assert.Empty(StandIn.Store.Records("planningexception"))
    End Sub

    <Fact>
    Public Sub SYS17_CalendarsRefuseTheGeneralJobs()
        Dim calendars As New PlanningCalendar(User, Url)
        ' The general Insert is refused with NotSupportedException and a message pointing to the
        ' typed calendar inserts.
        Dim ex As Exception = Assert.Throws(Of NotSupportedException)(Function() calendars.Insert(Data(T("PlanningCalendar", "Name", "x"))))
        Assert.Equal("Use specific Facility, Employee or ProductionWorkStation Calendar Insert", ex.Message)
        Assert.Throws(Of NotSupportedException)(Function() calendars.Search(New Object() {DBNull.Value, DBNull.Value, DBNull.Value}))
        Assert.Throws(Of NotSupportedException)(Function() calendars.GetUserFields())
        ' No call at all reaches StandIn.Store, so Insert, Search and GetUserFields must throw
        ' before any database call is made.
        Assert.Empty(StandIn.Store.Calls)
    End Sub

    <Fact>
    Public Sub SYS18_EffectiveWorkingTime()
        Given("p_obj_planningcalendar_get_effective", T("Table", "Day,Minutes", "Mon", 450))
        Dim calendars As New PlanningCalendar(User, Url)
        ' The facility form passes calendar id 5 as CalendarID, and its result table is renamed
        ' PlanningWorkingTime.
        Assert.Equal(450, calendars.GetFacilityWorkingTime(2, #12/14/2026#, #12/18/2026#, 5).Tables("PlanningWorkingTime").Rows(0)("Minutes"))
        Assert.Equal({"2", "5"}, {LastCall("p_obj_planningcalendar_get_effective")("FacilityID"), LastCall("p_obj_planningcalendar_get_effective")("CalendarID")})
        calendars.GetEmployeeWorkingTime(4, #12/14/2026#, #12/18/2026#)
        ' The employee form sends EmployeeID and leaves FacilityID and CalendarID null.
        Assert.Equal({"4", Nothing, Nothing}, {LastCall("p_obj_planningcalendar_get_effective")("EmployeeID"), LastCall("p_obj_planningcalendar_get_effective")("FacilityID"), LastCall("p_obj_planningcalendar_get_effective")("CalendarID")})
        ' The workstation form names the DataSet PlanningCalendar and sends
        ' ProductionWorkStationID.
        Assert.Equal("PlanningCalendar", calendars.GetProductionWorkStationWorkingTime(6, #12/14/2026#, #12/18/2026#).DataSetName)
        Assert.Equal("6", LastCall("p_obj_planningcalendar_get_effective")("ProductionWorkStationID"))
    End Sub

    <Fact>
    Public Sub SYS19_SystemAdministration()
        Given("p_obj_systemtools_backup_database", T("R", "Result,FileName", "Backup complete", "/backups/db.bak"))
        Given("sp_executesql", T("Table", "name", "master", "lorvivia", "tempdb", "archive"))
        Given("p_sup_get_installation_log", T("Table", "Version,HotFixVersion,Entry", "10.4", 2, "Hotfix 2", "10.3", 0, "Base"))
        Given("p_sup_get_last_installed_version", T("Table", "Version", "10.4"))
        Given("p_sup_get_server_info", T("Table", "Server", "SQL1"), T("Table1", "Drive,FreeGB", "C", 40))
        Given("p_obj_system_details", T("Table", "Users", 12))
        Given("p_obj_systemobject_get_id_from_name", T("R", "ID,ObjectName", 15, "Insert"))
        Given("p_obj_system_about", T("Table", "Version", "10.4"))
        Dim tools As New SystemTools(User, Url)
        ' BackupDatabase returns the Result column of the backup procedure.
        Assert.Equal("Backup complete", tools.BackupDatabase("/backups/db.bak"))
        ' The server name passed to the backup procedure is this machine's name.
        Assert.Equal(Environment.MachineName, LastCall("p_obj_systemtools_backup_database")("ServerName"))
        ' Four names are supplied. The expected list drops master and tempdb and sorts the rest
        ' alphabetically.
        Assert.Equal({"archive", "lorvivia"}, tools.GetServerDatabases().Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString()).ToArray())
        ' The query is recorded under master..sp_executesql, with the select text as its statement
        ' parameter.
        Assert.Equal("SELECT name FROM master.sys.sysdatabases", LastCall("master..sp_executesql")("statement"))
        ' Without arguments, both installation log rows come back in a table named
        ' InstallationLog.
        Assert.Equal(2, tools.GetServerInstallationLog().Tables("InstallationLog").Rows.Count)
        ' With a version, only that version's row remains. Adding hotfix number 2 narrows the
        ' result to the matching entry.
        Assert.Equal(1, tools.GetServerInstallationLog("10.4").Tables(0).Rows.Count)
        Assert.Equal("Hotfix 2", tools.GetServerInstallationLog("10.4", 2).Tables(0).Rows(0)("Entry"))
        Assert.Equal("10.4", tools.GetLastInstalled().Tables("LastInstalled").Rows(0)("Version"))
        Assert.Equal({"ServerInfo", "FixedDriveInfo"}, Names(tools.GetServerInformation()))
        Assert.Equal(12, tools.GetSystemDetails().Tables(0).Rows(0)("Users"))
        ' GetBusinessObjectIDFromName returns the ID column, 15, for the action and object names
        ' given.
        Assert.Equal(15, tools.GetBusinessObjectIDFromName("Insert", "Contract"))
        Dim grades As String = Path.GetTempFileName()
        IO.File.WriteAllText(grades, "<Grades><Grade>S355</Grade></Grades>")
        tools.ImportStruCadGrades(grades, 3)
        ' The grades file's text and the region id 3 reach the import procedure as XML and
        ' RegionID.
        Assert.Equal({"3", "<Grades><Grade>S355</Grade></Grades>"}, {LastCall("p_obj_systemtools_import_strucad_grades")("RegionID"), LastCall("p_obj_systemtools_import_strucad_grades")("XML")})
        Assert.Equal("10.4", New SystemAbout(User, Url).GetInfo().Tables(0).Rows(0)("Version"))
    End Sub

    <Fact>
    Public Sub SYS20_LicenceAndDongleStayInForce()
        Dim tools As New SystemTools(User, Url)
        ' The dongle check is expected to throw an Exception whose message names xp_dongle.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() tools.ValidateDongleSecurity(1, "guid"))
        Assert.Contains("xp_dongle", ex.Message)
        Assert.Throws(Of Exception)(Function() tools.WriteDongleSecurity(1, "guid"))
        ' GetLicenceDetails returns an empty string for a named value, and with no argument an
        ' empty DataSet.
        Assert.Equal("", tools.GetLicenceDetails("SEATS"))
        Assert.Empty(tools.GetLicenceDetails().Tables)
        ' Given refuses, with InvalidOperationException, to supply results for the licence and
        ' dongle procedures.
        Assert.Throws(Of InvalidOperationException)(Sub() Given("p_obj_Licence_getbyid", T("Licence", "Value,Data", "SEATS", "99")))
        Assert.Throws(Of InvalidOperationException)(Sub() Given("master..xp_dongle", T("Dongle", "Valid", 1)))
        ' Licence XML is sent straight through Database to each of the three licence-writing
        ' procedures. The assertions afterwards require licence details and the dongle check to be
        ' unchanged.
        For Each procedure As String In {"p_obj_licence_update", "p_sup_licence_import", "p_obj_essentials_licence_insert"}
            Dim db As New Database(procedure, Url)
            db.Add("@XML", "<Licence><LicenceID>0</LicenceID><Value>SEATS</Value><Data>50</Data></Licence>")
            db.Execute(Database.ResultType.Scalar)
        Next
        Assert.Equal("", tools.GetLicenceDetails("SEATS"))
        Assert.Empty(tools.GetLicenceDetails().Tables)
        Assert.Throws(Of Exception)(Function() tools.ValidateDongleSecurity(1, "guid"))
    End Sub

    <Fact>
    Public Sub SYS24_NotificationsAndTheirSettings()
        ' For id 5, Result 0 gives True. For id 6, Result 1 gives False.
        Given("p_obj_systemnotificationmessage_markasprocessing", T("R", "Result,ID", 0, 5, 1, 6))
        Given("p_obj_systemobject_notification_settings_search", T("Table", "SystemObjectID,Insert", 7, True))
        Dim message As New SystemNotificationMessage(User, Url)
        Assert.True(message.MarkAsProcessing(5))
        Assert.False(message.MarkAsProcessing(6))
        message.MarkAsProcessed(5)
        ' Omitting notes sends a null notes parameter.
        Assert.Null(LastCall("p_obj_systemnotificationmessage_markasprocessed")("notes"))
        message.MarkAsProcessed(5, "Sent")
        Assert.Equal("Sent", LastCall("p_obj_systemnotificationmessage_markasprocessed")("notes"))
        message.MarkAsFailed(6, "SMTP down")
        message.Reset(6)
        ' MarkAsFailed passes its message as Notes, and Reset passes the message id as ID.
        Assert.Equal({"SMTP down", "6"}, {LastCall("p_obj_systemnotificationmessage_markasfailed")("Notes"), LastCall("p_obj_systemnotificationmessage_reset")("ID")})

        Dim settings As New SystemNotifcationSettings(User, Url)
        settings.EnableNotification(7, SystemNotifcationSettings.NotficationEventType.Update)
        Dim enabled = LastCall("p_obj_systemobject_update_notification_settings")
        ' Enabling only Update sends Update as "1" and leaves Insert and Delete null.
        Assert.Equal({Nothing, "1", Nothing}, {enabled("Insert"), enabled("Update"), enabled("Delete")})
        settings.DisableNotification(7, SystemNotifcationSettings.NotficationEventType.All)
        Dim disabled = LastCall("p_obj_systemobject_update_notification_settings")
        ' NotficationEventType.All sets all three flags, here to "0".
        Assert.Equal({"0", "0", "0"}, {disabled("Insert"), disabled("Update"), disabled("Delete")})
        settings.SetNotification(7, True, False, True)
        ' SetNotification maps each Boolean to "1" or "0" for Insert, Update and Delete in that
        ' order.
        Assert.Equal({"1", "0", "1"}, {LastCall("p_obj_systemobject_update_notification_settings")("Insert"), LastCall("p_obj_systemobject_update_notification_settings")("Update"), LastCall("p_obj_systemobject_update_notification_settings")("Delete")})
        ' GetNotificationSettings returns the settings rows, and the Insert flag of object 7 reads
        ' back as True.
        Assert.True(CBool(settings.GetNotificationSettings().Tables(0).Rows(0)("Insert")))
    End Sub

End Class
