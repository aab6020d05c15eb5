' Handles purchase order lines: the constructor binds them to the PurchaseOrderItem and Addition
' alias pairs and their line-level procedures, and three lookups query the database directly. The
' lookups share one pattern, creating a Database call, adding the user name and filters, and
' executing for a DataSet. In two cases they then set the DataSetName that callers, and any XML
' produced from the result, will carry.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Suppliers
Public Class PurchaseOrderItem
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "PurchaseOrderItem"
        Me.TableAlias2 = "PurchaseOrderItem_Meta"

        Me.TableAlias3 = "Addition"
        Me.TableAlias4 = "Addition_Meta"

        ' Aliases five to ten and the search alias stay empty, so this object carries only the
        ' line and addition tables.
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""

        Me.TableAlias7 = ""
        Me.TableAlias8 = ""

        Me.TableAlias9 = ""
        Me.TableAlias10 = ""

        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_purchaseorderitem_insert"
        Me.StoredProcUpdate = "p_obj_purchaseorderitem_update"
        Me.StoredProcDelete = "p_obj_purchaseorderitem_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_purchaseorderitem_getbyid"
        Me.StoredProcDeleteByID = "p_obj_purchaseorderitem_deletebyid"

    End Sub

    Public Overridable Function GetItemSupplier(ByVal tintItemID As Integer, ByVal tintSupplierID As Integer, ByVal pExchangeRate As Double) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorder_getitemsupplier", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", tintItemID)
        objDatabase.Add("@SupplierID", tintSupplierID)
        ' The exchange rate travels to the procedure as given; no conversion happens in this
        ' method.
        objDatabase.Add("@ExchangeRate", pExchangeRate)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = "ItemSupplierObject"

        Return objDataSet

    End Function
    'added from ACE040
    Public Overridable Function GetRollReferences(ByVal tintItemID As Integer, ByVal tintSupplierID As Integer) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_rollreference_getlist", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        ' Note the order: supplier is added before item, the reverse of this method's signature;
        ' both are matched by parameter name, not position.
        objDatabase.Add("@SupplierID", tintSupplierID)
        objDatabase.Add("@ItemID", tintItemID)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = "RollDates"

        Return objDataSet

    End Function
    Public Overridable Function GetOpenOrderLinesForExchange(ByVal PurchaseOrderItemID As Integer, ByVal FacilityID As Integer, ByVal ItemID As Integer, ByVal Length As Double, ByVal Width As Double) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorderitem_GetOpenOrderLinesForExchange", Me.ConnectString, True)

        objDatabase.Add("username", Me.UserName)

        ' A PurchaseOrderItemID of zero or below is not sent at all; for example, 0 sends only the
        ' user name, facility, item, length and width.
        If PurchaseOrderItemID > 0 Then
            objDatabase.Add("PurchaseOrderItemID", PurchaseOrderItemID)
        End If
        objDatabase.Add("FacilityID", FacilityID)
        objDatabase.Add("ItemID", ItemID)
        objDatabase.Add("Length", Length)
        objDatabase.Add("Width", Width)


        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Unlike the other two lookups, the DataSet comes back with whatever names the execution
        ' gave it.
        Return objDataSet

    End Function
End Class
End Namespace
