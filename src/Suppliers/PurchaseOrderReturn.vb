' Defines returns to suppliers over the PurchaseOrderReturn and PurchaseOrderReturnItem alias
' pairs. It adds one direct call that appends a return line for a given inventory record and
' quantity. As in the receipt object, the user-field overrides point TableAlias1 at
' InventoryTransfer only while the base method runs, then put back PurchaseOrderReturn.
' User-defined fields for returns are therefore read and written under the InventoryTransfer
' alias.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Suppliers
Public Class PurchaseOrderReturn
    Inherits BaseBusinessObject


    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)


        Me.TableAlias1 = "PurchaseOrderReturn"
        Me.TableAlias2 = "PurchaseOrderReturn_Meta"

        Me.TableAlias3 = "PurchaseOrderReturnItem"
        Me.TableAlias4 = "PurchaseOrderReturnItem_Meta"

        Me.TableAliasSearch = "PurchaseOrderReturn"

        Me.StoredProcInsert = "p_obj_PurchaseOrderReturn_insert"
        Me.StoredProcUpdate = "p_obj_PurchaseOrderReturn_update"
        Me.StoredProcDelete = "p_obj_PurchaseOrderReturn_delete"
        Me.StoredProcSearch = "p_obj_PurchaseOrderReturn_search"
        Me.StoredProcGetByID = "p_obj_PurchaseOrderReturn_getbyid"
        Me.StoredProcDeleteByID = "p_obj_purchaseorderreturn_deletebyid"
    End Sub

    Public Sub AddReturnLine(ByVal pintReturnTransactionID As Integer, ByVal pintInventoryID As Integer, ByVal pdblQuantity As Double)
        Dim objDatabase As New Database("p_obj_purchaseorderreturn_item_add", Me.ConnectString, True)
        objDatabase.Add("@username", Me.UserName)
        ' @ID identifies the return transaction the line is added to, not the new line itself.
        objDatabase.Add("@ID", pintReturnTransactionID)
        objDatabase.Add("@InventoryID", pintInventoryID)
        objDatabase.Add("@Quantity", pdblQuantity)

        ' Executes for a DataSet but keeps nothing from it; the call is made for its effect on the
        ' return.
        objDatabase.Execute(Database.ResultType.DataSet, False, True)
    End Sub
    Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As System.Data.DataSet
        ' Restoring the alias straight after the base call matters, because the inherited methods
        ' that follow must still see this object as PurchaseOrderReturn.
        Me.TableAlias1 = "InventoryTransfer"
        Dim objResult As DataSet = MyBase.GetUserFieldData(pIntID)
        Me.TableAlias1 = "PurchaseOrderReturn"
        Return objResult
    End Function

    Public Overrides Function GetUserFields() As DataSet

        Me.TableAlias1 = "InventoryTransfer"
        Dim objResult As DataSet = MyBase.GetUserFields()
        Me.TableAlias1 = "PurchaseOrderReturn"
        Return objResult

    End Function
    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        Me.TableAlias1 = "PurchaseOrderReturn"
    End Sub
    Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFields(objDataSet)
        Me.TableAlias1 = "PurchaseOrderReturn"
    End Sub
End Class
End Namespace
