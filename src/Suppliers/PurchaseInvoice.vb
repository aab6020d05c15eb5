' Business object for purchase invoices, using two table aliases and the purchase-invoice
' procedures. Its extra methods work on invoice items: one pair lists receipts or additions for a
' supplier, optionally narrowed to a facility. Another pair adds a receipt line or an addition,
' with a quantity, to an invoice, and a further method loads an invoice's items. Each call sends
' the current user name first. The add methods discard the procedure result, while the getters
' return the procedure's data set with a fixed DataSetName.
Namespace Suppliers
    Public Class PurchaseInvoice
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "PurchaseInvoice"
            Me.TableAlias2 = "PurchaseInvoice_Meta"
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""
            Me.TableAlias5 = ""
            Me.TableAlias6 = ""
            Me.TableAliasSearch = "PurchaseInvoice"

            Me.StoredProcInsert = "p_obj_purchaseinvoice_insert"
            Me.StoredProcUpdate = "p_obj_purchaseinvoice_update"
            Me.StoredProcDelete = "p_obj_purchaseinvoice_delete"
            Me.StoredProcSearch = "p_obj_purchaseinvoice_search"
            Me.StoredProcGetByID = "p_obj_purchaseinvoice_getbyid"
            Me.StoredProcImport = ""
            Me.StoredProcExport = ""
            Me.StoredProcDeleteByID = "p_obj_purchaseinvoice_deletebyid"
        End Sub

        ''' <summary>
        ''' Adds a receipt line with a quantity to the invoice. The argument order here is line,
        ''' quantity, invoice, while AddAddition takes addition, invoice, quantity.
        ''' </summary>
        Public Sub AddReceipt(ByVal pTransactionLineID As Integer, ByVal pQty As Double, ByVal pPurchaseInvoiceID As Integer)
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_add_receipts", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@id", pTransactionLineID)
            objDB.Add("@qty", pQty)
            objDB.Add("@PurchaseInvoiceID", pPurchaseInvoiceID)
            Dim dsPurchaseInvoice As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Only DataSetName is set; table names stay as the procedure returns them.
        ''' </summary>
        Public Function GetPurchaseInvoiceItems(ByVal pintPurchaseInvoiceID As Integer) As DataSet
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_purchaseinvoice_getitems", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@PurchaseInvoiceID", pintPurchaseInvoiceID)
            Dim dsPurchaseInvoice As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            dsPurchaseInvoice.DataSetName = "PurchaseInvoiceItem"
            Return dsPurchaseInvoice
        End Function

        Public Function GetReceipt(ByVal pintSupplierID As Integer, Optional ByVal pintFacilityID As Integer = 0) As DataSet
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_get_receipts", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@id", pintSupplierID)
            If pintFacilityID > 0 Then
                objDB.Add("@FacilityID", pintFacilityID)
            End If
            Dim dsReceipt As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            dsReceipt.DataSetName = "Receipts"
            Return dsReceipt

        End Function

        ''' <summary>
        ''' Uses the same facility rule as GetReceipt, but the facility argument is required; pass 0
        ''' to omit it.
        ''' </summary>
        Public Function GetPurchaseInvoiceAdditions(ByVal pintSupplierID As Integer, ByVal pintFacilityID As Integer) As DataSet
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_get_additions", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@id", pintSupplierID)
            If pintFacilityID > 0 Then
                objDB.Add("@FacilityID", pintFacilityID)
            End If
            Dim dsReceipt As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            dsReceipt.DataSetName = "Addition"
            Return dsReceipt
        End Function

        Public Sub AddAddition(ByVal pAdditionID As Integer, ByVal pPurchaseInvoiceID As Integer, ByVal quantity As Double)
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_add_additions", Me.ConnectString, True)

            objDB.Add("@username", Me.UserName)
            objDB.Add("@id", pAdditionID)
            objDB.Add("@qty", quantity)
            objDB.Add("@PurchaseInvoiceID", pPurchaseInvoiceID)
            Dim dsPurchaseInvoice As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
        End Sub
    End Class
End Namespace
