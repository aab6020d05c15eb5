Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
''' <summary>
''' Reads the transactions that a transaction-interface script exports, saves what an import
''' script reads, and marks records exported.
''' </summary>
Public Class TransactionInterface
    Inherits BaseBusinessObject

    ''' <summary>
    ''' Only the table aliases are set here, and no procedure names. Each public method below names
    ''' its own procedure and calls it directly.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "TransactionInterface"
        TableAlias2 = "TransactionInterface_Meta"
    End Sub

    ''' <summary>
    ''' The first result set is the one the script reads, as UngroupedData.
    ''' </summary>
    Private Function GetTransactions(ByVal pProcedure As String, Optional ByVal pReferenceID As Integer? = Nothing) As DataSet
        ' Every call sends @UserName. @ReferenceID is added only when a value is given, so the
        ' four getters that take no argument send nothing else.
        Dim tobjDatabase As New Database(pProcedure, ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        If pReferenceID.HasValue Then tobjDatabase.Add("@ReferenceID", pReferenceID.Value)
        Dim tdstResults As DataSet = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Only the first result set is renamed, and the later ones keep their names. When the
        ' procedure returns no result set, the DataSet comes back empty and is not an error; for
        ' example, GetPurchaseOrderForEDI(42) sends @ReferenceID 42 and gets a first table named
        ' UngroupedData.
        If tdstResults.Tables.Count > 0 Then tdstResults.Tables(0).TableName = "UngroupedData"
        Return tdstResults
    End Function

    Public Function GetPurchaseInvoiceTransactions() As DataSet
        Return GetTransactions("p_obj_transactioninterface_get_purchaseinvoices")
    End Function

    Public Function GetSalesInvoiceTransactions() As DataSet
        Return GetTransactions("p_obj_transactioninterface_get_salesinvoices")
    End Function

    Public Function GetTimesheetTransactions() As DataSet
        Return GetTransactions("p_obj_transactioninterface_get_timesheets")
    End Function

    Public Function GetPurchaseOrderTransactions() As DataSet
        Return GetTransactions("p_obj_transactioninterface_get_purchaseorders")
    End Function

    Public Function GetPurchaseOrderForEDI(ByVal pPurchaseOrderID As Integer) As DataSet
        ' The purchase order ID goes as @ReferenceID here, while
        ' IncrementPurchaseOrderEDIAmendment sends the same ID as @ID.
        Return GetTransactions("p_obj_transactioninterface_get_purchaseorder_edi", pPurchaseOrderID)
    End Function

    Public Function GetSDS2ModelStatus(ByVal pContractID As Integer) As DataSet
        ' The contract ID travels under the same @ReferenceID parameter that the purchase-order
        ' call uses.
        Return GetTransactions("p_obj_transactioninterface_get_sds2modelstatus", pContractID)
    End Function

    Public Sub SaveTransactionImport(ByVal pData As DataSet, ByVal pTransactionInterfaceTypeID As Integer, ByVal pReferenceID As Integer, _
                                     ByVal pReferenceName As String, ByVal pReferenceID2 As Integer, ByVal pImportFileName As String)
        Dim tobjDatabase As New Database("p_obj_transactioninterface_import_save", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        ' GetXml writes the rows without the schema, so the procedure receives data only. A pData
        ' of Nothing throws NullReferenceException here, before the database is called.
        tobjDatabase.Add("@XML", pData.GetXml())
        tobjDatabase.Add("@TransactionInterfaceTypeID", pTransactionInterfaceTypeID)
        tobjDatabase.Add("@ReferenceID", pReferenceID)
        tobjDatabase.Add("@ReferenceName", pReferenceName)
        tobjDatabase.Add("@ReferenceID2", pReferenceID2)
        tobjDatabase.Add("@ImportFileName", pImportFileName)
        ' Run as a scalar call, but the returned value is discarded; a failure shows only as an
        ' exception from Execute.
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub IncrementPurchaseOrderEDIAmendment(ByVal pPurchaseOrderID As Integer)
        Dim tobjDatabase As New Database("p_obj_transactioninterface_purchaseorder_edi_amend", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@ID", pPurchaseOrderID)
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' The record is identified by its ID together with the interface type ID, so the same ID under
    ''' another type is a different record.
    ''' </summary>
    Public Sub SetTransactionToExported(ByVal pID As Integer, ByVal pTransactionInterfaceTypeID As Integer)
        Dim tobjDatabase As New Database("p_obj_transactioninterface_set_exported", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@ID", pID)
        tobjDatabase.Add("@TransactionInterfaceTypeID", pTransactionInterfaceTypeID)
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

End Class
End Namespace
