' Configures the inherited business-object plumbing for purchase invoice lines by naming their
' table aliases and stored procedures, and adds two explicit delete calls. One deletes a single
' line by its integer id; the other sends a whole DataSet, serialised with GetXml, so the
' procedure can act on every line it describes.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Suppliers
Public Class PurchaseInvoiceItem
    Inherits BaseBusinessObject


    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' Only the first alias pair names a table here; the other aliases and the search, import
        ' and export procedures are left empty.
        Me.TableAlias1 = "PurchaseInvoiceItem"
        Me.TableAlias2 = "PurchaseInvoiceItem_Meta"

        Me.TableAlias3 = ""
        Me.TableAlias4 = ""

        Me.TableAlias5 = ""
        Me.TableAlias6 = ""

        Me.TableAliasSearch = "PurchaseInvoiceItem"

        Me.StoredProcInsert = "p_obj_purchaseinvoiceitem_insert"
        Me.StoredProcUpdate = "p_obj_purchaseinvoiceitem_update"
        Me.StoredProcDelete = "p_obj_purchaseinvoiceitem_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_purchaseinvoiceitem_getbyid"
        Me.StoredProcImport = ""
        Me.StoredProcExport = ""
        Me.StoredProcDeleteByID = "p_obj_purchaseinvoiceitem_deletebyid"
    End Sub

    Public Sub DeletePurchaseInvoiceItemByID(ByVal pintPurchaseInvoiceItemID As Integer)
        ' Calls the same procedure named in StoredProcDeleteByID, passing the current user
        ' alongside the id.
        Dim objDatabase As Database = New Database("p_obj_purchaseinvoiceitem_deletebyid", Me.ConnectString, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", pintPurchaseInvoiceItemID)

        Dim objDataSet As DataSet = objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub DeletePurchaseInvoiceItem(ByVal pobjDataset As DataSet)
        Dim objDatabase As Database = New Database("p_obj_purchaseinvoiceitem_delete", Me.ConnectString, True)
        objDatabase.Add("@username", Me.UserName)
        ' The whole DataSet goes as one XML string, so a single call can cover several rows.
        objDatabase.Add("@XML", pobjDataset.GetXml)
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub
End Class
End Namespace
