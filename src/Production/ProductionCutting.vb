' Wraps production cutting records in a business object. Its standard get, search, insert, update
' and delete calls go through the inherited base, using the table aliases and stored procedure
' names set in the constructor. The extra members each open a VelveTra.Support.Database on one
' stored procedure, add the caller's keys as named parameters (usually with the current UserName),
' and execute it, either returning the DataSet or discarding the result. GetByID adds a relation
' so welded bar component rows hang off their outgoing inventory lines. The user field members
' point TableAlias1 at InventoryTransfer around each base call and then restore it.
Imports VelveTra.Base.BaseBusinessObject

Namespace Production
Public Class ProductionCutting
	Inherits VelveTra.Base.BaseBusinessObject


    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' Seven table aliases plus a search alias are set. GetByID below indexes the
        ' ItemInventoryOut and ItemInventory_WeldedBarComponents tables by name, and the user
        ' field overrides restore TableAlias1 to the value set here.
        TableAlias1 = "ItemInventoryProduction"
        TableAlias2 = "ItemInventoryProduction_Meta"
        TableAlias3 = "ItemInventoryOut"
        TableAlias4 = "ItemInventoryOut_Meta"
        TableAlias5 = "ItemInventoryIn"
        TableAlias6 = "ItemInventoryIn_Meta"
        TableAlias7 = "ItemInventory_WeldedBarComponents"
        TableAliasSearch = "ItemInventoryTransfer"


        ' These names are what the inherited insert, update, delete, search and get-by-ID calls
        ' use for this object; the extra methods below name their own procedures.
        StoredProcInsert = "p_obj_Production_Cutting_insert"
        StoredProcUpdate = "p_obj_Production_Cutting_update"
        StoredProcDelete = "p_obj_Production_Cutting_delete"
        StoredProcSearch = "p_obj_Production_Cutting_search"
        StoredProcGetByID = "p_obj_Production_Cutting_getbyid"
        StoredProcDeleteByID = "p_obj_Production_Cutting_deletebyid"

    End Sub

#Region " Public Methods "
    Enum enuItemsToInclude
        Free = 2
        ThisContract = 3
        Both = 1
    End Enum

#End Region

