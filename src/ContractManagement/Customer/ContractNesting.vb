' Wraps two nesting stored procedures for customer contracts. AllocateandOrder posts a nest result
' allocation dataset as XML together with its option flags, and returns whatever the procedure
' gives back. GetCustomerWizard packs the facilities table and a comma-separated list of inventory
' locations into XML datasets, and maps some options to the values the procedure takes. It then
' names the five result tables. The methods share no state beyond the user name and connection
' string from the base object.
Namespace ContractManagement.Customer

	' ********************************************************************************
	'
	'	Business Logic Layer Class for ContractNesting
	'
	'	Created:		  	3/24/2009 10:40:06 AM
	'
	' ********************************************************************************
	Public Class ContractNesting
		Inherits VelveTra.Base.BaseBusinessObject

#Region " Construction "

        ''' <summary>
        ''' The inherited aliases and procedure names are blanked, because both methods name their
        ''' procedures directly.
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

        ''' <summary>
        ''' Each Boolean is sent as 0 or 1. In Visual Basic CType(True, Integer) is -1, which
        ''' Math.Abs turns into 1, while False stays 0. The returned dataset keeps whatever table
        ''' names the procedure gives.
        ''' </summary>
        Public Function AllocateandOrder(ByVal pID As Integer, ByVal pNestResultAllocation As DataSet, ByVal pCreatePO As Boolean, ByVal pAutoReleasePO As Boolean, ByVal pAllocateStock As Boolean, ByVal pMode As Integer) As DataSet


            Dim objDatabase As Support.Database
            Dim objDataSet As DataSet

            objDatabase = New Support.Database("p_obj_contractnesting_allocate_and_order", ConnectString, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@id", pID)
            objDatabase.Add("@XML", pNestResultAllocation.GetXml())
            objDatabase.Add("@CreatePO", Math.Abs(CType(pCreatePO, Integer)))
            objDatabase.Add("@AutoReleasePO", Math.Abs(CType(pAutoReleasePO, Integer)))
            objDatabase.Add("@AllocateStock", Math.Abs(CType(pAllocateStock, Integer)))
            objDatabase.Add("@Mode", pMode)
            objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

            Return objDataSet

        End Function

        Public Function GetCustomerWizard(ByVal SourceItems As DataSet, ByVal ContractID As Integer, ByVal BatchID As Integer, ByVal MaterialSource As Short, ByVal PrelimAllocations As Short, _
                                          ByVal UseFreeInventory As Boolean, ByVal UseFreePurchaseOrders As Boolean, ByVal UseSuppliers As Boolean, ByVal Facilities As DataTable, ByVal POFacilityID As Short, _
                                          ByVal InventoryLookup As String, ByVal MillMinLength As Double, ByVal MillMaxLength As Double, ByVal MillLengthIncrement As Double) As DataSet

            Dim objDataSet As DataSet
            Dim objDataSetFacilities As DataSet
            Dim objFacilitiesTable As DataTable
            Dim objDataSetInventoryLocations As DataSet
            Dim objDatabase As Support.Database
            Dim strInventoryLocation As String
            Dim objRow As DataRow

            objDataSetFacilities = New DataSet
            objDataSetInventoryLocations = New DataSet

            ' The copy is needed because a DataTable that already belongs to one DataSet cannot be
            ' added to another. It also keeps the rename to Facilities off the caller's table.
            objFacilitiesTable = Facilities.Copy
            objDataSetFacilities.Tables.Add(objFacilitiesTable)
            objDataSetFacilities.Tables(0).TableName = "Facilities"

            objDataSetInventoryLocations.Tables.Add("InventoryLocations")
            objDataSetInventoryLocations.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))

            'put the location id's in a dataset to put into the stored proc.
            For Each strInventoryLocation In InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                ' InventoryLookup is a comma-separated list of integers, so "3,7" gives two rows.
                ' Empty entries are dropped, so an empty string gives no rows.
                objRow = objDataSetInventoryLocations.Tables("InventoryLocations").NewRow
                ' An entry that is not a whole number, such as the x in "3,x", makes CInt throw
                ' before any database call is made.
                objRow("InventoryLocationID") = CInt(strInventoryLocation)
                objDataSetInventoryLocations.Tables("InventoryLocations").Rows.Add(objRow)
            Next

            'if not using a vendor, then just set the material source to 4 which is free-inventory
            objDatabase = New Support.Database("p_obj_contractnesting_getcustomerwizard", ConnectString, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@BatchID", BatchID)
            objDatabase.Add("@MaterialSource", IIf(UseSuppliers = False, 4, MaterialSource))
            ' A PrelimAllocations value of 1 is sent as 2, and every other value is sent as 0. So
            ' a 2 passed in arrives as 0.
            objDatabase.Add("@PrelimAllocations", IIf(PrelimAllocations = 1, 2, 0))
            objDatabase.Add("@UseFreeInventory", UseFreeInventory)
            objDatabase.Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
            objDatabase.Add("@XML", SourceItems.GetXml)
            objDatabase.Add("@Facilities", objDataSetFacilities.GetXml)
            ' POFacilityID is widened from Short to Integer. Because IIf returns Object,
            ' @MaterialSource receives either Integer 4 or the boxed Short.
            objDatabase.Add("@POFacilityID", CInt(POFacilityID))
            objDatabase.Add("@InventoryLocations", objDataSetInventoryLocations.GetXml)
            objDatabase.Add("@MillMinLength", MillMinLength)
            objDatabase.Add("@MillMaxLength", MillMaxLength)
            objDatabase.Add("@MillLengthIncrement", MillLengthIncrement)

            objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
            ' At least five result sets are expected, in this fixed order. A shorter result makes
            ' the renaming throw.
            objDataSet.Tables(0).TableName = "RequiredItems"
            objDataSet.Tables(1).TableName = "ItemSource"
            objDataSet.Tables(2).TableName = "ItemLengths"
            objDataSet.Tables(3).TableName = "PurchaseOrders"
            objDataSet.Tables(4).TableName = "SourceItems"

            Return objDataSet

        End Function


	End Class
End Namespace
