' Sets up purchase orders as a business object over three table pairs, for the order, its item
' lines and its additions, and adds two read-only lookups. Each lookup builds a Database call for
' a named procedure, passes the current user name with its keys, executes it for a DataSet and
' renames the first result table so callers can address it by a fixed name.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PurchaseOrder
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' Set stored procedure names and table aliases

        Me.TableAlias1 = "PurchaseOrder"
        Me.TableAlias2 = "PurchaseOrder_Meta"

        ' Item lines and additions are the third and fifth aliases, each followed by its meta
        ' table.
        Me.TableAlias3 = "PurchaseOrderItem"
        Me.TableAlias4 = "PurchaseOrderItem_Meta"


        Me.TableAlias5 = "Addition"
        Me.TableAlias6 = "Addition_Meta"

        Me.TableAliasSearch = "PurchaseOrder"

        Me.StoredProcInsert = "p_obj_PurchaseOrder_insert"
        Me.StoredProcUpdate = "p_obj_PurchaseOrder_update"
        Me.StoredProcDelete = "p_obj_PurchaseOrder_delete"
        Me.StoredProcSearch = "p_obj_PurchaseOrder_search"
        Me.StoredProcGetByID = "p_obj_PurchaseOrder_getbyid"
        Me.StoredProcDeleteByID = "p_obj_purchaseorder_deletebyid"
    End Sub

    Public Function GetContractOrders(ByVal pSupplierID As Integer, ByVal pContractID As Integer) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorder_getcontractorders", Me.ConnectString, True)

        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@SupplierID", pSupplierID)
        objDatabase.Add("@ContractID", pContractID)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Renaming assumes the procedure returned at least one table; with none, Tables(0) throws.
        objDataSet.Tables(0).TableName = "ContractOrders"

        Return objDataSet

    End Function

    Public Function GetEMailDetails(ByVal intOrderId As Integer) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_Purchasing_GetEMailDetails", Me.ConnectString, True)

        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@PurchaseOrderID", intOrderId)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Callers look the result up as EMailDetails, not by whatever name the first table was
        ' given on execution.
        objDataSet.Tables(0).TableName = "EMailDetails"
        Return objDataSet

    End Function

End Class
End Namespace
