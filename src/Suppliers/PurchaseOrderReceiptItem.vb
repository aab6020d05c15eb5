' Serves individual receipt lines. Besides the usual alias and procedure setup, it offers a
' GetByID overload that prefills a receipt line from a purchase order line. It also offers two
' supplier-scoped searches, for lines or for orders that can be received. Both searches return
' Nothing when the supplier id is 0, so callers must check the result before using it.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Suppliers
Public Class PurchaseOrderReceiptItem
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "PurchaseOrderReceiptItem"
        Me.TableAlias2 = "PurchaseOrderReceiptItem_Meta"

        Me.TableAlias3 = ""
        Me.TableAlias4 = ""

        Me.TableAlias5 = ""
        Me.TableAlias6 = ""

        Me.TableAlias7 = ""
        Me.TableAlias8 = ""

        Me.TableAlias9 = ""
        Me.TableAlias10 = ""

        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_purchaseorderreceiptitem_insert"
        Me.StoredProcUpdate = "p_obj_purchaseorderreceiptitem_update"
        Me.StoredProcDelete = "p_obj_purchaseorderreceiptitem_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_purchaseorderreceiptitem_getbyid"

    End Sub

    ''' <summary>
    ''' The extra Integer parameter gives this overload a signature distinct from the inherited
    ''' GetByID, so GetByID(id, 0) reaches this prefill path while GetByID(id) still uses the base
    ''' lookup.
    ''' </summary>
    Public Overloads Function GetByID(ByVal tintOrderLineID As Integer, ByVal dummy As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_purchaseorderreceipt_prefillfromorder", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        ' The id sent is a purchase order item id, not a receipt item id.
        objDatabase.Add("@PurchaseOrderItemID", tintOrderLineID)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDataSet.DataSetName = Me.TableAlias1 & "Object"
        RenameDataTables(objDataSet)

        Return objDataSet

    End Function

    Public Function SearchReceiptitems(ByVal rows As Integer, ByVal supplierID As Integer, ByVal Ordername As String, ByVal OrderID As Integer, ByVal itemID As Integer, ByVal OrderDesc As String, ByVal Supplierref As String, ByVal fromdate As Date, ByVal todate As Date, ByVal orderitemname As String, ByVal OrderItemDesc As String, ByVal SectionType As Integer, ByVal SectionSize As String, Optional ByVal FacilityID As Integer = 0, Optional ByVal ReceiptDate As Object = Nothing) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        ' A row limit of 0 becomes 1000 before it is sent, so @rows is never zero.
        If rows = 0 Then rows = 1000

        If supplierID = 0 Then
            Return Nothing
        Else
            objDatabase = New Database("p_obj_purchaseorderitem_receiving_search", Me.ConnectString, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", supplierID)
            objDatabase.Add("@name", Ordername)
            objDatabase.Add("@rows", rows)
            ' The filters go to generic positional parameters @p1 to @p10 in a fixed order, so
            ' swapping two of these lines changes what the procedure filters on.
            objDatabase.Add("@p1", OrderID)
            objDatabase.Add("@p2", itemID)
            objDatabase.Add("@p3", OrderDesc)
            objDatabase.Add("@p4", Supplierref)
            objDatabase.Add("@p5", fromdate)
            objDatabase.Add("@p6", todate)
            objDatabase.Add("@p7", orderitemname)
            objDatabase.Add("@p8", OrderItemDesc)
            objDatabase.Add("@p9", SectionType)
            objDatabase.Add("@p10", SectionSize)
            ' Facility is sent only when positive; the default 0 omits @p11.
            If FacilityID > 0 Then objDatabase.Add("@p11", FacilityID)
            ' ReceiptDate is sent only when it holds a boxed DateTime; Nothing, DBNull or a date
            ' held as a string are all skipped.
            If ReceiptDate IsNot Nothing AndAlso ReceiptDate.GetType Is GetType(DateTime) Then
                objDatabase.Add("@p12", ReceiptDate)
            End If

            objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

            objDataSet.DataSetName = "PurchaseordersItems"

            Return objDataSet
        End If

    End Function

    Public Function SearchReceivabletitems(ByVal supplierID As Integer, Optional ByVal facilityID As Integer = 0) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        If supplierID = 0 Then
            Return Nothing
        Else
            ' Uses the same procedure as GetSupplierPOList on the receipt object, adding an
            ' optional facility filter; 0 means no @FacilityID is sent.
            objDatabase = New Database("p_obj_purchaseorder_getpobysupplier", Me.ConnectString, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@SupplierID", supplierID)
            If Not facilityID = 0 Then objDatabase.Add("@FacilityID", facilityID)

            objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

            objDataSet.DataSetName = "PurchaseordersItems"

            Return objDataSet
        End If

    End Function
End Class
End Namespace
