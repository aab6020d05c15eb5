' Fetches nesting results for a set of source items and then sends a chosen subset back to be
' un-cut, with each step calling one stored procedure that takes XML. GetCuttingPlans cuts the
' caller's first table down to one key column and posts it. It returns three named tables, with an
' Uncut flag set to False on every allocation and listing row and the tables joined by an
' ItemSource relation. Uncut expects a dataset of that shape in which some flags have been
' switched to True. It also takes a RequiredItems dataset, whose tables it reshapes in place
' before posting both.
Namespace ContractManagement

	Public Class ContractNestingUnCut
		Inherits VelveTra.Base.BaseBusinessObject

#Region " Construction "

		''' <summary>
		''' Every inherited alias and procedure name is left blank, because both methods below name
		''' their procedures and tables directly.
		''' </summary>
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

			MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = ""
            TableAlias2 = ""
            TableAlias3 = ""
            TableAlias4 = ""

            TableAliasSearch = ""

            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = ""

        End Sub

#End Region

#Region "Uncutting Methods"
        ''' <summary>
        ''' The key column is chosen in the order the checks appear below: the first candidate that
        ''' exists and is not null in row 0. Other rows are never checked. For example, if row 0 has
        ''' a null SequenceID and a CuttingPlanID of 5, CuttingPlanID is used. If the table is empty
        ''' or no candidate qualifies, every column is sent.
        ''' </summary>
        Public Function GetCuttingPlans(ByVal SourceItems As DataSet) As DataSet

            Dim objDataSet As DataSet
            Dim objResultAllocationRow As DataRow
            Dim objResultListingRow As DataRow
            Dim objColumn As DataColumn
            Dim objDatabase As Support.Database
            Dim objNewDataSet As DataSet
            Dim CompareField As String = ""
            Dim MarkItemExists As Boolean
            Dim SequenceIDExists As Boolean
            Dim PartMarkExists As Boolean
            Dim CuttingPlanExists As Boolean
            Dim ItemReservationIDExists As Boolean

            objDataSet = New DataSet
            ' Columns are removed from this copy while the loop walks SourceItems' columns, so the
            ' collection being enumerated never changes and the caller's dataset is left intact.
            objNewDataSet = SourceItems.Copy()

            PartMarkExists = SourceItems.Tables(0).Columns.Contains("ContractMarkPhaseLotItemID")
            SequenceIDExists = SourceItems.Tables(0).Columns.Contains("SequenceID")
            CuttingPlanExists = SourceItems.Tables(0).Columns.Contains("CuttingPlanID")
            MarkItemExists = SourceItems.Tables(0).Columns.Contains("MarkItemID")
            ItemReservationIDExists = SourceItems.Tables(0).Columns.Contains("ItemReservationID")

            If SourceItems.Tables(0).Rows.Count > 0 Then

                'Manually check all possible compare fields
                If PartMarkExists AndAlso CompareField = "" Then
                    If (Not IsDBNull(SourceItems.Tables(0).Rows(0)("ContractMarkPhaseLotItemID"))) Then
                        CompareField = "ContractMarkPhaseLotItemID"
                    End If
                End If
                If (SequenceIDExists AndAlso CompareField = "") Then
                    If (Not IsDBNull(SourceItems.Tables(0).Rows(0)("SequenceID"))) Then
                        CompareField = "SequenceID"
                    End If
                End If
                If (CuttingPlanExists AndAlso CompareField = "") Then
                    If (Not IsDBNull(SourceItems.Tables(0).Rows(0)("CuttingPlanID"))) Then
                        CompareField = "CuttingPlanID"
                    End If
                End If
                If (MarkItemExists AndAlso CompareField = "") Then
                    If (Not IsDBNull(SourceItems.Tables(0).Rows(0)("MarkItemID"))) Then
                        CompareField = "MarkItemID"
                    End If
                End If
                If (ItemReservationIDExists AndAlso CompareField = "") Then
                    If (Not IsDBNull(SourceItems.Tables(0).Rows(0)("ItemReservationID"))) Then
                        CompareField = "ItemReservationID"
                    End If
                End If

                'Remove all columns except the col that is used for comparison
                If (CompareField <> "") Then
                    For Each objColumn In SourceItems.Tables(0).Columns
                        If (objColumn.ColumnName <> CompareField) Then
                            objNewDataSet.Tables(0).Columns.Remove(objColumn.ColumnName)
                        End If
                    Next
                End If
            End If

            ' The rename makes each row appear as a Table element in the XML, whatever the caller
            ' called the table.
            objNewDataSet.Tables(0).TableName = "Table"
            objDatabase = New VelveTra.Support.Database("p_obj_contractnesting_uncutting_getcuttingplans", MyBase.ConnectString, True)

            objDatabase.Add("@UserName", MyBase.UserName)
            objDatabase.Add("@XML", objNewDataSet.GetXml)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

            ' At least three result sets are expected, in this order. Uncut later selects on
            ' NestingResultAllocation and removes the other two tables by these names.
            objDataSet.Tables(0).TableName = "NestingResultAllocation"
            objDataSet.Tables(1).TableName = "NestingResultItemListing"
            objDataSet.Tables(2).TableName = "NestingResult"

            'Add default column values
            objDataSet.Tables("NestingResultAllocation").Columns.Add("Uncut", System.Type.GetType("System.Boolean"))
            objDataSet.Tables("NestingResultItemListing").Columns.Add("Uncut", System.Type.GetType("System.Boolean"))

            ' Every row starts as False. Uncut only acts on allocation rows that the caller has
            ' switched to True.
            For Each objResultAllocationRow In objDataSet.Tables("NestingResultAllocation").Rows
                objResultAllocationRow("Uncut") = False
            Next

            For Each objResultListingRow In objDataSet.Tables("NestingResultItemListing").Rows
                objResultListingRow("Uncut") = False
            Next

            ' The final False means no constraints are created, so listing rows that have no
            ' matching allocation do not raise errors. Uncut removes this relation by name before
            ' dropping the listing table.
            objDataSet.Relations.Add("ItemSource", objDataSet.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"), objDataSet.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)

            Return objDataSet

        End Function

        ''' <summary>
        ''' RequiredItems is changed in place. Its StockListing and ItemListing tables must hold
        ''' every column that is renamed or removed below, so passing the same dataset a second time
        ''' throws on the missing columns.
        ''' </summary>
        Public Sub Uncut(ByVal SourceItems As DataSet, ByVal RequiredItems As DataSet, ByVal RecoveryOption As Byte, ByVal ReturnOption As Byte, ByVal UnIssueMarkItems As Boolean)

            Dim objDatabase As Support.Database
            Dim objDataSet As DataSet
            Dim intCounter As Integer
            Dim objDRA() As DataRow
            Dim objAllocationRow As DataRow
            Dim objColumn As DataColumn

            'post all new items back to the original database
            With RequiredItems
                ' After this rename, StockListing rows can be matched against allocation IDs in
                ' the test below.
                .Tables("StockListing").Columns("AvailableLengthsID").ColumnName = "NestingResultAllocationID"
                .Tables("StockListing").Columns.Remove("Accept")
                .Tables("StockListing").Columns.Remove("StockID")
                .Tables("StockListing").Columns.Remove("Cost")
                .Tables("StockListing").Columns.Remove("Items")
                .Tables("StockListing").Columns.Remove("ItemID")
                .Tables("StockListing").Columns.Remove("Length")
                .Tables("StockListing").Columns.Remove("Quantity")
                .Tables("StockListing").Columns.Remove("EstimateCuttingTime")
                .Tables("StockListing").Columns.Remove("NRAAux1")
                .Tables("StockListing").Columns.Remove("NRAAux2")
                .Tables("StockListing").Columns.Remove("NRAAux3")

                .Tables("ItemListing").Columns("AvailableLengthsID").ColumnName = "NestingResultAllocationID"
                .Tables("ItemListing").Columns("ItemListingID").ColumnName = "NestingResultItemListingID"
                .Tables("ItemListing").Columns.Remove("StockID")
                .Tables("ItemListing").Columns.Remove("Length")
                .Tables("ItemListing").Columns.Remove("ItemID")
                .Tables("ItemListing").Columns.Remove("EstimateCuttingTime")
                .Tables("ItemListing").Columns.Remove("NRIAux1")
                .Tables("ItemListing").Columns.Remove("NRIAux2")
                .Tables("ItemListing").Columns.Remove("NRIAux3")
            End With

            'Separate the complete cut bars here.
            objDataSet = SourceItems.Clone
            ' The clone has the schema but no rows. The relation must be removed before
            ' NestingResultItemListing can be dropped, which leaves an empty
            ' NestingResultAllocation table to fill.
            objDataSet.Relations.Remove("ItemSource")
            objDataSet.Tables.Remove("NestingResultItemListing")
            objDataSet.Tables.Remove("NestingResult")

            objDRA = SourceItems.Tables("NestingResultAllocation").Select("Uncut=True")

            ' A marked allocation counts as a complete cut bar only if no StockListing row carries
            ' its ID. For example, if allocations 12 and 15 are marked and StockListing has a row
            ' for 12, only 15 is imported here, and 12 reaches the procedure through PartCutBars.
            For intCounter = 0 To objDRA.Length - 1

                objAllocationRow = objDRA(intCounter)

                'Test remove if no "partcut" barextension for this stockid is in the source items (the required items)
                If RequiredItems.Tables("StockListing").Select("NestingResultAllocationID=" & objAllocationRow("NestingResultAllocationID").ToString).Count = 0 Then

                    'Confirmed remove
                    objDataSet.Tables("NestingResultAllocation").ImportRow(objAllocationRow)

                End If

            Next

            ' Once rows are imported, only NestingResultAllocationID and Quantity are kept, so
            ' each bar in CompleteCutBars carries just those two values.
            For Each objColumn In SourceItems.Tables("NestingResultAllocation").Columns
                If objColumn.ColumnName <> "NestingResultAllocationID" And objColumn.ColumnName <> "Quantity" Then
                    objDataSet.Tables("NestingResultAllocation").Columns.Remove(objColumn.ColumnName)
                End If
            Next

            objDatabase = New Support.Database("p_obj_contractnesting_uncutting_uncut", MyBase.ConnectString, True)
            objDatabase.Add("@UserName", MyBase.UserName)
            ' Both Byte options are widened to Integer, and ReturnOption is sent under the name
            ' RecoverCompleteBar. The scalar result is discarded.
            objDatabase.Add("@RecoveryOption", CInt(RecoveryOption))
            objDatabase.Add("@RecoverCompleteBar", CInt(ReturnOption))
            objDatabase.Add("@UnIssueMarkItems", UnIssueMarkItems)
            objDatabase.Add("@CompleteCutBars", objDataSet.GetXml)
            objDatabase.Add("@PartCutBars", RequiredItems.GetXml)
            objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

#End Region

    End Class

End Namespace
