' Models goods receipts against purchase orders. The constructor names the receipt, receipt item
' and addition tables and their procedures. GetByID then links item rows to addition rows, and the
' helper calls prefill a receipt from an order, list a supplier's orders, fetch currency
' conversions and reverse inventory lines. The four user-field overrides switch TableAlias1 to
' InventoryTransfer around each base call and switch it back, so user fields are read and written
' under that alias while other methods keep seeing PurchaseOrderReceipt.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Suppliers
Public Class PurchaseOrderReceipt
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "PurchaseOrderReceipt"
        Me.TableAlias2 = "PurchaseOrderReceipt_Meta"

        Me.TableAlias3 = "PurchaseOrderReceiptItem"
        Me.TableAlias4 = "PurchaseOrderReceiptItem_Meta"

        Me.TableAlias5 = "Addition"
        Me.TableAlias6 = "Addition_Meta"

        Me.TableAliasSearch = "PurchaseOrderReceipt"

        Me.StoredProcInsert = "p_obj_PurchaseOrderReceipt_insert"
        Me.StoredProcUpdate = "p_obj_PurchaseOrderReceipt_update"
        Me.StoredProcDelete = "p_obj_PurchaseOrderReceipt_delete"
        Me.StoredProcSearch = "p_obj_PurchaseOrderReceipt_search"
        Me.StoredProcGetByID = "p_obj_PurchaseOrderReceipt_getbyid"
        Me.StoredProcDeleteByID = "p_obj_purchaseorderreceipt_deletebyid"
    End Sub
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objDataset As DataSet
        objDataset = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
        ' The relation joins PurchaseOrderReceiptItem.RelationKey as parent to
        ' Addition.RelationKey as child. As created here it also adds constraints, so RelationKey
        ' must be unique among item rows and every non-null addition key must match an item, or
        ' Add throws.
        objDataset.Relations.Add("Addition", objDataset.Tables("PurchaseOrderReceiptItem").Columns("RelationKey"), objDataset.Tables("Addition").Columns("RelationKey"))
        Return objDataset
    End Function

    Public Function GetCurrencies(ByVal dtCurrency As DataTable, ByVal intToCurrencyID As Integer, ByVal dtExchangeRateDate As Date) As DataSet
        Dim dsCurrencies As New DataSet
        ' ToTable(True, ...) keeps only distinct CurrencyID values from the view, honouring its
        ' current filter; rows with currencies 3, 3 and 7 yield a two-row table holding 3 and 7.
        dsCurrencies.Tables.Add(dtCurrency.DefaultView.ToTable(True, "CurrencyID"))
        ' Naming the table Currency fixes the element name each row gets in the XML sent below.
        dsCurrencies.Tables(0).TableName = "Currency"

        Dim objDatabase As New VelveTra.Support.Database("p_obj_currencyconversions", Me.ConnectString, True)

        objDatabase.Add("@XML", dsCurrencies.GetXml)
        objDatabase.Add("@ToFacilityID", intToCurrencyID)
        objDatabase.Add("@ExchangeRateDate", dtExchangeRateDate)

        Dim objDataSet As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = "CurrencyConversions"
        objDataSet.Tables(0).TableName = "CurrencyConversions"

        Return objDataSet

    End Function
    Public Function GetSupplierPOList(ByVal SupplierID As Integer) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorder_getpobysupplier", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@SupplierID", SupplierID)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = "Purchaseorders"

        Return objDataSet

    End Function
    Public Function PrefillReceipt(ByVal POId As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorder_receipt_prefill", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", POId)
        ' FacilityID 0, the default, means the parameter is not sent at all.
        If FacilityID <> 0 Then objDatabase.Add("@FacilityID", FacilityID)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' The name is built from TableAlias1, which is why the user-field overrides must restore
        ' it; normally this gives PurchaseOrderReceiptObject.
        objDataSet.DataSetName = Me.TableAlias1 & "Object"
        ' The procedure must return at least two tables, item lines first and additions second,
        ' matching the names GetByID relates.
        objDataSet.Tables(0).TableName = "PurchaseOrderReceiptItem"
        objDataSet.Tables(1).TableName = "Addition"

        Return objDataSet

    End Function

    Public Sub ReverseLines(ByVal pobjDataset As DataSet)

        Dim objDatabase As Database

        objDatabase = New Database("p_obj_iteminventory_trans_reverse", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@xml", pobjDataset.GetXml)

        objDatabase.Execute(Database.ResultType.Scalar, , True)

    End Sub
    Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As System.Data.DataSet
        ' The alias is changed only for the duration of the base call; restoring it afterwards
        ' keeps PrefillReceipt and the inherited methods working against PurchaseOrderReceipt.
        Me.TableAlias1 = "InventoryTransfer"
        Dim objResult As DataSet = MyBase.GetUserFieldData(pIntID)
        Me.TableAlias1 = "PurchaseOrderReceipt"
        Return objResult
    End Function

    Public Overrides Function GetUserFields() As DataSet

        Me.TableAlias1 = "InventoryTransfer"
        Dim objResult As DataSet = MyBase.GetUserFields()
        Me.TableAlias1 = "PurchaseOrderReceipt"
        Return objResult

    End Function
    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        Me.TableAlias1 = "PurchaseOrderReceipt"
    End Sub
    Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFields(objDataSet)
        Me.TableAlias1 = "PurchaseOrderReceipt"
    End Sub
End Class
End Namespace
