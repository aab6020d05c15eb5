' Drives the detailed nesting wizard. GetDetailedWizard, and the older GetDetailedWizard_Old, send
' source items and options to one procedure and name the returned result tables. AllocateandOrder
' sends a nest allocation back to allocate material and optionally create purchase orders. The
' constructor sets every alias and procedure name to empty, so all work goes through these
' methods. Inputs travel as DataSet XML. Boolean options are sent as 0/1 integers in two methods
' and as Booleans in GetDetailedWizard.
Namespace ContractManagement.Detailed

    Public Class ContractDetailedNesting
        Inherits VelveTra.Base.BaseBusinessObject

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

        ''' <summary>
        ''' This function is responsible for allocating material and creating purchase orders
        ''' </summary>
        Public Function AllocateandOrder(ByVal pID As Integer, ByVal pNestResultAllocation As DataSet, ByVal pCreatePO As Boolean, ByVal pAutoReleasePO As Boolean, ByVal pAllocateStock As Boolean) As DataSet
            ' Each flag becomes 0 or 1: CInt(True) is -1 in VB, so Math.Abs turns it into 1, and
            ' False stays 0. The procedure's DataSet comes back with its tables left unrenamed.
            Dim clsDA As New VelveTra.Support.Database("p_obj_contractnesting_allocate_and_order", ConnectString, True)

            clsDA.Add("@UserName", UserName)
            clsDA.Add("@id", pID)
            clsDA.Add("@XML", pNestResultAllocation.GetXml)
            clsDA.Add("@CreatePO", Math.Abs(CInt(pCreatePO)))
            clsDA.Add("@AutoReleasePO", Math.Abs(CInt(pAutoReleasePO)))
            clsDA.Add("@AllocateStock", Math.Abs(CInt(pAllocateStock)))
            Return clsDA.Execute(VelveTra.Support.Database.ResultType.DataSet, , True)
        End Function

        Public Function GetDetailedWizard_Old(ByVal pDataset As DataSet, ByVal pContractID As Integer, ByVal pShowStock As Boolean, ByVal pGetSupplier As Boolean, ByVal pGetMills As Boolean, ByVal pGetCutToLenght As Boolean, ByVal pGetContactStock As Boolean, ByVal pMatchMarks As Boolean, ByVal pBatchID As Integer) As DataSet
            Dim clsDA As New VelveTra.Support.Database("p_obj_contractnesting_getdetailedwizard", ConnectString, True)
            Dim ds As DataSet
            clsDA.Add("@UserName", UserName)
            clsDA.Add("@XML", pDataset.GetXml)
            clsDA.Add("@ContractID", pContractID)
            clsDA.Add("@ShowStock", Math.Abs(CType(pShowStock, Integer)))
            clsDA.Add("@GetSupplier", Math.Abs(CType(pGetSupplier, Integer)))
            clsDA.Add("@GetMills", Math.Abs(CType(pGetMills, Integer)))
            clsDA.Add("@GetCutToLenght", Math.Abs(CType(pGetCutToLenght, Integer)))
            clsDA.Add("GetContactStock", Math.Abs(CType(pGetContactStock, Integer)))
            clsDA.Add("MatchMarks", Math.Abs(CType(pMatchMarks, Integer)))
            If pBatchID <> 0 Then
                clsDA.Add("@BatchID", pBatchID)
            End If
            ds = CType(clsDA.Execute(VelveTra.Support.Database.ResultType.DataSet, , True), DataSet)
            ' Tables are named by position, so at least eight result sets are required; with
            ' fewer, Tables(7) throws. A ninth set, if present, becomes "Cutting Plans".
            ds.Tables(0).TableName = "MarkItems"
            ds.Tables(1).TableName = "Items"
            ds.Tables(2).TableName = "ItemSuppliers"
            ds.Tables(3).TableName = "ItemLengths"
            ds.Tables(4).TableName = "PrelimMarks"
            ds.Tables(5).TableName = "PurchaseOrders"
            ds.Tables(6).TableName = "Currency"
            ds.Tables(7).TableName = "Price Unit"
            If ds.Tables.Count > 8 Then
                ds.Tables(8).TableName = "Cutting Plans"
            End If
            Return ds

        End Function
        Public Function GetDetailedWizard(ByVal SourceItems As DataSet, _
                                          ByVal ContractID As Integer, _
                                          ByVal BatchID As Integer, _
                                          ByVal MaterialSource As Short, _
                                          ByVal PrelimAllocations As Short, _
                                          ByVal UseFreeInventory As Boolean, _
                                          ByVal UseFreePurchaseOrders As Boolean, _
                                          ByVal UseSuppliers As Boolean, _
                                          ByVal IncludeCAM As Boolean, _
                                          ByVal Facilities As DataTable, _
                                          ByVal POFacilityID As Short, _
                                          ByVal InventoryLookup As String, _
                                          ByVal MillMinLength As Double, _
                                          ByVal MillMaxLength As Double, _
                                          ByVal MillLengthIncrement As Double, _
                                          ByVal ProductionWorkstationID As Short) As DataSet
            Dim clsDA As VelveTra.Support.Database
            Dim ds As DataSet

            Dim dsFacilities As New DataSet
            Dim dsInventory As New DataSet()
            Dim dtFacilities As DataTable
            Dim adrLocation As DataRow


            'Set properties in the DataSet and Table format for Facilities XML
            dtFacilities = Facilities.Copy

            ' A DataTable can belong to only one DataSet, so the copy avoids a throw when the
            ' caller's table already sits in one, and the rename below leaves the caller's table
            ' untouched.
            dsFacilities.Tables.Add(dtFacilities)
            ' GetXml names row elements after their table, so this sets the element name the
            ' procedure reads; the root keeps the default DataSet name.
            dsFacilities.Tables(0).TableName = "Facilities"
            'Set properties in the DataSet and Table format for Inventory XML

            dsInventory.Tables.Add("InventoryLocations")
            ' Each entry becomes one row, so "3,7,12" yields three InventoryLocationID elements in
            ' the XML. An empty lookup still sends XML, but with no rows.
            dsInventory.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(System.Int32))
            ' InventoryLookup is a comma-separated list of integers, for example "3,7,12". Empty
            ' entries, as from an empty string or a trailing comma, are dropped, and Nothing fails
            ' at Split.
            For Each strLocation As String In InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                adrLocation = dsInventory.Tables("InventoryLocations").NewRow
                ' A non-numeric entry such as "3,x" makes CInt throw before any database call.
                adrLocation("InventoryLocationID") = CInt(strLocation)
                dsInventory.Tables("InventoryLocations").Rows.Add(adrLocation)
            Next



            clsDA = New VelveTra.Support.Database("p_obj_contractnesting_getdetailedwizard", ConnectString, True)

            clsDA.Add("@UserName", UserName)
            clsDA.Add("@ContractID", ContractID)
            clsDA.Add("@BatchID", BatchID)
            ' When UseSuppliers is False, 4 is sent no matter what MaterialSource holds. For
            ' example, MaterialSource 2 sends 4 when UseSuppliers is False and 2 when it is True.
            clsDA.Add("@MaterialSource", IIf(UseSuppliers = False, 4, MaterialSource))
            clsDA.Add("@PrelimAllocations", CInt(PrelimAllocations))
            clsDA.Add("@UseFreeInventory", UseFreeInventory)
            clsDA.Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
            clsDA.Add("@XML", SourceItems.GetXml)
            clsDA.Add("@IncludeCAM", IncludeCAM)
            clsDA.Add("@Facilities", dsFacilities.GetXml)
            clsDA.Add("@POFacilityID", CInt(POFacilityID))
            clsDA.Add("@InventoryLocations", dsInventory.GetXml)
            clsDA.Add("@MillMinLength", MillMinLength)
            clsDA.Add("@MillMaxLength", MillMaxLength)
            clsDA.Add("@MillLengthIncrement", MillLengthIncrement)
            clsDA.Add("@ProductionWorkstationID", ProductionWorkstationID)


            ds = CType(clsDA.Execute(VelveTra.Support.Database.ResultType.DataSet, , True), DataSet)
            ' Sets 0 to 4 are required, and fewer than five throws here. Sets 6 and 7 are checked
            ' by count, so six sets name PrelimMapping but not LengthsMapping.
            ds.Tables(0).TableName = "RequiredItems"
            ds.Tables(1).TableName = "ItemSource"
            ds.Tables(2).TableName = "ItemLengths"
            ds.Tables(3).TableName = "PurchaseOrders"
            ds.Tables(4).TableName = "SourceItems"
            If ds.Tables.Count() >= 6 Then
                ds.Tables(5).TableName = "PrelimMapping"
            End If
            If ds.Tables.Count() >= 7 Then
                ds.Tables(6).TableName = "LengthsMapping"
            End If

            Return ds

        End Function

    End Class

End Namespace
