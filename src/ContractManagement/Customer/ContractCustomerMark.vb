' Reads and updates customer listing marks through stored procedures. The constructor points
' inherited fields at ContractPrelimMark tables and their insert, update, delete, get-by-ID and
' delete-by-ID procedures. GetByIDEx reuses the get-by-ID procedure name with an extra listing
' parameter. UpdateItemStatus and GetMarkStatus call their own procedures directly. All three pass
' the base object's user name and connection string.
Namespace ContractManagement.Customer

    Public Class ContractCustomerMark
        Inherits VelveTra.Base.BaseBusinessObject

#Region "Constructors"

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ContractPrelimMark"
            TableAlias2 = "ContractPrelimMark_Meta"
            TableAlias3 = "ContractPrelimMarkSequence"
            TableAlias4 = "ContractPrelimMarkSequence_Meta"
            TableAlias5 = ""
            TableAlias6 = ""

            TableAliasSearch = "ContractPrelimMark"

            StoredProcInsert = "p_obj_customer_listing_mark_insert"
            StoredProcUpdate = "p_obj_customer_listing_mark_update"
            StoredProcDelete = "p_obj_customer_listing_mark_delete"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_customer_listing_mark_getbyid"
            StoredProcDeleteByID = "p_obj_customer_listing_mark_deletebyid"

        End Sub

#End Region

        ''' <summary>
        ''' Besides the item ID, this also sends the listing ID. If StoredProcGetByID is blank, it
        ''' returns Nothing without calling the database. The DataSetName is set to
        ''' ContractPrelimMarkObject before RenameDataTables runs.
        ''' </summary>
        Public Overridable Function GetByIDEx(ByVal tintContractListingItemID As Integer, ByVal tintContractListingID As Integer) As DataSet

            Dim objDataSet As DataSet
            Dim objDatabase As VelveTra.Support.Database

            If StoredProcGetByID = "" Then
                Return Nothing
            End If

            objDatabase = New VelveTra.Support.Database(StoredProcGetByID, MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@id", tintContractListingItemID)
            objDatabase.Add("@contractlistingid", tintContractListingID)

            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

            objDataSet.DataSetName = TableAlias1 + "Object"
            RenameDataTables(objDataSet)

            Return objDataSet

        End Function

        Public Sub UpdateItemStatus(ByVal tintSequenceID As Integer, ByVal tintStatus As Integer)

            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_mark_updatestatus", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@id", tintSequenceID)
            objDatabase.Add("@statusid", tintStatus)

            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' At least two result sets are expected, named Mark and MarkSequence in that order. The
        ''' relation links them on ContractPrelimMarkID without constraints, so sequence rows with
        ''' no matching mark do not raise errors.
        ''' </summary>
        Public Function GetMarkStatus(ByVal tintMarkID As Integer) As DataSet

            Dim objDataSet As DataSet
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_mark_status", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@id", tintMarkID)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

            objDataSet.Tables(0).TableName = "Mark"
            objDataSet.Tables(1).TableName = "MarkSequence"

            'load the relations
            objDataSet.Relations.Add("MarkSequence", objDataSet.Tables(0).Columns("ContractPrelimMarkID"), objDataSet.Tables(1).Columns("ContractPrelimMarkID"), False)

            Return objDataSet

        End Function

    End Class
End Namespace
