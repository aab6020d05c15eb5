Namespace ContractManagement.Customer

    Public Class ContractPrelimSequenceList
        Inherits VelveTra.Base.BaseBusinessObject

#Region "Construction"

        ''' <summary>
        ''' Only the update and get-by-ID procedure names are set to non-empty values. Insert,
        ''' delete and search get empty strings, and StoredProcDeleteByID is not assigned here at
        ''' all, unlike in ContractListing.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ContractPrelimSequenceList"
            TableAlias2 = "ContractPrelimSequenceList_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""

            TableAliasSearch = "ContractPrelimSequenceList"

            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_customer_listing_sequencelist_updateex"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_customer_listing_sequencelist_getbyid"

        End Sub

#End Region

        ''' <summary>
        ''' tobjDataSet is typed Object, so GetXml is bound late and anything without that method
        ''' fails only at run time. The method does nothing when no update procedure is set.
        ''' </summary>
        Public Sub UpdateEx(ByVal tobjDataSet As Object, ByVal tintContractListingID As Integer)

            Dim objDatabase As VelveTra.Support.Database

            ' The constructor always sets a non-empty update procedure. This check only matters if
            ' StoredProcUpdate is cleared after construction.
            If StoredProcUpdate = "" Then
                Exit Sub
            End If

            objDatabase = New VelveTra.Support.Database(StoredProcUpdate, MyBase.ConnectString, True)

            objDatabase.Add("@UserName", MyBase.UserName)
            objDatabase.Add("@ContractListingID", tintContractListingID)
            ' The caller's whole dataset goes as one XML string, keyed by the listing ID above.
            ' The scalar that Execute returns is not kept.
            objDatabase.Add("@XML", tobjDataSet.GetXml)

            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

    End Class
End Namespace
