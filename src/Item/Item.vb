' Wraps item-related stored procedures in a business object: most methods create a Database
' command for one named procedure, add the current user name and their own parameters, run it, and
' reshape the result into a scalar, a single DataRow or a DataSet. The constructor fills the
' inherited table aliases and procedure names. Insert and Update read those names and return early
' when they are empty. Write methods serialize the caller's DataSet with GetXml and send it as one
' @XML parameter. The ImportXxx methods point StoredProcImport and TableAlias1 at their own
' values, delegate to the base Import, and then restore the saved values. ItemHistory, ItemStatus
' and ItemStatus1 rename result tables and join them with DataRelations so callers can walk from
' parent rows to child rows.
Option Explicit On

Imports System.IO
Imports System.Xml
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Item
Public Class Item
    Inherits BaseBusinessObject

    'When searching on this business object should the results include a column to show if the item has a SupplierID
    Private m_HasSuppliers As Boolean
    Public Property HasSuppliers() As Boolean
        Get
            Return Me.m_HasSuppliers
        End Get
        Set(ByVal value As Boolean)
            Me.m_HasSuppliers = value
        End Set
    End Property

    'Class Constructor
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        ' Inherited aliases set once per instance. In this file only TableAlias1 is read again:
        ' the ImportXxx methods swap it and restore it afterwards.
        Me.TableAlias1 = "Item"
        Me.TableAlias2 = "Item_Meta"
        Me.TableAlias3 = "ItemSupplier"
        Me.TableAlias4 = "ItemSupplier_Meta"
        Me.TableAlias5 = "ItemSupplierLength"
        Me.TableAlias6 = "ItemCrossReference"
        Me.TableAlias7 = "ItemCustomer"
        Me.TableAlias8 = "ItemCustomer_Meta"
        Me.TableAlias9 = "ItemLength"
        Me.TableAlias10 = "ItemUsageItem"
        Me.TableAliasSearch = "Item"

        ' Inherited procedure names. Insert and Update check theirs for an empty string before
        ' calling. StoredProcImport is swapped temporarily by the ImportXxx methods.
        Me.StoredProcInsert = "p_obj_Item_insert"
        Me.StoredProcUpdate = "p_obj_Item_update"
        Me.StoredProcDelete = "p_obj_Item_delete"
        Me.StoredProcSearch = "p_obj_Item_search"
        Me.StoredProcGetByID = "p_obj_Item_getbyid"
        Me.StoredProcDeleteByID = "p_obj_item_deletebyid"
        Me.StoredProcExport = "p_obj_item_export"
        Me.StoredProcImport = "p_obj_item_import"
    End Sub

    'This is the Insert Method
    '-------------------------
    Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
        ' With no insert procedure configured, the caller gets 0 instead of a new ID and nothing
        ' is sent.
        If Me.StoredProcInsert = "" Then Return 0

        Dim lintNewItemID As Integer

        Dim lobjDatabase As New Database(Me.StoredProcInsert, Me.ConnectString, True)
        lobjDatabase.Add("@UserName", Me.UserName)
        ' Every table and row in the DataSet goes into this one XML string, not just the first
        ' row.
        lobjDatabase.Add("@XML", tobjDataSet.GetXml())
        ' Notes is also sent on its own, taken from the first row of the first table only. A
        ' missing column gives an empty string, and so does a DBNull value. When the column
        ' exists, Rows(0) is read directly, so that table needs at least one row.
        If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
            lobjDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("Notes")), tobjDataSet.Tables(0).Rows(0)("Notes"), ""))
        Else
            lobjDatabase.Add("@Notes", "")
        End If
        ' The flag is passed only when set, so a False value and an omitted parameter look the
        ' same to the procedure.
        If Me.m_HasSuppliers Then
            lobjDatabase.Add("@HasSuppliers", True)
        End If

        ' The scalar from the procedure is converted to Integer and returned as the new item ID. A
        ' DBNull scalar cannot be converted by CType and throws.
        lintNewItemID = CType(lobjDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
        Return lintNewItemID
    End Function


    ''' <summary>
    ''' The parameter is typed Object, so GetXml and Tables are resolved late at run time. The
    ''' argument must expose them the way a DataSet does, or the call fails when it reaches those
    ''' members.
    ''' </summary>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)
        If Me.StoredProcUpdate = "" Then Exit Sub



        Dim lobjDatabase As New Database(Me.StoredProcUpdate, Me.ConnectString, True)
        lobjDatabase.Add("@UserName", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml())
        ' Same Notes rule as Insert: the first row of the first table, or an empty string when the
        ' column or the value is missing. @HasSuppliers is not sent on update.
        If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
            lobjDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("Notes")), tobjDataSet.Tables(0).Rows(0)("Notes"), ""))
        Else
            lobjDatabase.Add("@Notes", "")
        End If
        ' The scalar result is discarded, so Update gives the caller no confirmation or ID.
        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Unlike Update, there is no check for an empty procedure name and no separate Notes
    ''' parameter. The Int16 flag is passed through unchanged and defaults to 0 when the caller
    ''' omits it.
    ''' </summary>
    Public Sub BatchUpdate(ByVal tobjDataSet As System.Data.DataSet, Optional ByVal ExcludeSystemSuppliers As Int16 = 0)
        Dim lobjDatabase As New Database("p_obj_item_batchupdate", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml())
        lobjDatabase.Add("@ExcludeSystemSuppliers", ExcludeSystemSuppliers)
        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub
    ''' <summary>
    ''' The two supplier IDs are sent as plain integers alongside the XML of the whole DataSet.
    ''' Which rows are copied is decided entirely on the database side.
    ''' </summary>
    Public Sub CopySupplierLengths(ByVal pDataSet As System.Data.DataSet, ByVal pOriginalSupplier As Integer, ByVal pNewSupplier As Integer)
        Dim lobjDatabase As New Database("p_obj_item_copysupplierlengths", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", pDataSet.GetXml())
        lobjDatabase.Add("@OriginalSupplier", pOriginalSupplier)
        lobjDatabase.Add("@NewSupplier", pNewSupplier)
        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    'Used to get the steel price matrix
    Public Function GetPriceMatrix(ByVal tintSectionTypeID As Integer) As DataSet
        Dim lobjDatabase As New Database("p_obj_item_get_price_matrix", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@sectiontypeid", tintSectionTypeID)
        Dim lobjDataSet As DataSet

        ' Table names become XML element names under GetXml. A matrix fetched here and sent back
        ' through UpdatePriceMatrix therefore carries PriceMatrix elements, provided the rename
        ' below ran.
        lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' An empty result (no tables) is returned as is, and renaming is skipped. Tables(0) would
        ' throw in that case.
        If Not lobjDataSet.Tables.Count = 0 Then
            lobjDataSet.Tables(0).TableName = "PriceMatrix"
        End If
        Return lobjDataSet


    End Function
    Public Sub UpdatePriceMatrix(ByVal tobjDataSet As System.Data.DataSet)
        Dim lobjDatabase As New Database("p_obj_item_update_price_matrix", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml())
        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Function ItemGetExtended(ByVal tnItemID As Integer) As DataRow
        Dim lobjDatabase As New Database("p_obj_item_getbyid_ex", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tnItemID)

        Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Exactly one row is required. Zero rows give Nothing, and so do two or more, so callers
        ' must test for Nothing before reading fields. A result with no tables at all would throw
        ' on Tables(0).
        If lobjDataSet.Tables(0).Rows.Count = 1 Then
            Return lobjDataSet.Tables(0).Rows(0)
        Else
            Return Nothing
        End If
    End Function
    Public Function ItemGetSteelPickerSectionSize(ByVal tnSectionTypeID As Integer) As DataSet
        Dim lobjDatabase As New Database("p_obj_item_get_steelpicker_sectionsize", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        ' The section type ID travels as the generic @id parameter. The DataSet is returned with
        ' the table names the procedure produced, unrenamed.
        lobjDatabase.Add("@id", tnSectionTypeID)

        Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Return lobjDataSet
    End Function
    Public Function ItemHistory(ByVal pItemInventoryID As Integer) As DataSet
        ' Builds up to three levels: Item History, then Transactions joined on ItemInventoryID,
        ' then Transaction Details joined on TransactionID. Each lower level is added only when
        ' the table exists and carries its marker column.
        Dim DB As New Database("p_obj_item_history", Me.ConnectString, True)
        DB.Add("@username", Me.UserName)
        DB.Add("@itemInventoryID", pItemInventoryID)

        Dim ds As DataSet = CType(DB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Table 0 is renamed without a check, so the procedure must return at least one table.
        ds.Tables(0).TableName = "Item History"
        If ds.Tables.Count > 1 AndAlso ds.Tables(1).Columns.Contains("TransactionName") Then
            ds.Tables(1).TableName = "Transactions"
            ' A DataRelation added this way also adds a unique constraint on the parent column and
            ' a foreign key on the child column. If ItemInventoryID repeats in Item History, or a
            ' transaction refers to an ID not present there, Add throws.
            Dim relTransactions As New DataRelation("Transactions", ds.Tables("Item History").Columns("ItemInventoryID"), ds.Tables("Transactions").Columns("ItemInventoryID"))
            ds.Relations.Add(relTransactions)
        End If
        ' This relation looks up the Transactions table by the name assigned in the block above,
        ' so that block must have matched for this lookup to find a table.
        If ds.Tables.Count > 2 AndAlso ds.Tables(2).Columns.Contains("TransactionLineType") Then
            ds.Tables(2).TableName = "Transaction Details"
            Dim relTransactionDetails As New DataRelation("Transaction Details", ds.Tables("Transactions").Columns("TransactionID"), ds.Tables("Transaction Details").Columns("TransactionID"))
            ds.Relations.Add(relTransactionDetails)
        End If

        Return ds
    End Function
    ''' <summary>
    ''' A value of 0 for either optional ID means "not given". The parameter is then omitted rather
    ''' than sent as 0, so a real ID of 0 cannot be passed.
    ''' </summary>
    Public Function ItemStatus(ByVal pItemID As Integer, Optional ByVal pProductionWorkOrderID As Integer = 0, Optional ByVal pMarkID As Integer = 0) As DataSet
        Dim DB As New Database("p_obj_item_view_status", Me.ConnectString, True)
        DB.Add("@username", Me.UserName)
        DB.Add("@itemid", pItemID)
        If pProductionWorkOrderID <> 0 Then DB.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
        If pMarkID <> 0 Then DB.Add("@MarkID", pMarkID)

        Dim ds As DataSet = CType(DB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' The result is used only when exactly eleven tables come back. With ten or twelve tables,
        ' for example, the caller gets Nothing instead of a partial set.
        If ds.Tables.Count <> 11 Then
            Return Nothing
        Else
            ds.Tables(0).TableName = "Item Details"
            ' Tables 1 and 2 are renamed only when they carry the expected status columns. Later
            ' relations find tables by these names, so the order of these blocks matters.
            If ds.Tables.Count > 1 And ds.Tables(1).Columns.Contains("InventoryStatus") Then
                ds.Tables(1).TableName = "Current Inventory Status"
                Dim relCurrInvStatus As New DataRelation("Current Inventory Status", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Current Inventory Status").Columns("ItemID"))
                ds.Relations.Add(relCurrInvStatus)
            End If
            ' Status details hang off the current status rows by the single column
            ' InventoryStatus. Because of the relation's parent constraint, each InventoryStatus
            ' value in Current Inventory Status must be unique.
            If ds.Tables.Count > 2 And ds.Tables(2).Columns.Contains("InventoryStatus") And ds.Tables(2).Columns.Contains("Classification") Then
                ds.Tables(2).TableName = "Inventory Status Details"
                Dim relInvStatusDetail As New DataRelation("Inventory Status Details", ds.Tables("Current Inventory Status").Columns("InventoryStatus"), ds.Tables("Inventory Status Details").Columns("InventoryStatus"))
                ds.Relations.Add(relInvStatusDetail)
            End If
            ' Purchase orders, sales orders and open work orders are each joined directly to Item
            ' Details on ItemID.
            If ds.Tables.Count > 3 Then
                ds.Tables(3).TableName = "Outstanding Purchase Orders"
                Dim relPO As New DataRelation("Outstanding Purchase Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Outstanding Purchase Orders").Columns("ItemID"))
                ds.Relations.Add(relPO)
            End If
            If ds.Tables.Count > 4 Then
                ds.Tables(4).TableName = "Outstanding Sales Orders"
                Dim relSO As New DataRelation("Outstanding Sales Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Outstanding Sales Orders").Columns("ItemID"))
                ds.Relations.Add(relSO)
            End If
            If ds.Tables.Count > 5 Then
                ds.Tables(5).TableName = "Open Production Work Orders"
                Dim relProductionWorkOrder As New DataRelation("Open Production Work Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Open Production Work Orders").Columns("ItemID"))
                ds.Relations.Add(relProductionWorkOrder)
            End If
            If ds.Tables.Count > 6 Then
                ds.Tables(6).TableName = "Production Work Order Details"
                ' Work order details join to Open Production Work Orders on WorkOrderType, not
                ' ItemID. This adds a second level under that table, and the next block adds a
                ' third.
                Dim relProductionWorkOrderDetail As New DataRelation("Production Work Order Details", ds.Tables("Open Production Work Orders").Columns("WorkOrderType"), ds.Tables("Production Work Order Details").Columns("WorkOrderType"))
                ds.Relations.Add(relProductionWorkOrderDetail)
            End If
            If ds.Tables.Count > 7 Then
                ds.Tables(7).TableName = "Production Process Details"
                Dim relProductionProcessDetail As New DataRelation("Production Process Details", ds.Tables("Production Work Order Details").Columns("ProductionWorkOrderID"), ds.Tables("Production Process Details").Columns("ProductionWorkOrderID"))
                ds.Relations.Add(relProductionProcessDetail)
            End If
            ' Each If block is its own scope, so reusing the local name relProductionWorkOrder in
            ' the blocks below does not clash.
            If ds.Tables.Count > 8 Then
                ds.Tables(8).TableName = "Inventory Transactions"
                Dim relProductionWorkOrder As New DataRelation("Inventory Transactions", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Inventory Transactions").Columns("ItemID"))
                ds.Relations.Add(relProductionWorkOrder)
            End If
            If ds.Tables.Count > 9 Then
                ds.Tables(9).TableName = "Last/Average Purchase Price"
                Dim relProductionWorkOrder As New DataRelation("Last/Average Purchase Price", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Last/Average Purchase Price").Columns("ItemID"))
                ds.Relations.Add(relProductionWorkOrder)
            End If
            If ds.Tables.Count > 10 Then
                ds.Tables(10).TableName = "Last/Average Selling Price"
                Dim relProductionWorkOrder As New DataRelation("Last/Average Selling Price", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Last/Average Selling Price").Columns("ItemID"))
                ds.Relations.Add(relProductionWorkOrder)
            End If
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Calls the same procedure with the same optional-parameter rules as ItemStatus, but without
    ''' the count check. It indexes tables 0 to 10 directly, so a result with fewer tables throws
    ''' IndexOutOfRangeException at the first missing index instead of returning Nothing.
    ''' </summary>
    Public Function ItemStatus1(ByVal pItemID As Integer, Optional ByVal pProductionWorkOrderID As Integer = 0, Optional ByVal pMarkID As Integer = 0) As DataSet
        Dim DB As New Database("p_obj_item_view_status", Me.ConnectString, True)
        DB.Add("@username", Me.UserName)
        DB.Add("@itemid", pItemID)
        If pProductionWorkOrderID <> 0 Then DB.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
        If pMarkID <> 0 Then DB.Add("@MarkID", pMarkID)

        Dim ds As DataSet = CType(DB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "Item Details"

        ds.Tables(1).TableName = "Current Inventory Status"
        Dim relCurrInvStatus As New DataRelation("Current Inventory Status", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Current Inventory Status").Columns("ItemID"))
        ds.Relations.Add(relCurrInvStatus)

        ds.Tables(2).TableName = "Inventory Status Details"
        ' A composite relation: a detail row belongs to a status row only when both FacilityID and
        ' InventoryStatusID match. The two column arrays must list the columns in the same order
        ' and with the same types, or the DataRelation constructor throws.
        Dim relInvStatusDetail As New DataRelation("Inventory Status Details", New DataColumn() {ds.Tables("Current Inventory Status").Columns("FacilityID"), ds.Tables("Current Inventory Status").Columns("InventoryStatusID")}, New DataColumn() {ds.Tables("Inventory Status Details").Columns("FacilityID"), ds.Tables("Inventory Status Details").Columns("InventoryStatusID")})
        ds.Relations.Add(relInvStatusDetail)

        ds.Tables(3).TableName = "Outstanding Purchase Orders"
        Dim relPO As New DataRelation("Outstanding Purchase Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Outstanding Purchase Orders").Columns("ItemID"))
        ds.Relations.Add(relPO)

        ds.Tables(4).TableName = "Outstanding Sales Orders"
        Dim relSO As New DataRelation("Outstanding Sales Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Outstanding Sales Orders").Columns("ItemID"))
        ds.Relations.Add(relSO)

        ds.Tables(5).TableName = "Open Production Work Orders"
        Dim relProductionWorkOrder As New DataRelation("Open Production Work Orders", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Open Production Work Orders").Columns("ItemID"))
        ds.Relations.Add(relProductionWorkOrder)

        ds.Tables(6).TableName = "Production Work Order Details"
        ' Same composite pattern, this time on FacilityID plus WorkOrderTypeID. For example, two
        ' facilities sharing work order type 3 still keep separate child sets.
        Dim relProductionWorkOrderDetail As New DataRelation("Production Work Order Details", New DataColumn() {ds.Tables("Open Production Work Orders").Columns("FacilityID"), ds.Tables("Open Production Work Orders").Columns("WorkOrderTypeID")}, New DataColumn() {ds.Tables("Production Work Order Details").Columns("FacilityID"), ds.Tables("Production Work Order Details").Columns("WorkOrderTypeID")})
        ds.Relations.Add(relProductionWorkOrderDetail)

        ds.Tables(7).TableName = "Production Process Details"
        Dim relProductionProcessDetail As New DataRelation("Production Process Details", ds.Tables("Production Work Order Details").Columns("ProductionWorkOrderID"), ds.Tables("Production Process Details").Columns("ProductionWorkOrderID"))
        ds.Relations.Add(relProductionProcessDetail)

        ds.Tables(8).TableName = "Inventory Transactions"
        Dim relInvTransactions As New DataRelation("Inventory Transactions", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Inventory Transactions").Columns("ItemID"))
        ds.Relations.Add(relInvTransactions)

        ds.Tables(9).TableName = "Last/Average Purchase Price"
        Dim relLastAvgPrice As New DataRelation("Last/Average Purchase Price", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Last/Average Purchase Price").Columns("ItemID"))
        ds.Relations.Add(relLastAvgPrice)

        ds.Tables(10).TableName = "Last/Average Selling Price"
        Dim relLastAvgSellPrice As New DataRelation("Last/Average Selling Price", ds.Tables("Item Details").Columns("ItemID"), ds.Tables("Last/Average Selling Price").Columns("ItemID"))
        ds.Relations.Add(relLastAvgSellPrice)

        Return ds

    End Function
    Public Function CheckForLinear(ByVal objDataset As DataSet) As Boolean
        Dim lobjdatabase As New Database("p_obj_item_get_linear", Me.ConnectString, True)
        lobjdatabase.Add("@UserName", Me.UserName)
        ' The whole DataSet is sent as XML, and the procedure answers with a single count-like
        ' scalar.
        lobjdatabase.Add("@XML", objDataset.GetXml)


        ' CInt throws if the scalar is DBNull or cannot be converted.
        Dim intlinear As Integer = CInt(lobjdatabase.Execute(Database.ResultType.Scalar, False, True))

        ' The mapping is zero to True: 0 yields True, while any other value, such as 1 or 5,
        ' yields False.
        If intlinear = 0 Then
            Return True

        Else
            Return False
        End If

    End Function

    Public Function ItemGetSteelPickerGrade(ByVal tnSectionTypeID As Integer, ByVal tsSectionSize As String, Optional ByVal tiItemID As Integer = 0) As DataSet
        Dim lobjDatabase As New Database("p_obj_item_get_steelpicker_grade", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tnSectionTypeID)
        lobjDatabase.Add("@SectionSize", tsSectionSize)
        ' Unlike ItemStatus, the optional item ID is sent even when it is 0.
        lobjDatabase.Add("@ItemID", tiItemID)
        Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Return lobjDataSet
    End Function

    Public Function GetAlternateGradeItems(ByVal ItemID As Integer) As DataSet
        Dim DB As New Database("p_obj_item_get_alternategrades", Me.ConnectString, True)
        DB.Add("@username", Me.UserName)
        ' The item ID travels as the generic @id parameter, and the result is returned unrenamed.
        DB.Add("@id", ItemID)
        Dim ds As DataSet = CType(DB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Return ds
    End Function

    ''' <summary>
    ''' Asks the procedure for XML text and returns it pretty-printed with indentation. Apart from
    ''' whitespace, the content is unchanged.
    ''' </summary>
    Public Function ExportUnitPrices() As String
        Dim sXML As String = ""

        Dim lobjDatabase As New Database("p_obj_item_export_unitprices", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        sXML = CType(lobjDatabase.Execute(Database.ResultType.Xml, False, True), String)

        'Format the XML returned..
        Dim tempDOC As New System.Xml.XmlDocument
        Dim myMemoryStream As New System.IO.MemoryStream
        ' The writer encodes to UTF-16. StreamReader detects encoding from byte order marks by
        ' default, which is how the read-back below decodes the same text.
        Dim writer As New System.Xml.XmlTextWriter(myMemoryStream, System.Text.Encoding.Unicode)
        ' LoadXml throws an XmlException if the returned text is not well-formed XML with a single
        ' root element.
        tempDOC.LoadXml(sXML)
        writer.Formatting = System.Xml.Formatting.Indented
        tempDOC.WriteContentTo(writer)
        ' Flush before rewinding, so buffered output actually reaches the memory stream. Without
        ' it, ReadToEnd could return truncated text.
        writer.Flush()
        ' Rewind to the start, since the writer left the position at the end of the stream and
        ' ReadToEnd would otherwise read nothing.
        myMemoryStream.Seek(0L, System.IO.SeekOrigin.Begin)

        Dim dataReader As System.IO.StreamReader = New System.IO.StreamReader(myMemoryStream)
        sXML = dataReader.ReadToEnd()

        Return sXML
    End Function
    ''' <summary>
    ''' Reuses the base Import by pointing StoredProcImport and TableAlias1 at unit-price values for
    ''' the duration of one call. The declared return type is String, so the Boolean result reaches
    ''' callers as the text "True" or "False".
    ''' </summary>
    Public Function ImportUnitPrices(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String

        Dim bResult As Boolean = False
        Dim strSaveImportSP As String = String.Empty
        Dim strSaveTableAlias1 As String = String.Empty
        Try
            ' The current values are saved first, so Finally can put them back. Without the
            ' restore, later Import calls on this instance would keep using the unit-price
            ' procedure and alias.
            strSaveImportSP = Me.StoredProcImport
            strSaveTableAlias1 = Me.TableAlias1
            Me.StoredProcImport = "p_obj_item_import_unitprices"
            Me.TableAlias1 = "ItemSupplierUnitPrices"

            ' Any exception from Import is caught and not rethrown, so a failure shows up only as
            ' a False result.
            bResult = MyBase.Import(pXMLFileName, pBatchSize)

        Catch Ex As Exception

        Finally
            ' Runs on success and on failure alike, returning the instance to the procedure and
            ' alias set by the constructor, or to whatever they held before the call.
            Me.StoredProcImport = strSaveImportSP
            Me.TableAlias1 = strSaveTableAlias1
        End Try

        Return bResult

    End Function

    Public Function ExportCustomerPrices() As String
        Dim sXML As String = ""

        Dim lobjDatabase As New Database("p_obj_item_export_customerprices", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        ' Returned exactly as the procedure produced it, without the indenting pass done in
        ' ExportUnitPrices and ExportSupplierLengths.
        sXML = CType(lobjDatabase.Execute(Database.ResultType.Xml, False, True), String)


        Return sXML
    End Function
    Public Function ImportCustomerPrices(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String
        Dim bResult As Boolean = False
        Dim strSaveImportSP As String = String.Empty
        Dim strSaveTableAlias1 As String = String.Empty
        ' The same save, swap, import and restore sequence as ImportUnitPrices, using the
        ' customer-price procedure and the ItemCustomerPrices alias. Errors are likewise reduced
        ' to a False result.
        Try
            strSaveImportSP = Me.StoredProcImport
            strSaveTableAlias1 = Me.TableAlias1
            Me.StoredProcImport = "p_obj_item_import_customerprices"
            Me.TableAlias1 = "ItemCustomerPrices"
            bResult = MyBase.Import(pXMLFileName, pBatchSize)

        Catch Ex As Exception

        Finally
            Me.StoredProcImport = strSaveImportSP
            Me.TableAlias1 = strSaveTableAlias1
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Uses the same indenting pass as ExportUnitPrices (UTF-16 writer, flush, rewind, read back),
    ''' applied to the supplier-length export.
    ''' </summary>
    Public Function ExportSupplierLengths() As String
        Dim sXML As String = ""

        Dim lobjDatabase As New Database("p_obj_item_export_supplierlength", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        sXML = CType(lobjDatabase.Execute(Database.ResultType.Xml, False, True), String)

        'Format the XML returned..
        Dim tempDOC As New System.Xml.XmlDocument
        Dim myMemoryStream As New System.IO.MemoryStream
        Dim writer As New System.Xml.XmlTextWriter(myMemoryStream, System.Text.Encoding.Unicode)
        tempDOC.LoadXml(sXML)
        writer.Formatting = System.Xml.Formatting.Indented
        tempDOC.WriteContentTo(writer)
        writer.Flush()
        myMemoryStream.Seek(0L, System.IO.SeekOrigin.Begin)

        Dim dataReader As System.IO.StreamReader = New System.IO.StreamReader(myMemoryStream)
        sXML = dataReader.ReadToEnd()

        Return sXML

    End Function
    Public Function ImportSupplierLengths(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1) As String

        Dim bResult As Boolean = False
        Dim strSaveImportSP As String = String.Empty
        Dim strSaveTableAlias1 As String = String.Empty
        ' The same swap-and-restore pattern as the other imports, with the supplier-length
        ' procedure and the ItemSupplierLengths alias.
        Try
            strSaveImportSP = Me.StoredProcImport
            strSaveTableAlias1 = Me.TableAlias1
            Me.StoredProcImport = "p_obj_item_import_supplierlength"
            Me.TableAlias1 = "ItemSupplierLengths"
            bResult = MyBase.Import(pXMLFileName, pBatchSize)

        Catch Ex As Exception

        Finally
            Me.StoredProcImport = strSaveImportSP
            Me.TableAlias1 = strSaveTableAlias1
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Reads the first column of the first row of the first result table. DBNull becomes 0.0, and a
    ''' result with no rows throws at Rows(0).
    ''' </summary>
    Public Function GetWeight(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnUnitID As Integer, ByVal tnOrderUnitID As Integer) As Double
        Dim lobjDatabase As New Database("p_obj_item_get_weight", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblWeightKG As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@tnItemID", tnItemID)
        lobjDatabase.Add("@tnQuantity", tnQuantity)
        lobjDatabase.Add("@tnLength", tnLength)
        lobjDatabase.Add("@tnWidth", tnWidth)
        lobjDatabase.Add("@tnUnitID", tnUnitID)
        ' The order unit is sent only when it is positive. A value of 0 or a negative value leaves
        ' it out.
        If tnOrderUnitID > 0 Then
            lobjDatabase.Add("@tnOrderUnitID", tnOrderUnitID)
        End If

        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblWeightKG = 0.0
        Else
            dblWeightKG = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblWeightKG

    End Function

    ''' <summary>
    ''' Same single-value read as GetWeight, but without a unit ID. Only the optional order unit,
    ''' sent when positive, qualifies the inputs.
    ''' </summary>
    Public Function GetArea(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnOrderUnitID As Integer) As Double
        Dim lobjDatabase As New Database("p_obj_item_get_area", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblArea As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@tnItemID", tnItemID)
        lobjDatabase.Add("@tnQuantity", tnQuantity)
        lobjDatabase.Add("@tnLength", tnLength)
        lobjDatabase.Add("@tnWidth", tnWidth)

        If tnOrderUnitID > 0 Then
            lobjDatabase.Add("@tnOrderUnitID", tnOrderUnitID)
        End If

        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblArea = 0.0
        Else
            dblArea = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblArea

    End Function
    ''' <summary>
    ''' Takes a weight (tnKG) and a unit price that are already known, in addition to the
    ''' dimensions, and returns the single value the procedure computes. DBNull becomes 0.0.
    ''' </summary>
    Public Function GetValue(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnKG As Double, ByVal tnUnitPrice As Double, ByVal tnUnitID As Integer, ByVal tnOrderUnitID As Integer) As Double
        Dim lobjDatabase As New Database("p_obj_item_get_value", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblValue As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@tnItemID", tnItemID)
        lobjDatabase.Add("@tnQuantity", tnQuantity)
        lobjDatabase.Add("@tnLength", tnLength)
        lobjDatabase.Add("@tnWidth", tnWidth)
        lobjDatabase.Add("@tnKG", tnKG)
        lobjDatabase.Add("@tnUnitPrice", tnUnitPrice)
        lobjDatabase.Add("@tnUnitID", tnUnitID)
        If tnOrderUnitID > 0 Then
            lobjDatabase.Add("@tnOrderUnitID", tnOrderUnitID)
        End If

        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblValue = 0.0
        Else
            dblValue = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblValue

    End Function

    ''' <summary>
    ''' Overload chosen by argument list: this one takes six arguments with an Integer unit ID in
    ''' third place. The other overload takes seven, starting with an Integer item ID. For example,
    ''' GetUnitPrice(5, 6.0, 2, 0, 120, 300) resolves here.
    ''' </summary>
    Public Function GetUnitPrice(ByVal tQuantity As Double, ByVal tLength As Double, ByVal tUnitID As Integer, ByVal tTotalArea As Double, ByVal TotalWeight As Double, ByVal tTotalValue As Double) As Double
        ' Getting the unit price from values but without the ItemID
        Dim lobjDatabase As New Database("p_obj_item_get_unit_price_without_itemid", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblUnitPrice As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@Quantity", tQuantity)
        lobjDatabase.Add("@Length", tLength)
        lobjDatabase.Add("@UnitID", tUnitID)
        lobjDatabase.Add("@TotalArea", tTotalArea)
        lobjDatabase.Add("@TotalWeight", TotalWeight)
        lobjDatabase.Add("@TotalValue", tTotalValue)
        ' As in the other lookups, only the first cell of the result is used. DBNull becomes 0.0,
        ' and an empty first table throws.
        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblUnitPrice = 0.0
        Else
            dblUnitPrice = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblUnitPrice

    End Function
    ''' <summary>
    ''' The reverse of GetValue in terms of inputs: a total price goes in and a unit price comes
    ''' out, worked out by the procedure for this item, its dimensions, its weight and its unit.
    ''' </summary>
    Public Function GetUnitPrice(ByVal tnItemID As Integer, ByVal tnQuantity As Double, ByVal tnLength As Double, ByVal tnWidth As Double, ByVal tnKG As Double, ByVal tnTotalPrice As Double, ByVal tnUnitID As Integer) As Double
        Dim lobjDatabase As New Database("p_obj_item_get_unit_price", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblUnitPrice As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@tnItemID", tnItemID)
        lobjDatabase.Add("@tnQuantity", tnQuantity)
        lobjDatabase.Add("@tnLength", tnLength)
        lobjDatabase.Add("@tnWidth", tnWidth)
        lobjDatabase.Add("@tnKG", tnKG)
        lobjDatabase.Add("@tnTotalPrice", tnTotalPrice)
        lobjDatabase.Add("@tnUnitID", tnUnitID)
        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblUnitPrice = 0.0
        Else
            dblUnitPrice = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblUnitPrice

    End Function

    Public Function GetLengthFromLinearWeight(ByVal tnItemID As Integer, ByVal tnWeightKG As Double) As Double
        Dim lobjDatabase As New Database("p_obj_item_get_item_length_from_weight", Me.ConnectString, True)

        Dim lobjDs As DataSet
        Dim dblLength As Double = 0.0

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@ItemID", tnItemID)
        lobjDatabase.Add("@Weight", tnWeightKG)
        ' Parameter names here are @ItemID and @Weight, not the tn-prefixed names used by the
        ' other calculations. A DBNull result gives a length of 0.0.
        lobjDs = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        If IsDBNull(lobjDs.Tables(0).Rows(0).Item(0)) Then
            dblLength = 0.0
        Else
            dblLength = CType(lobjDs.Tables(0).Rows(0).Item(0), Double)
        End If

        Return dblLength

    End Function
    'Added for the NestingWizard
    Public Sub NestingWizardItemBatchUpdate(ByVal tobjDataSet As System.Data.DataSet, ByVal ItemID As Integer)
        Dim lobjDatabase As New Database("p_obj_item_batchupdate_nesting_wizard", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        ' The item ID is sent separately from the XML, so the procedure receives the target item
        ' even when the DataSet rows do not name it.
        lobjDatabase.Add("@ItemID", ItemID)
        lobjDatabase.Add("@XML", tobjDataSet.GetXml())
        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    'Produces a dataset of steel items with stock rates for nesting wizard
    Public Function ItemGetRates(ByVal ItemsDataSet As DataSet, ByVal GetRateOption As Byte, Optional ByVal FacilityID As Integer = 1) As DataSet
        Dim lobjDatabase As New Database("p_obj_item_get_rates", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@GetRateOption", GetRateOption)
        lobjDatabase.Add("@XML", ItemsDataSet.GetXml)
        ' FacilityID defaults to 1 when the caller omits it. The rate option byte is passed
        ' through unchanged.
        lobjDatabase.Add("@FacilityID", FacilityID)

        Dim nDataset As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' The first result table is renamed Items, so callers and any later GetXml refer to it by
        ' that name. Tables(0) must exist.
        nDataset.Tables(0).TableName = "Items"
        Return nDataset
    End Function

    'Checks supplier cross references

    Public Sub CheckItemsExist(ByRef ItemsDataSet As DataSet)
        ' Works on a copy, so trimming and renaming columns does not change the caller's table.
        ' Only ItemID values are written back to the original, further down.
        Dim CopyDSet As DataSet = ItemsDataSet.Copy
        'all columns except Item Crossreference and ItemID need to be removed from the table otherwise stored proc gets mad
        Dim ColRemoveArray As New List(Of String)
        ' The rename happens inside the loop because it does not change the Columns collection.
        ' Removals are gathered and applied after the loop, since removing during For Each would
        ' break the enumeration. For example, columns SourceItemCrossReference, ItemID, Qty and
        ' Length leave Name and ItemID.
        For Each Dcol As DataColumn In CopyDSet.Tables(0).Columns
            If Dcol.ColumnName = "SourceItemCrossReference" Then
                'rename this so the import only grabs one value, not the whole (possibly concated list)
                Dcol.ColumnName = "Name"
            ElseIf Not Dcol.ColumnName = "ItemID" Then
                ColRemoveArray.Add(Dcol.ColumnName)
            End If
        Next
        For Each colName As String In ColRemoveArray
            CopyDSet.Tables(0).Columns.Remove(colName)
        Next


        Dim lobjDatabase As New Database("p_obj_item_check_items_exist", Me.ConnectString, True)
        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@XML", CopyDSet.GetXml)
        ' The first result table is read below by its Name and ItemID columns.
        Dim nItems As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        For Each nr As DataRow In nItems.Tables(0).Rows
            ' Single quotes are doubled to escape them in the Select filter, so a name such as
            ' AB'C is matched as 'AB''C'. Only rows whose ItemID is still null match, so IDs that
            ' are already filled in are never overwritten.
            Dim OriginalRow() As DataRow = ItemsDataSet.Tables(0).Select("SourceItemCrossReference='" + nr("Name").ToString().Replace("'", "''") + "' And ItemID Is Null")

            ' Every original row with that cross-reference receives the same ItemID, so duplicate
            ' names in the caller's table are all filled in. A name that is not returned leaves
            ' its rows null.
            For i As Integer = 0 To OriginalRow.Length - 1
                OriginalRow(i)("ItemID") = nr("ItemID")
            Next
        Next

    End Sub

End Class
End Namespace
