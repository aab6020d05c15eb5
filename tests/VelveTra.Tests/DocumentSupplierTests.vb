Imports VelveTra.Base
Imports VelveTra.DocumentManagement
Imports VelveTra.Suppliers
Imports Xunit

' DOC-01 to DOC-04 and SUP-01 to SUP-07: documents and suppliers through the database stand-in.
Public Class DocumentSupplierTests
    Inherits StandInTest

    ''' <summary>
    ''' Runs the same insert-then-read round trip over three document objects. Each object's
    ''' business object name serves both as the table written and as the table expected back, so an
    ''' insert and a GetByID that disagree on that name fail the assertion.
    ''' </summary>
    <Fact>
    Public Sub DOC01_DocumentStatusesTypesReasonsAndResponses()
        For Each record As BaseBusinessObject In New BaseBusinessObject() {New DocumentStatus(User, Url), New DocumentType(User, Url), New DocumentTransmittalReason(User, Url)}
            Dim name As String = record.GetBusinessObjectName
            Dim id As Integer = record.Insert(Data(T(name, "Name", "D-" & name)))
            Assert.Equal("D-" & name, record.GetByID(id).Tables(name).Rows(0)("Name"))
        Next
        ' Only one record sits under document_transmittal_reason after the loop. The reason
        ' object's single insert lands there, and neither of the other two objects writes into
        ' that store.
        Assert.Single(StandIn.Store.Records("document_transmittal_reason"))
        ' The flat values fill the three columns row by row, giving two rows that share id 3 but
        ' carry TransmittalID 8 and 9.
        Given("p_obj_document_transmittal_response_getbyid", T("Table", "id,TransmittalID,Response", 3, 8, "Approved", 3, 9, "Rejected"))
        ' The response object is built for transmittal 8, and True is passed as the second GetByID
        ' argument. The next checks expect only the TransmittalID 8 row, Approved, and expect True
        ' to travel as "1" in CancelRecentlyUsed.
        Dim response As DataSet = New DocumentTransmittalResponse(User, Url, 8).GetByID(3, True)
        Assert.Equal("Approved", response.Tables("DocumentTransmittalResponse").Rows.Cast(Of DataRow)().Single()("Response"))
        Assert.Equal("1", LastCall("p_obj_document_transmittal_response_getbyid")("CancelRecentlyUsed"))
    End Sub

    ''' <summary>DOC-02 and DOC-04 share the assembling of a transmittal or RFI.</summary>
    Private Sub AssertAssembles(ByVal assemble As Object)
        ' assemble is typed Object, so every call below is late-bound. That lets
        ' DocumentTransmittal and DocumentRFI share these checks as long as both expose the same
        ' method names and argument order.
        Given("p_obj_document_transmittal_getdocument", T("Table", "id,Document", 8, "GA-1"))
        Given("p_obj_document_transmittal_getrecipient", T("Table", "id,Contact", 8, "Ann"))
        Given("p_obj_document_transmittal_getresponses", T("Table", "TransmittalID,Response", 8, "Approved"))
        ' The returned DataSet is expected to be named DocumentTransmittalDocument, while its
        ' first row still holds the canned Document value GA-1.
        Assert.Equal({"DocumentTransmittalDocument", "GA-1"}, {assemble.GetDocumentTransmittalDocuments(8).DataSetName, assemble.GetDocumentTransmittalDocuments(8).Tables(0).Rows(0)("Document")})
        Assert.Equal("Ann", assemble.GetDocumentTransmittalRecipients(8).Tables(0).Rows(0)("Contact"))
        Assert.Equal("DocumentTransmittalResponses", assemble.GetTransmittalResponses(8).DataSetName)
        ' All adds and deletes run before any assertion, and each later check reads only the last
        ' call to its procedure. Another call to one of these procedures placed here would change
        ' what is checked.
        assemble.AddDocumentTransmittalDocument(8, 100)
        assemble.AddDocumentTransmittalRecipient(8, 4)
        assemble.AddDocumentTransmittalPackage(8, 30)
        assemble.AddDocumentTransmittalPackageRecipient(8, 31)
        assemble.AddDocumentTransmittalCopy(8, 7)
        assemble.AddDocumentTransmittalCopyRecipient(8, 6)
        assemble.AddDocumentDistributionListRecipient(2, 8)
        assemble.SetRecipientTeamLeader(8, 4, 1)
        assemble.DeleteDocumentTransmittalDocument(8, 100)
        assemble.DeleteDocumentTransmittalRecipient(8, 4)
        Assert.Equal({"8", "100"}, {LastCall("p_obj_document_transmittal_adddocument")("id"), LastCall("p_obj_document_transmittal_adddocument")("DocumentRevisionID")})
        ' Argument order differs by method. AddDocumentTransmittalPackage(8, 30) sends 30 as id
        ' and 8 as transmittalID, while AddDocumentTransmittalDocument(8, 100) sends 8 as id.
        Assert.Equal({"30", "8"}, {LastCall("p_obj_document_transmittal_addpackage")("id"), LastCall("p_obj_document_transmittal_addpackage")("transmittalID")})
        ' The package recipient, copy and copy recipient calls send their second argument as id
        ' (31, 7, 6), and the copy goes through the addtransmittal procedure.
        ' AddDocumentDistributionListRecipient(2, 8) instead sends its first argument, 2.
        Assert.Equal({"31", "7", "6", "2"}, {LastCall("p_obj_document_transmittal_addpackage_recipient")("id"), LastCall("p_obj_document_transmittal_addtransmittal")("id"),
                                            LastCall("p_obj_document_transmittal_addtransmittal_recipient")("id"), LastCall("p_obj_document_transmittal_add_distribution_recipient")("id")})
        ' SetRecipientTeamLeader(8, 4, 1) maps its second and third arguments to ContactID and
        ' IsLeader.
        Assert.Equal({"4", "1"}, {LastCall("p_obj_document_transmittal_set_teamleader")("ContactID"), LastCall("p_obj_document_transmittal_set_teamleader")("IsLeader")})
        Assert.Equal({"100", "4"}, {LastCall("p_obj_document_transmittal_deletedocument")("DocumentRevisionID"), LastCall("p_obj_document_transmittal_deleterecipient")("ContactID")})
    End Sub

    ''' <summary>DOC-03 and DOC-04 share the pending list, the tidy-up and marking sent.</summary>
    Private Sub AssertPendingAndSent(ByVal send As Object)
        ' The pending row carries bytype 1 and contactID 4, the same first two values then passed
        ' to GetPendingTransmittal.
        Given("p_obj_document_pending_transmittal_wizard", T("Table", "bytype,contactID,Document", 1, 4, "GA-1"))
        Dim pending As DataSet = send.GetPendingTransmittal(1, 4, 0)
        ' The DataSet is expected under the name PendingWizard, with the canned row intact.
        Assert.Equal({"PendingWizard", "GA-1"}, {pending.DataSetName, pending.Tables(0).Rows(0)("Document")})
        send.RemoveOldPending(8, 100, 4)
        ' RemoveOldPending's three arguments map in order to DocumentTransmittalID,
        ' DocumentRevisionID and RecipientID of the pending_done procedure.
        Assert.Equal({"8", "100", "4"}, {LastCall("p_obj_document_transmittal_pending_done")("DocumentTransmittalID"), LastCall("p_obj_document_transmittal_pending_done")("DocumentRevisionID"), LastCall("p_obj_document_transmittal_pending_done")("RecipientID")})
        send.SetDocumentTransmittalAsSent(8)
        Assert.Equal("8", LastCall("p_obj_document_transmittal_set_as_sent")("id"))
        ' Both sent-marking methods use one procedure in two modes: a single transmittal by id, or
        ' a batch where id is sent as 0 and the rows travel as XML in transmittals. The
        ' Transmittal table here holds two rows, IDs 8 and 9, and the XML must contain the ID 9
        ' element.
        send.SetTransmittalAsSent(Data(T("Transmittal", "ID", 8, 9)))
        Assert.Equal("0", LastCall("p_obj_document_transmittal_set_as_sent")("id"))
        Assert.Contains("<ID>9</ID>", LastCall("p_obj_document_transmittal_set_as_sent")("transmittals"))
    End Sub

    <Fact>
    Public Sub DOC02_TransmittalIsAssembled()
        AssertAssembles(New DocumentTransmittal(User, Url))
    End Sub

    <Fact>
    Public Sub DOC03_TransmittalsFromPendingRevisionsAreSent()
        ' This instance first passes the shared pending-and-sent checks, so their calls are
        ' already recorded when the wizard runs. LastCall still picks out the wizard call by its
        ' own procedure name.
        Dim transmittal As New DocumentTransmittal(User, Url)
        AssertPendingAndSent(transmittal)
        Given("p_obj_document_transmittal_wizard", T("Table", "name,TransmittalID", "T-1", 8))
        ' The pending DataSet holds one revision, 100. Two of the numeric arguments are 2, so the
        ' reasonID and Copies checks do not show which position feeds which parameter.
        Dim created As DataSet = transmittal.CreateTransmittalFromWizard(Data(T("Pending", "DocumentRevisionID", 100)), "T-1", 4, 2, 1, 3, #1/15/2027#, "Please review", 0, 1, 5, 2, 12)
        ' The returned DataSet is the wizard procedure's result, so TransmittalID 8 comes straight
        ' from the canned row.
        Assert.Equal(8, created.Tables(0).Rows(0)("TransmittalID"))
        Dim sent = LastCall("p_obj_document_transmittal_wizard")
        ' FacilityID is expected to arrive as null for this call.
        Assert.Equal({"2", "Please review", "2", Nothing}, {sent("reasonID"), sent("Notes"), sent("Copies"), sent("FacilityID")})
        ' ResponseDate is recorded as text; parsing it back must give the same date that was
        ' passed in.
        Assert.Equal(#1/15/2027#, Date.Parse(sent("ResponseDate")))
    End Sub

    <Fact>
    Public Sub DOC04_RequestsForInformation()
        ' The RFI runs both shared helpers, so it is expected to call the very same transmittal
        ' procedures as DocumentTransmittal for assembling, pending lists and marking sent.
        Dim rfi As New DocumentRFI(User, Url)
        AssertAssembles(rfi)
        AssertPendingAndSent(rfi)
        Given("p_obj_document_rfi_wizard", T("Table", "name,RFIID", "RFI-1", 9))
        ' CreateRFIFromWizard returns the RFI wizard procedure's result, read here for the canned
        ' RFIID 9.
        Assert.Equal(9, rfi.CreateRFIFromWizard(Data(T("Pending", "DocumentRevisionID", 100)), "RFI-1", 4, "Beam size?", "See GA", 0, 1, 5, #1/15/2027#, 12, 2).Tables(0).Rows(0)("RFIID"))
        ' Subject comes from the fourth argument, and FacilityID "2" from the last.
        Assert.Equal({"Beam size?", "2"}, {LastCall("p_obj_document_rfi_wizard")("Subject"), LastCall("p_obj_document_rfi_wizard")("FacilityID")})
        ' An RFI inserted under the DocumentTransmittal table name is deleted through
        ' p_obj_document_transmittal_deletebyid with its new id, so RFIs share the transmittal
        ' delete path.
        Dim id As Integer = rfi.Insert(Data(T("DocumentTransmittal", "Name", "RFI-2")))
        rfi.Delete(id)
        Assert.Equal(id.ToString(), LastCall("p_obj_document_transmittal_deletebyid")("id"))
        ' The canned userfield table has a column but no rows, yet 40 rows are expected back, so
        ' the count does not come from those rows.
        Given("p_obj_userfield_get", T("Table", "SystemObjectName"))
        Assert.Equal(40, rfi.GetUserFields().Tables(0).Rows.Count)
        ' The object asks for user fields under the system name DocumentRFI.
        Assert.Equal("DocumentRFI", LastCall("p_obj_userfield_get")("SystemObjectName"))
    End Sub

    ''' <summary>
    ''' The same insert-then-read round trip as DOC01 runs over nine purchasing objects, each
    ''' writing and reading a table named after itself.
    ''' </summary>
    <Fact>
    Public Sub SUP01_RecordUpkeepOfTheSupplierObjects()
        Dim records As BaseBusinessObject() = {New PaymentTerms(User, Url), New PurchaseOrder(User, Url), New PurchaseOrderItem(User, Url), New PurchaseOrderReceiptItem(User, Url),
                                               New PurchaseInvoice(User, Url), New PurchaseInvoiceItem(User, Url), New PurchaseOrderReturn(User, Url), New RollReference(User, Url), New AdditionTemplate(User, Url)}
        For Each record As BaseBusinessObject In records
            Dim name As String = record.GetBusinessObjectName
            Dim id As Integer = record.Insert(Data(T(name, "Name", "P-" & name)))
            Assert.Equal("P-" & name, record.GetByID(id).Tables(name).Rows(0)("Name"))
        Next
        ' SaveAsNew is expected to return the NewID value of the canned row, 40.
        Given("p_obj_additiontemplate_save_as_new", T("R", "NewID", 40))
        Assert.Equal(40, New AdditionTemplate(User, Url).SaveAsNew(Data(T("AdditionTemplate", "Name", "Galv"))))
        ' The prefill procedure yields Table and Table1. GetByID with a second argument, here 0,
        ' must return them renamed PurchaseOrderReceiptItem and PurchaseOrderReceiptItem_Meta.
        Given("p_obj_purchaseorderreceipt_prefillfromorder", T("Table", "PurchaseOrderItemID,Item", 5, "IPE200"), T("Table1", "X", 1))
        Assert.Equal({"PurchaseOrderReceiptItem", "PurchaseOrderReceiptItem_Meta"}, Names(New PurchaseOrderReceiptItem(User, Url).GetByID(5, 0)))
    End Sub

    <Fact>
    Public Sub SUP02_SuppliersAndTheirEdiReferences()
        ' Five result tables come back. The object must name Table2 Address and Table4 Contact and
        ' relate them on AddressID, because the next check walks from the address row to its child
        ' contact Ann.
        Given("p_obj_supplier_getbyid", T("Table", "id,Name", 4, "Steel Ltd"), T("Table1", "X", 1), T("Table2", "AddressID,Line1", 1, "Mill Rd"), T("Table3", "X", 1), T("Table4", "AddressID,Name", 1, "Ann"))
        ' The lookup row is expected back in a table named SUPPLIERS.
        Given("p_obj_lookup_search", T("Table", "name,Value", "SUPPLIER", "Steel Ltd"))
        ' Each uniqueness procedure returns one existing reference owned by supplier 5. Asking for
        ' that same value (ST1, RR1) gives False, and asking for a different one (ST2, PO2) gives
        ' True.
        Given("p_obj_supplier_unique_edireference", T("Table", "EDIReference,SupplierID", "ST1", 5))
        Given("p_obj_supplier_unique_rollrefedireference", T("Table", "EDIReference,SupplierID", "RR1", 5))
        Given("p_obj_supplier_unique_purchaseorderedireference", T("Table", "EDIReference,SupplierID", "PO1", 5))
        Given("p_obj_supplier_getbyrollreference_ediemail", T("Table", "Email,Name", "rolls@steel.example", "Steel Ltd"))
        Given("p_obj_supplier_getbypurchaseorder_ediemail", T("Table", "Email,Name", "orders@steel.example", "Steel Ltd"))
        Given("p_obj_supplier_getbyedireference", T("Table", "EDIReference,Name", "ST1", "Steel Ltd"))
        Dim supplier As New Supplier(User, Url)
        Assert.Equal("Ann", supplier.GetByID(4).Tables("Address").Rows(0).GetChildRows("Contact")(0)("Name"))
        Assert.Equal("Steel Ltd", supplier.GetSuppliersList().Tables("SUPPLIERS").Rows(0)("Value"))
        Assert.False(supplier.UniqueEDIReference(5, "ST1"))
        Assert.True(supplier.UniqueEDIReference(5, "ST2"))
        Assert.False(supplier.UniqueRollRefEDIReference(5, "RR1"))
        ' The third argument, True, is expected to be sent as "1" in the Return parameter.
        Assert.True(supplier.UniquePOEDIReference(5, "PO2", True))
        Assert.Equal("1", LastCall("p_obj_supplier_unique_purchaseorderedireference")("Return"))
        Assert.Equal("Steel Ltd", supplier.GetByRollReferenceEDIEmail("rolls@steel.example").Tables(0).Rows(0)("Name"))
        Assert.Equal("Steel Ltd", supplier.GetByPurchaseOrderEDIEmail("orders@steel.example").Tables(0).Rows(0)("Name"))
        ' GetByEDIReference returns the Name text of the row rather than a DataSet.
        Assert.Equal("Steel Ltd", supplier.GetByEDIReference("ST1"))
    End Sub

    <Fact>
    Public Sub SUP03_PurchaseOrderLookups()
        ' Each canned table carries columns matching the IDs passed below, for example SupplierID
        ' 4 and ContractID 5 for GetContractOrders(4, 5).
        Given("p_obj_purchaseorder_getcontractorders", T("Table", "SupplierID,ContractID,Name", 4, 5, "PO-1"))
        Given("p_obj_purchasing_getemaildetails", T("Table", "PurchaseOrderID,Email", 9, "orders@steel.example"))
        Given("p_obj_purchaseorder_getitemsupplier", T("Table", "id,SupplierID,Price", 3, 4, 700.0))
        Given("p_obj_rollreference_getlist", T("Table", "ItemID,Roll", 3, "Week 3"))
        Given("p_obj_purchaseorderitem_getopenorderlinesforexchange", T("Table", "FacilityID,ItemID,Line", 1, 3, "PO-1/2"))
        Dim order As New PurchaseOrder(User, Url)
        Assert.Equal("PO-1", order.GetContractOrders(4, 5).Tables("ContractOrders").Rows(0)("Name"))
        Assert.Equal("orders@steel.example", order.GetEMailDetails(9).Tables("EMailDetails").Rows(0)("Email"))
        Dim line As New PurchaseOrderItem(User, Url)
        ' The exchange rate 1.2 is recorded as the text "1.2", and the result DataSet is named
        ' ItemSupplierObject.
        Assert.Equal({"ItemSupplierObject", "1.2"}, {line.GetItemSupplier(3, 4, 1.2).DataSetName, LastCall("p_obj_purchaseorder_getitemsupplier")("ExchangeRate")})
        Assert.Equal("RollDates", line.GetRollReferences(3, 4).DataSetName)
        ' GetOpenOrderLinesForExchange(0, 1, 3, 6000, 0) finds the line for FacilityID 1 and
        ' ItemID 3. With zeros in the first and last places, PurchaseOrderItemID is then expected
        ' as null.
        Assert.Equal("PO-1/2", line.GetOpenOrderLinesForExchange(0, 1, 3, 6000, 0).Tables(0).Rows(0)("Line"))
        Assert.Null(LastCall("p_obj_purchaseorderitem_getopenorderlinesforexchange")("PurchaseOrderItemID"))
    End Sub

    <Fact>
    Public Sub SUP04_GoodsAreReceivedAndReversed()
        ' Table2 holds receipt items and Table4 additions, linked by RelationKey. GetByID must
        ' name and relate them so the item row's Addition child can be read.
        Given("p_obj_purchaseorderreceipt_getbyid", T("Table", "id,Name", 6, "GRN-6"), T("Table1", "X", 1), T("Table2", "RelationKey,Item", 1, "IPE200"), T("Table3", "X", 1), T("Table4", "RelationKey,Addition", 1, "Carriage"))
        Given("p_obj_purchaseorder_receipt_prefill", T("Table", "id,Item", 9, "IPE200"), T("Table1", "Addition", "Carriage"))
        Given("p_obj_purchaseorder_getpobysupplier", T("Table", "SupplierID,Name", 4, "PO-1"))
        Given("p_obj_currencyconversions", T("Table", "CurrencyID,Rate", 2, 1.17))
        Given("p_obj_purchaseorderitem_receiving_search", T("Table", "id,p1,Item", 4, 9, "IPE200"))
        Dim receipt As New PurchaseOrderReceipt(User, Url)
        Assert.Equal("Carriage", receipt.GetByID(6).Tables("PurchaseOrderReceiptItem").Rows(0).GetChildRows("Addition")(0)("Addition"))
        ' PrefillReceipt(9) renames Table1 to Addition in a DataSet named
        ' PurchaseOrderReceiptObject. Given only the one argument, it sends FacilityID as null.
        Dim prefill As DataSet = receipt.PrefillReceipt(9)
        Assert.Equal({"PurchaseOrderReceiptObject", "Carriage"}, {prefill.DataSetName, prefill.Tables("Addition").Rows(0)("Addition").ToString()})
        Assert.Null(LastCall("p_obj_purchaseorder_receipt_prefill")("FacilityID"))
        Assert.Equal("PO-1", receipt.GetSupplierPOList(4).Tables(0).Rows(0)("Name"))
        ' Three lines carry CurrencyID 2, 2 and 3, yet only two CurrencyID elements are expected
        ' in the XML sent, so repeated currencies are collapsed before the call.
        Dim rates As DataSet = receipt.GetCurrencies(T("Lines", "CurrencyID,Value", 2, 1.0, 2, 2.0, 3, 4.0), 1, #12/15/2026#)
        Assert.Equal(1.17, rates.Tables("CurrencyConversions").Rows(0)("Rate"))
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(LastCall("p_obj_currencyconversions")("XML"), "<CurrencyID>").Count)
        ' ReverseLines serialises the lines to XML for the inventory reversal procedure, keeping
        ' TransactionLineID 70.
        receipt.ReverseLines(Data(T("Line", "TransactionLineID", 70)))
        Assert.Contains("<TransactionLineID>70</TransactionLineID>", LastCall("p_obj_iteminventory_trans_reverse")("xml"))

        Dim items As New PurchaseOrderReceiptItem(User, Url)
        ' With every filter empty or zero, SearchReceiptitems returns Nothing; the following check
        ' confirms the search procedure was never called.
        Assert.Null(items.SearchReceiptitems(0, 0, "", 0, 0, "", "", #1/1/2026#, #12/31/2026#, "", "", 0, ""))
        Assert.Empty(StandIn.Store.Calls.Where(Function(c) c.Procedure = "p_obj_purchaseorderitem_receiving_search"))
        ' With 4 and 9 in the second and fourth places plus the optional 2 and date, the search
        ' sends the last two as p11 and p12 and a rows limit of 1000. The canned row's id 4 and p1
        ' 9 match those values.
        Dim found As DataSet = items.SearchReceiptitems(0, 4, "", 9, 0, "", "", #1/1/2026#, #12/31/2026#, "", "", 0, "", 2, #12/15/2026#)
        Assert.Equal({"PurchaseordersItems", "IPE200"}, {found.DataSetName, found.Tables(0).Rows(0)("Item").ToString()})
        Assert.Equal({"2", "2026", "1000"}, {LastCall("p_obj_purchaseorderitem_receiving_search")("p11"), Date.Parse(LastCall("p_obj_purchaseorderitem_receiving_search")("p12")).Year.ToString(), LastCall("p_obj_purchaseorderitem_receiving_search")("rows")})
        ' SearchReceivabletitems(4, 2) goes through the PO-by-supplier procedure and sends its
        ' second argument as FacilityID.
        Assert.Equal("PurchaseordersItems", items.SearchReceivabletitems(4, 2).DataSetName)
        Assert.Equal("2", LastCall("p_obj_purchaseorder_getpobysupplier")("FacilityID"))
    End Sub

    <Fact>
    Public Sub SUP05_LineIsAddedToAReturn()
        ' AddReturnLine's three arguments map in order to ID, InventoryID and Quantity, and the
        ' quantity 2.0 is recorded as "2".
        Call New PurchaseOrderReturn(User, Url).AddReturnLine(12, 70, 2.0)
        Assert.Equal({"12", "70", "2"}, {LastCall("p_obj_purchaseorderreturn_item_add")("ID"), LastCall("p_obj_purchaseorderreturn_item_add")("InventoryID"), LastCall("p_obj_purchaseorderreturn_item_add")("Quantity")})
    End Sub

    <Fact>
    Public Sub SUP06_InvoicesAreMatchedToReceiptsAndAdditions()
        Given("p_obj_purchaseinvoice_getitems", T("Table", "PurchaseInvoiceID,Item", 3, "IPE200"))
        ' Two receipt rows share id 4 but differ in FacilityID. GetReceipt(4) is expected to give
        ' both, and GetReceipt(4, 3) only GRN-7, the FacilityID 3 row.
        Given("p_obj_purchaseinvoiceitem_get_receipts", T("Table", "id,FacilityID,Receipt", 4, 2, "GRN-6", 4, 3, "GRN-7"))
        Given("p_obj_purchaseinvoiceitem_get_additions", T("Table", "id,Addition", 4, "Carriage"))
        Dim invoice As New PurchaseInvoice(User, Url)
        ' AddReceipt(70, 2.0, 3) sends id, qty and PurchaseInvoiceID in argument order.
        invoice.AddReceipt(70, 2.0, 3)
        Assert.Equal({"70", "2", "3"}, {LastCall("p_obj_purchaseinvoiceitem_add_receipts")("id"), LastCall("p_obj_purchaseinvoiceitem_add_receipts")("qty"), LastCall("p_obj_purchaseinvoiceitem_add_receipts")("PurchaseInvoiceID")})
        invoice.AddAddition(80, 3, 1.0)
        Assert.Equal("80", LastCall("p_obj_purchaseinvoiceitem_add_additions")("id"))
        Assert.Equal("PurchaseInvoiceItem", invoice.GetPurchaseInvoiceItems(3).DataSetName)
        Assert.Equal(2, invoice.GetReceipt(4).Tables(0).Rows.Count)
        Assert.Equal("GRN-7", invoice.GetReceipt(4, 3).Tables(0).Rows.Cast(Of DataRow)().Single()("Receipt"))
        Assert.Equal({"Addition", "Carriage"}, {invoice.GetPurchaseInvoiceAdditions(4, 0).DataSetName, invoice.GetPurchaseInvoiceAdditions(4, 0).Tables(0).Rows(0)("Addition").ToString()})

        Dim item As New PurchaseInvoiceItem(User, Url)
        ' Two lines are inserted, then removed by the two delete routes: one by ID, one from a
        ' DataSet carrying PurchaseInvoiceItemID. The purchaseinvoiceitem store must end empty.
        Dim first As Integer = item.Insert(Data(T("PurchaseInvoiceItem", "Item", "IPE200")))
        Dim second As Integer = item.Insert(Data(T("PurchaseInvoiceItem", "Item", "HEA100")))
        item.DeletePurchaseInvoiceItemByID(first)
        item.DeletePurchaseInvoiceItem(Data(T("PurchaseInvoiceItem", "PurchaseInvoiceItemID", second)))
        Assert.Empty(StandIn.Store.Records("purchaseinvoiceitem"))
    End Sub

    <Fact>
    Public Sub SUP07_SupplierItemsAndRollReferencesForNesting()
        Given("p_obj_itemsupplier_search", T("Table", "id,name,Item", 4, "IPE*", "IPE200"))
        ' GetForNesting with a second argument of 1 sends it as GetRollRef and gets the matching
        ' row; without that argument, GetRollRef is expected as null.
        Given("p_obj_rollreference_get_for_nesting", T("Table", "GetRollRef,Roll", 1, "Week 3"))
        Dim roll As New RollReference(User, Url)
        ' GetSupplierItems(10, 4, "IPE*", 2, "200", 0) sends its fourth and fifth arguments as P1
        ' and P2 and names the result table SUPPLIERITEMS.
        Assert.Equal("IPE200", roll.GetSupplierItems(10, 4, "IPE*", 2, "200", 0).Tables("SUPPLIERITEMS").Rows(0)("Item"))
        Assert.Equal({"2", "200"}, {LastCall("p_obj_itemsupplier_search")("P1"), LastCall("p_obj_itemsupplier_search")("P2")})
        Assert.Equal("Week 3", roll.GetForNesting(Data(T("Roll", "RollReferenceID", 1)), 1).Tables("RollingReferences").Rows(0)("Roll"))
        roll.GetForNesting(Data(T("Roll", "RollReferenceID", 1)))
        Assert.Null(LastCall("p_obj_rollreference_get_for_nesting")("GetRollRef"))
    End Sub

End Class