#Region " Overriden Parent Implementations "

    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim ds As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
        ' Links each ItemInventoryOut row to its welded bar components through TransactionLineID =
        ' WeldedBarTransActionLineID under the name WeldedBar, so callers can walk GetChildRows.
        ' This Add overload also creates constraints, so it throws if TransactionLineID is not
        ' unique in ItemInventoryOut or if a component row points at a line that is absent. A
        ' missing table gives a null reference.
        ds.Relations.Add("WeldedBar", ds.Tables("ItemInventoryOut").Columns("TransactionLineID"), ds.Tables("ItemInventory_WeldedBarComponents").Columns("WeldedBarTransActionLineID"))

        Return ds
    End Function

    ''' <summary>
    ''' Returns the cuts recorded against one item reservation for a single item; unlike most calls
    ''' here it sends no user name.
    ''' </summary>
    Public Function GetItemCuts(pintReservationID As Integer, pintItemID As Integer) As DataSet
        Dim objDB As New VelveTra.Support.Database("p_obj_ItemReservation_Getcuts", ConnectString, True)
        objDB.Add("@ItemReservationID", pintReservationID)
        objDB.Add("@ItemID", pintItemID)
        GetItemCuts = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function

    Public Function SearchInventory(rows As Integer, pintItemId As Integer, pintsectiontypeid As Integer,
                                    pstrsectionsize As String, pintLocationID As Integer, pstrYardRef As String,
                                    pContractID As Integer, pPhaseID As Integer, SearchOption As enuItemsToInclude, Optional ByVal pFacilityID As Integer = 0) As DataSet
        ' Zero becomes a 1000-row cap; any other value, negatives included, is passed on
        ' unchanged.
        If rows = 0 Then
            rows = 1000
        End If

        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_inventory_search", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@rows", rows)
        ' The parameters after @id are positional. Location, yard reference, section type, section
        ' size, contract, phase and search option map to @p1 through @p7 in that order, so
        ' reordering these lines changes what the procedure receives.
        objDB.Add("@id", pintItemId)
        objDB.Add("@p1", pintLocationID)
        objDB.Add("@p2", pstrYardRef)
        objDB.Add("@p3", pintsectiontypeid)
        objDB.Add("@p4", pstrsectionsize)
        objDB.Add("@p5", pContractID)
        objDB.Add("@p6", pPhaseID)
        objDB.Add("@p7", CInt(SearchOption))
        ' A facility of 0 leaves @p8 out of the call entirely, so the procedure gets a facility
        ' value only when a non-zero ID is given.
        If Not pFacilityID = 0 Then
            objDB.Add("@p8", pFacilityID)
        End If

        SearchInventory = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        ' The result is renamed WorkShopInventory, the same name GetComponentMarks gives its
        ' result.
        SearchInventory.DataSetName = "WorkShopInventory"
    End Function

    Public Function GetComponentMarks(pintItemId As Integer, pintReservationID As Integer, pintcontractID As Integer, pintphaseID As Integer) As DataSet

        ' Fetches the marks for one item within a contract and phase, sending item, contract and
        ' phase with the user name.
        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_getmarksforcut", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ItemID", pintItemId)
        objDB.Add("@ContractID", pintcontractID)
        objDB.Add("@PhaseID", pintphaseID)

        GetComponentMarks = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        GetComponentMarks.DataSetName = "WorkShopInventory"
    End Function

    Public Function GetBatchCutPlans(pintcontractID As Integer, pintPhaseID As Integer, pintBatchID As Integer, pintLotID As Integer, Optional ByVal pintFacilityID As Integer = 0) As DataSet

        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_getbatchcutplan", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ContractID", pintcontractID)
        objDB.Add("@PhaseID", pintPhaseID)
        objDB.Add("@BatchID", pintBatchID)
        objDB.Add("@LotID", pintLotID)
        ' As in SearchInventory, a zero facility omits @FacilityID rather than sending 0.
        If Not pintFacilityID = 0 Then
            objDB.Add("@FacilityID", pintFacilityID)
        End If

        GetBatchCutPlans = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function
    Public Function GetNotForProcurementPlans(pintcontractID As Integer, pintPhaseID As Integer, pintLotID As Integer) As DataSet

        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_getnotforprocurementplan", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ContractID", pintcontractID)
        objDB.Add("@PhaseID", pintPhaseID)
        objDB.Add("@LotID", pintLotID)

        GetNotForProcurementPlans = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function

    Public Sub GetCuttingPlanInventory(TransID As Integer, ByRef pallocationdataset As DataSet)

        ' Sends the caller's allocation DataSet as XML together with the transaction ID. The
        ' procedure's result is discarded, and the ByRef DataSet is neither reassigned nor altered
        ' here.
        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_cuttingplan_add", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@TransactionID", TransID)
        objDB.Add("@XML", pallocationdataset.GetXml)
        Try
            objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub Deleteline(TransactionLineID As Integer)

        ' Deletes one cutting transaction line by its ID; nothing comes back to the caller.
        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_line_delete", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", TransactionLineID)
        objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Sub

    Public Sub AddCutline(pintTransactionLineID As Integer, pintLineType As Integer)


        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_line_add", ConnectString, True)
        objDB.Add("@username", UserName)
        ' @id carries the transaction line the new cut line belongs to, and @LineType passes the
        ' caller's code through untouched.
        objDB.Add("@id", pintTransactionLineID)
        objDB.Add("@LineType", pintLineType)

        objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Sub
    Public Sub AddMarkline(pintTransactionLineID As Integer, pintContractMarkPhaseLotItemID As Integer, pdblQuantity As Double)


        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_markitem_add", ConnectString, True)
        objDB.Add("@username", UserName)
        ' Attaches a quantity of one contract mark phase lot item to the transaction line sent as
        ' @id; the quantity goes as a Double, so fractions reach the procedure.
        objDB.Add("@id", pintTransactionLineID)
        objDB.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
        objDB.Add("@Quantity", pdblQuantity)

        objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Sub

    Public Sub AddInventoryline(PintHeaderID As Integer, pintItemInventoryID As Integer, pdblQuantity As Double)


        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_inventory_add", ConnectString, True)
        objDB.Add("@username", UserName)
        ' The arguments cross over: @id receives the inventory record and @TransactionID the
        ' header, even though the header is the first argument.
        objDB.Add("@id", pintItemInventoryID)
        objDB.Add("@TransactionID", PintHeaderID)
        objDB.Add("@Quantity", pdblQuantity)

        objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Sub

    Public Function GetCompletedContractListingInventory(pintContractListingID As Integer) As DataSet

        ' Returns the inventory for one completed contract listing, keyed by its ID in @id.
        Dim objDB As New VelveTra.Support.Database("p_obj_production_cutting_completed_contract_inventory", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", pintContractListingID)

        GetCompletedContractListingInventory = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function

    Public Overrides ReadOnly Property GetBusinessObjectName() As String
        Get
            'Return the name of the business object
            GetBusinessObjectName = "ProductionCutting"
        End Get


    End Property

    Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
        ' The base call runs while TableAlias1 holds InventoryTransfer. The value is set back
        ' afterwards so GetByID and the other members again see ItemInventoryProduction.
        TableAlias1 = "InventoryTransfer"
        'Return the User Fields set up by the administrator
        GetUserFieldData = MyBase.GetUserFieldData(pIntID)
        TableAlias1 = "ItemInventoryProduction"
    End Function

    Public Overrides Function GetUserFields() As DataSet
        ' Same alias swap as GetUserFieldData, here around reading the field definitions.
        TableAlias1 = "InventoryTransfer"
        'Return the User Fields set up by the administrator
        GetUserFields = MyBase.GetUserFields()
        TableAlias1 = "ItemInventoryProduction"
    End Function

    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
        ' Same alias swap, around saving one entity's user field values.
        TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        TableAlias1 = "ItemInventoryProduction"
    End Sub

    Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
        ' Same alias swap, around saving the user field definitions.
        TableAlias1 = "InventoryTransfer"
        Call MyBase.UpdateUserFields(objDataSet)
        TableAlias1 = "ItemInventoryProduction"
    End Sub

#End Region

End Class
End Namespace
