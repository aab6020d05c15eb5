' Holds barcode interface settings and drives barcode upload work through stored procedures. The
' constructor names the CRUD, import and export procedures, and Insert and Update are overridden
' to send the dataset XML together with the Script column of its first row. A session GUID ties
' the upload methods together: BarcodeListingParse sends a listing to the parse procedure,
' BarcodeListingGet and BarcodeListingRevalidateMarks read and recheck that session,
' BarcodeListingMove passes it to the move procedure, and RemoveTempWizardRecords deletes its
' rows. The RF methods validate and progress single scanned barcodes, and the Inventory pair
' parses and reads inventory barcodes joined by a parent-child relation.
Imports VelveTra.Base

Namespace SystemSettings
Public Class BarcodeInterface
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "BarcodeInterface"
        Me.TableAlias2 = "BarcodeInterface_Meta"
        Me.TableAliasSearch = "BarcodeInterface"

        Me.StoredProcInsert = "p_obj_BarcodeInterface_insert"
        Me.StoredProcUpdate = "p_obj_BarcodeInterface_update"
        Me.StoredProcDelete = "p_obj_BarcodeInterface_delete"
        Me.StoredProcSearch = "p_obj_BarcodeInterface_search"
        Me.StoredProcGetByID = "p_obj_BarcodeInterface_getbyid"

		Me.StoredProcDeleteByID = "p_obj_BarcodeInterface_deletebyid"
		Me.StoredProcExport = "p_obj_BarcodeInterface_export"
        Me.StoredProcImport = "p_obj_BarcodeInterface_import"
    End Sub

    Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
        Dim lobjDatabase As Support.Database

        ' An empty insert procedure name exits at once, so the function returns Integer's default
        ' of 0 without touching the database.
        If Me.StoredProcInsert = "" Then Exit Function

        lobjDatabase = New Support.Database(Me.StoredProcInsert, Me.ConnectString, True)
        lobjDatabase.Add("@UserName", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml)
        ' Script is read from row 0 of table 0, so the dataset needs at least one table with at
        ' least one row; otherwise the indexer throws before anything is executed.
        lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
        Return CInt(lobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True))
    End Function

    ''' <summary>
    ''' tobjDataSet is typed Object, so GetXml and Tables are resolved late, at run time; an
    ''' argument without those members fails only when the call is reached.
    ''' </summary>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)
        Dim lobjDatabase As Support.Database

        If Me.StoredProcUpdate = "" Then Exit Sub
        lobjDatabase = New Support.Database(Me.StoredProcUpdate, Me.ConnectString, True)
        lobjDatabase.Add("@UserName", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml)
        lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
        lobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub BarcodeListingParse(ByVal tobjDataSet As DataSet, ByVal pstrSessionGuid As String, ByVal pintBarcodeInterfaceID As Integer, ByVal pintProcessingOptions As Byte)
        ' StripMetadata runs before GetXml, so the XML that is sent is taken from the dataset as
        ' that call leaves it; BarcodeListingMove and BarcodeListingRevalidateMarks keep the same
        ' order.
        StripMetadata(tobjDataSet)

        Dim lobjDatabase As New Support.Database("p_obj_barcode_upload_parse", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml)
        lobjDatabase.Add("@BarcodeInterfaceID", pintBarcodeInterfaceID)
        lobjDatabase.Add("@SessionGuid", pstrSessionGuid)
        lobjDatabase.Add("@ProcessingOptions", pintProcessingOptions)

        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
    End Sub

    Public Function BarcodeListingGet(ByVal pstrSessionGuid As String, ByVal pblnGetUnprocessedItems As Boolean) As DataSet
        Dim lobjDatabase As New Support.Database("p_obj_barcode_upload_get", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@SessionGuid", pstrSessionGuid)
        lobjDatabase.Add("@GetUnprocessedItems", pblnGetUnprocessedItems)

        ' Tables are named by position, so the procedure must return at least three result sets in
        ' the order uploads, upload meta, record type counts; with fewer, Tables(n) throws.
        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "BarcodeUploads"
        ds.Tables(1).TableName = "BarcodeUploads_Meta"
        ds.Tables(2).TableName = "RecordTypeCounts"

        Return ds
    End Function

    Public Sub RemoveTempWizardRecords(ByVal pstrSessionGuid As String)
        Dim lobjDatabase As New Support.Database("p_obj_barcode_upload_delete", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@SessionGUID", pstrSessionGuid)
        lobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub BarcodeListingMove(ByVal tobjDataSet As DataSet, ByVal pstrSessionGuid As String, ByVal pintProcessingOptions As Byte, Optional ByVal pblnIgnoreInvalidProcesses As Boolean = False, Optional MovedOn As String = "")
        StripMetadata(tobjDataSet)

        Dim lobjDatabase As New Support.Database("p_obj_barcode_upload_move", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml)
        lobjDatabase.Add("@SessionGUID", pstrSessionGuid)
        lobjDatabase.Add("@ProcessingOptions", pintProcessingOptions)
        lobjDatabase.Add("@IgnoreInvalidProcesses", pblnIgnoreInvalidProcesses)
        ' The default empty MovedOn leaves @MovedOn out, while @IgnoreInvalidProcesses is always
        ' sent and is False when the caller omits it.
        If MovedOn <> "" Then lobjDatabase.Add("@MovedOn", MovedOn)

        lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    End Sub

    ''' <summary>
    ''' Like the parse step, this sends the stripped XML with the interface ID, session GUID and
    ''' options; the dataset that Execute returns is not kept.
    ''' </summary>
    Public Sub BarcodeListingRevalidateMarks(ByVal pintBarcodeInterfaceID As Integer, ByVal pstrSessionGuid As String, ByRef pobjDataSet As DataSet, ByVal pintProcessingOptions As Byte)
        StripMetadata(pobjDataSet)

        Dim lobjDatabase As New Support.Database("p_obj_barcode_upload_revalidatemark", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", pobjDataSet.GetXml)
        lobjDatabase.Add("@BarcodeInterfaceID", pintBarcodeInterfaceID)
        lobjDatabase.Add("@SessionGUID", pstrSessionGuid)
        lobjDatabase.Add("@ProcessingOptions", pintProcessingOptions)

        lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    End Sub

    Public Function RFBarcodingValidate(ByVal pstrSessionGUID As String, ByVal pstrBarcode As String, ByVal pintEmployee As Integer, ByVal pstrDateTime As String, ByVal pintProposedMovementChildren As Integer) As DataSet
        Dim lobjDatabase As New Support.Database("p_obj_barcode_rf_validate", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@SessionGUID", pstrSessionGUID)
        lobjDatabase.Add("@Barcode", pstrBarcode)
        lobjDatabase.Add("@EmployeeID", pintEmployee)
        lobjDatabase.Add("@DateTime", pstrDateTime)
        lobjDatabase.Add("@ProposedMovementChildren", pintProposedMovementChildren)

        ' Needs at least four result sets, or Tables(3) throws. @DateTime is passed as the
        ' caller's string and is not converted to a date here.
        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "ReturnValue"
        ds.Tables(1).TableName = "Processes"
        ds.Tables(2).TableName = "ProposedMovements"
        ds.Tables(3).TableName = "MarkItemDetails"
        Return ds
    End Function

    Public Function RFBarcodingProgress(ByVal pstrSessionGUID As String, ByVal pintMoveForwards As Integer) As Integer
        Dim lobjDatabase As New Support.Database("p_obj_barcode_rf_progress", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@SessionGUID", pstrSessionGUID)
        lobjDatabase.Add("@MoveForwards", pintMoveForwards)

        ' The scalar result goes through CInt, so it must be convertible to an Integer.
        Return CInt(lobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True))
    End Function

    Public Function RFAddItemToDeliveryNote(pintPWOCID As Integer, pintProductionDeliveryNoteID As Integer, pintProductionProcessID As Integer) As DataSet
        Dim lobjDatabase As New Support.Database("p_obj_barcode_rf_add_item_to_delivery_note", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@PWOCID", pintPWOCID)
        lobjDatabase.Add("@NoteID", pintProductionDeliveryNoteID)
        lobjDatabase.Add("@ProcessID", pintProductionProcessID)

        ' Only the first table is renamed; any further result sets keep their default names.
        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "ReturnValue"
        Return ds
    End Function

    ''' <summary>
    ''' Unlike BarcodeListingParse, this serializes BarcodeDS as given, with no StripMetadata call
    ''' first, and returns nothing.
    ''' </summary>
    Public Sub InventoryBarcodeListingParse(ByVal BarcodeDS As DataSet, ByVal SessionGuid As String, ByVal BarcodeInterfaceID As Integer)
        Dim lobjDatabase As New Support.Database("p_obj_inventory_barcode_parse", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", BarcodeDS.GetXml)
        lobjDatabase.Add("@BarcodeInterfaceID", BarcodeInterfaceID)
        lobjDatabase.Add("@SessionGuid", SessionGuid)

        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
    End Sub

    Public Function InventoryBarcodeListingGet(ByVal SessionGuid As String) As DataSet
        Dim lobjDatabase As New Support.Database("p_obj_inventory_barcode_get", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@SessionGuid", SessionGuid)

        Dim ds As DataSet = CType(lobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "InventoryBar"
        ds.Tables(1).TableName = "MarkItem"
        ' Relates each InventoryBar row to the MarkItem rows that share its ID. The False argument
        ' creates no unique or foreign key constraints, so MarkItem rows with no matching
        ' InventoryBar ID are still allowed, and duplicate parent IDs do not throw.
        ds.Relations.Add("MarkItem", ds.Tables(0).Columns("ID"), ds.Tables(1).Columns("ID"), False)

        Return ds
    End Function
End Class
End Namespace
