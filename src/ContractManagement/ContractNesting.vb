' Sends contract nesting data to stored procedures and reads results back. Apart from
' CalculateHaunchWidth, each public method creates its own Support.Database call to a named
' procedure and adds the user name; most also add a mode value and XML serialized from DataSets,
' then return a scalar or a dataset. GetResults, ContractNestingRetrieve and ContractNestingSave
' rename the returned tables by position so that callers can reach them by name.
' ContractNestingSave merges a copy of the nest results with the settings and required items into
' one XML document before saving. ContractNestingRetrieve loads a saved nest and rebuilds its
' InventoryLocations table from XML held in the Nesting row. CalculateHaunchWidth is a standalone
' triangle calculation built on degree-based sine and tangent helpers, and the class declares no
' fields of its own.
Option Explicit On
Option Strict Off

Imports VelveTra.Support.Database
Imports System.Xml
Imports VelveTra.ContractManagement

Namespace ContractManagement

    ''' <summary>
    ''' Inherits the user name, connect string, table alias and stored procedure properties from
    ''' Base.BaseBusinessObject; no method in this class reads the alias or procedure properties,
    ''' since each one names its procedure directly.
    ''' </summary>
    Public Class ContractNesting
        Inherits Base.BaseBusinessObject

        ''' <summary>
        ''' Passes both arguments straight to the base constructor, then sets the alias and
        ''' procedure properties; only StoredProcDeleteByID gets a procedure name, and the rest are
        ''' set to empty strings.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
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
            StoredProcDeleteByID = "p_obj_contractnesting_results_delete"

        End Sub

        Public Enum enuNestSourceType
            EstimateListing = 1
            PrelimListing = 2
            DetailListing = 3
        End Enum


        ''' <summary>
        ''' Works in degrees throughout. It treats pFittingLength as the side opposite the third
        ''' angle of a triangle whose other two angles are pAngleA and pAngleB, finds a side by the
        ''' law of sines, and combines it with pMemberDepth into a width rounded up to a whole
        ''' number. Example with A=30, B=60, length 100, depth 100: bottom angle 90, side 86.60,
        ''' height 50, width 50, crop 13.40, hypotenuse 7.74, result Ceiling(157.74) = 158.
        ''' </summary>
        Public Function CalculateHaunchWidth(ByVal pFittingLength As Double, ByVal pAngleA As Double, ByVal pAngleB As Double, ByVal pMemberDepth As Double) As Double
            Dim leftAngle As Double
            Dim rightAngle As Double
            Dim leftAngleFirstMethod As Double
            Dim firstMethodHeight As Double
            Dim firstMethodWidth As Double
            Dim hypotenuse As Double

            leftAngle = pAngleA
            rightAngle = pAngleB

            Dim bottomAngle As Double
            ' Third angle of the triangle, 90 when A and B sum to 90; its sine divides every side
            ' computed below, so angles summing to 180 give a zero divisor.
            bottomAngle = 180 - (pAngleA + pAngleB)

            'For Trapezoidal calculations
            Dim fittingCropWidth As Double
            Dim fittingForHaunches As Double
            Dim sideHaunchWidth As Double


            ' The test compares the two law-of-sines sides, sin(angle) times
            ' pFittingLength/sin(bottom). Both sides share that factor, so while it is positive
            ' this amounts to comparing sin(A) with sin(B). Afterwards leftAngle holds the angle
            ' with the larger side, or pAngleB when the two are equal; in the 30/60 example it
            ' becomes 60.
            Try
                'Feature Calculation Official
                'Get the bigger angle
                If DecSin(leftAngle) * (pFittingLength / DecSin(bottomAngle)) > DecSin(rightAngle) * (pFittingLength / DecSin(bottomAngle)) Then
                    'Left angle is bigger
                    leftAngle = pAngleA
                    rightAngle = pAngleB
                    fittingForHaunches = DecSin(leftAngle) * (pFittingLength / DecSin(bottomAngle))
                Else
                    'Right angle is bigger
                    leftAngle = pAngleB
                    rightAngle = pAngleA
                    fittingForHaunches = DecSin(rightAngle) * (pFittingLength / DecSin(bottomAngle))
                End If

                'Derive the height of the IPE
                fittingForHaunches = DecSin(leftAngle) * (pFittingLength / DecSin(bottomAngle))
                ' fittingForHaunches is recomputed from leftAngle just above, so from here on the
                ' side opposite the chosen angle is used (86.60 in the example). Multiplying by
                ' sin(bottom) gives sideHaunchWidth; sin 90 is 1, so it stays 86.60.
                sideHaunchWidth = DecSin(bottomAngle) * fittingForHaunches

                'Side Calculation
                firstMethodHeight = sideHaunchWidth / DecTan(leftAngle)
                ' Height is sideHaunchWidth over tan(leftAngle), and the width is what remains of
                ' the fitting length: 86.60 / 1.732 = 50 and 100 - 50 = 50 in the example.
                firstMethodWidth = pFittingLength - firstMethodHeight

                ' Complement of the chosen angle, 30 in the example, used as the tangent angle in
                ' the hypotenuse step.
                leftAngleFirstMethod = 90 - leftAngle

                ' Member depth left beyond sideHaunchWidth, 100 - 86.60 = 13.40 in the example; it
                ' turns negative when sideHaunchWidth exceeds pMemberDepth, which then lowers the
                ' final result.
                fittingCropWidth = pMemberDepth - sideHaunchWidth

                ' 13.40 * tan(30) = 7.74 in the example.
                hypotenuse = fittingCropWidth * DecTan(leftAngleFirstMethod)

                ' Sums the remaining width, twice the height and the hypotenuse, then rounds up:
                ' 50 + 100 + 7.74 = 157.74 gives 158.
                CalculateHaunchWidth = Math.Ceiling((firstMethodWidth) + (firstMethodHeight * 2) + hypotenuse)
            Catch ex As System.Exception
                ' An exception returns the fitting length unrounded. Double arithmetic does not
                ' throw on division by zero, so degenerate angles produce infinity or NaN inside
                ' the Try block instead of reaching this line.
                CalculateHaunchWidth = pFittingLength
            End Try

        End Function

        ''' <summary>
        ''' Converts degrees to radians before calling Math.Sin; for example, 30 degrees becomes
        ''' pi/6 and gives 0.5.
        ''' </summary>
        Private Function DecSin(ByVal AngleDegrees As Double) As Double
            Return System.Math.Sin(System.Math.PI / 180 * AngleDegrees)
        End Function

        ''' <summary>
        ''' Same degree-to-radian conversion for Math.Tan. At 90 degrees the result is very large
        ''' rather than infinite, because pi/2 is not exact in a Double.
        ''' </summary>
        Private Function DecTan(ByVal AngleDegrees As Double) As Double
            Return System.Math.Tan(System.Math.PI / 180 * AngleDegrees)
        End Function

        ''' <summary>
        ''' Saves nest results without production settings and returns the procedure's scalar as an
        ''' Integer. It uses the same procedure and parameters as the overload below, which adds
        ''' workstation, sawblade, grip-end and end-zone values.
        ''' </summary>
        Public Overloads Function Insert(ByVal pSource As enuNestSourceType, _
                               ByVal pContractListingID As Integer, _
                               ByVal pBatchName As String, _
                               ByVal pContractBatchID As Integer, _
                               ByVal pMode As Integer, _
                               Optional ByVal pDataset As DataSet = Nothing) As Integer

            Dim oDatabase As New Support.Database("p_obj_contractnesting_results_insert", ConnectString, True)

            oDatabase.Add("@UserName", UserName)

            ' @XML is added only when a dataset is supplied; otherwise the parameter is not added
            ' to the call at all.
            If pDataset IsNot Nothing Then
                oDatabase.Add("@XML", pDataset.GetXml())
            End If

            oDatabase.Add("@ContractListingID", pContractListingID)
            oDatabase.Add("@Name", pBatchName)
            ' Only DetailListing sets the flag; EstimateListing and PrelimListing both send 0.
            If pSource = enuNestSourceType.DetailListing Then
                oDatabase.Add("@IsDetailed", 1)
            Else
                oDatabase.Add("@IsDetailed", 0)
            End If
            oDatabase.Add("@ContractBatchID", pContractBatchID)
            oDatabase.Add("@Mode", pMode)

            ' The scalar goes through CInt, so a result that cannot convert to Integer makes the
            ' call throw here.
            Return CInt(oDatabase.Execute(ResultType.Scalar, False, True))

        End Function

        ''' <summary>
        ''' Same call as the shorter overload plus production settings. A non-positive workstation
        ''' ID or a negative size counts as not given and leaves that parameter out.
        ''' </summary>
        Public Overloads Function Insert(ByVal pSource As enuNestSourceType, _
                               ByVal pContractListingID As Integer, _
                               ByVal pBatchName As String, _
                               ByVal pContractBatchID As Integer, _
                               ByVal pWorkstationID As Integer, _
                               ByVal pSawbladeThick As Double, _
                               ByVal pGripendZone As Double, _
                               ByVal pUseEndZone As Boolean, _
                               ByVal pMode As Integer, _
                               Optional ByVal pDataset As DataSet = Nothing) As Integer

            Dim oDatabase As New Support.Database("p_obj_contractnesting_results_insert", ConnectString, True)

            oDatabase.Add("@UserName", UserName)

            If pDataset IsNot Nothing Then
                oDatabase.Add("@XML", pDataset.GetXml())
            End If

            oDatabase.Add("@ContractListingID", pContractListingID)
            oDatabase.Add("@Name", pBatchName)
            If pSource = enuNestSourceType.DetailListing Then
                oDatabase.Add("@IsDetailed", 1)
            Else
                oDatabase.Add("@IsDetailed", 0)
            End If
            oDatabase.Add("@ContractBatchID", pContractBatchID)

            ' A workstation ID of zero or less omits @ProductionWorkstationID.
            If pWorkstationID > 0 Then
                oDatabase.Add("@ProductionWorkstationID", pWorkstationID)
            End If
            ' Zero is a real value here and is sent; only negative values skip @SawbladeThick, and
            ' the same holds for @GripendZone below. Passing -1 for either leaves that parameter
            ' off the call.
            If pSawbladeThick >= 0 Then
                oDatabase.Add("@SawbladeThick", pSawbladeThick)
            End If
            If pGripendZone >= 0 Then
                oDatabase.Add("@GripendZone", pGripendZone)
            End If
            ' This parameter is always sent: True becomes @NonUseEndZone = 1 and False becomes 0.
            If pUseEndZone Then
                oDatabase.Add("@NonUseEndZone", 1)
            Else
                oDatabase.Add("@NonUseEndZone", 0)
            End If

            oDatabase.Add("@Mode", pMode)

            Return CInt(oDatabase.Execute(ResultType.Scalar, False, True))


        End Function

        Public Function UpdatePrices(ByVal pDataset As DataSet, ByVal pLicenceMode As Integer) As DataSet

            Dim oDatabase As New Support.Database("p_obj_contractnesting_UpdatePrices", ConnectString, True)

            oDatabase.Add("@UserName", UserName)
            oDatabase.Add("@XML", pDataset.GetXml())
            oDatabase.Add("@Mode", pLicenceMode)

            Return CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)

        End Function


        ''' <summary>
        ''' Returns nest results with four tables named by position. The procedure must return at
        ''' least four result sets; any extra ones keep their default names.
        ''' </summary>
        Public Function GetResults(ByVal pSource As enuNestSourceType, ByVal pNestResultID As Integer, ByVal pMarks As DataSet, ByVal pMode As Integer) As DataSet

            Dim oDatabase As New Support.Database("p_obj_contractnesting_results_getbyid", ConnectString, True)
            Dim oReturnData As DataSet

            oDatabase.Add("@UserName", UserName)
            oDatabase.Add("@NestResultID", pNestResultID)
            ' pMarks is required here, unlike the optional dataset of Insert; its XML is sent as
            ' @XML.
            oDatabase.Add("@XML", pMarks.GetXml())
            If pSource = enuNestSourceType.DetailListing Then
                oDatabase.Add("@IsDetailed", 1)
            Else
                oDatabase.Add("@IsDetailed", 0)
            End If
            oDatabase.Add("@Mode", pMode)

            oReturnData = CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)
            ' Renaming by index lets callers use names such as StockListing; with fewer than four
            ' tables, the Tables(3) access throws IndexOutOfRangeException.
            oReturnData.Tables(0).TableName = "StockListing"
            oReturnData.Tables(1).TableName = "ItemListing"
            oReturnData.Tables(2).TableName = "UnCutItems"
            oReturnData.Tables(3).TableName = "UnCutMarks"

            Return oReturnData

        End Function

        ''' <summary>
        ''' Loads a saved nest by ID. It names ten fixed result sets, names two optional ones when
        ''' present, then adds an InventoryLocations table parsed from XML held in the first Nesting
        ''' row.
        ''' </summary>
        Function ContractNestingRetrieve(ByVal NestResultID As Integer) As DataSet

            Dim oDatabase As Support.Database
            Dim oReturnDataSet As New DataSet
            Dim oXMLDoc As New XmlDocument
            Dim oXMLReader As IO.StringReader
            Dim oResultDS As DataSet

            ' With no resolver, LoadXml does not fetch external resources such as DTDs referenced
            ' by the stored XML.
            oXMLDoc.XmlResolver = Nothing

            oDatabase = New Support.Database("p_obj_contractnesting_getbyid", ConnectString, True)
            oDatabase.Add("@UserName", UserName)
            oDatabase.Add("@id", NestResultID)
            oResultDS = CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)

            oResultDS.Tables(0).TableName = "RequiredItems"
            oResultDS.Tables(1).TableName = "ItemSource"
            oResultDS.Tables(2).TableName = "ItemLengths"
            oResultDS.Tables(3).TableName = "PurchaseOrders"
            oResultDS.Tables(4).TableName = "SourceItems"
            oResultDS.Tables(5).TableName = "WeldedBars"
            oResultDS.Tables(6).TableName = "Nesting"
            oResultDS.Tables(7).TableName = "NestingResultAllocation"
            oResultDS.Tables(8).TableName = "NestingResultItemListing"
            oResultDS.Tables(9).TableName = "Messages"
            ' Tables 10 and 11 are named only when present, so a procedure returning ten result
            ' sets still works. The check for 12 implies 11, so LengthsMapping is never named
            ' without PrelimMapping.
            If oResultDS.Tables.Count >= 11 Then
                oResultDS.Tables(10).TableName = "PrelimMapping"
            End If
            If oResultDS.Tables.Count >= 12 Then
                oResultDS.Tables(11).TableName = "LengthsMapping"
            End If

            ' The Nesting table needs at least one row, and its InventoryLocations value must be
            ' well-formed XML, or this line throws.
            oXMLDoc.LoadXml(oResultDS.Tables("Nesting").Rows(0).Item("InventoryLocations").ToString)
            ' The XML is read back through a StringReader into a fresh DataSet, which infers its
            ' tables from the element structure.
            oXMLReader = New IO.StringReader(oXMLDoc.InnerXml)
            oReturnDataSet.ReadXml(oXMLReader)
            ' Copy is needed because a DataTable can belong to only one DataSet. If the parsed XML
            ' has no InventoryLocations table, the lookup returns Nothing and Copy throws.
            oResultDS.Tables.Add(oReturnDataSet.Tables("InventoryLocations").Copy())

            Return oResultDS

        End Function

        ''' <summary>
        ''' Builds one XML document from a copy of the nest results, the nest settings and the
        ''' required items. It strips display columns, renumbers stock rows, fills the
        ''' NestingOptions row from the arguments, and sends the result to
        ''' p_obj_contractnesting_Save with the inventory locations as separate XML. ResultItems,
        ''' NestSettings and RequiredItems are ByRef but are only read, because all changes are made
        ''' on copies.
        ''' </summary>
        Function ContractNestingSave(ByRef ResultItems As DataSet, ByRef NestSettings As DataSet, ByRef RequiredItems As DataSet, ByVal ContractListingID As Integer, ByVal ContractBatchID As Integer, ByVal ProductionWorkStationID As Integer, ByVal MaterialSource As Byte, ByVal PrelimAllocation As Byte, ByVal UseFreeInventory As Boolean, ByVal UseFreePurchaseOrders As Boolean, ByVal AutoReleasePO As Boolean, ByVal SavedNestName As String, ByVal SavedNestDescription As String, ByVal EDIListingTypeID As Byte, ByVal LicenceMode As Integer, ByVal NestSourceType As Byte, ByVal UseSuppliers As Boolean, ByVal UseMultipleSuppliers As Boolean, ByVal InventoryLookup As String, ByVal FacilityID As Integer, ByVal DeliveryLocationID As Integer, ByVal DeliveryDate As Nullable(Of DateTime), ByVal UseCAM As Boolean, ByVal UseDXF As Boolean, ByVal DXFLocation As String) As DataSet

            ' Next free StockID. It stays 0 when CoveredAvailableLength is empty, and in that case
            ' the renumbering loop does not run.
            Dim lStockID As Integer
            Dim oDatasetLocations As DataSet
            Dim oDatabase As Support.Database
            Dim oReturnDataSet As DataSet
            Dim dtNestSettings As New DataTable
            Dim drLocation As DataRow
            Dim sValues() As String
            Dim oResultDataSet As DataSet

            Dim dsRollingRefs As DataSet
            Dim drSourceItems() As DataRow

            'Add Inventory Locations dataset
            oDatasetLocations = New DataSet
            ' Separate one-column dataset for the location IDs, sent as its own
            ' @InventoryLocations parameter rather than inside the main XML.
            oDatasetLocations.Tables.Add("InventoryLocations")
            oDatasetLocations.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))

            ' InventoryLookup is a comma-separated list of integers. Empty entries are dropped, so
            ' an empty string gives no locations.
            sValues = InventoryLookup.Split(New Char() {CChar(",")}, StringSplitOptions.RemoveEmptyEntries)

            For Each sValue As String In sValues

                drLocation = oDatasetLocations.Tables("InventoryLocations").NewRow
                ' CInt throws on an entry that is not a number, so a malformed lookup string stops
                ' the save before any database call.
                drLocation("InventoryLocationID") = CInt(sValue)
                oDatasetLocations.Tables("InventoryLocations").Rows.Add(drLocation)

            Next

            ' All reshaping below happens on this copy, so the caller's ResultItems keeps its
            ' tables, columns and StockIDs.
            oResultDataSet = ResultItems.Copy()

            If oResultDataSet.Tables("CoveredAvailableLength").Rows.Count > 0 Then
                ' New IDs start one above the current maximum, so no reassigned ID can equal an
                ' old one still waiting in the loop. Example: StockIDs 3, 7, 7 give a start of 8,
                ' and the three rows become 8, 9 and 10.
                lStockID = CInt(oResultDataSet.Tables("CoveredAvailableLength").Compute("Max(StockID)", "")) + 1
            End If

            For Each drAvailableLength As DataRow In oResultDataSet.Tables("CoveredAvailableLength").Rows
                ' Accept is copied from the grouped row only when exactly one grouped row has the
                ' same LinkID. No match, or several matches, keeps the row's own Accept value.
                drSourceItems = oResultDataSet.Tables("GroupedCoveredAvailableLength").Select("LinkID=" & drAvailableLength!LinkID.ToString)
                If drSourceItems.Count = 1 Then
                    drAvailableLength.Item("Accept") = CBool(drSourceItems(0).Item("Accept"))
                End If
                ' Marks are found by ItemID, AvailableLengthsID and the row's old StockID, so this
                ' must run before the StockID is overwritten below. Because new IDs exceed the old
                ' maximum, marks already moved cannot match again.
                For Each drMark As DataRow In oResultDataSet.Tables("CoveredMarkItem").Select("ItemID=" & drAvailableLength("ItemID").ToString & " And StockID=" & drAvailableLength("StockID").ToString & " And AvailableLengthsID=" & drAvailableLength("AvailableLengthsID").ToString)
                    drMark.Item("StockID") = lStockID
                Next
                ' Rows that shared an old StockID each get a distinct new one, and their marks
                ' follow them by ItemID and AvailableLengthsID.
                drAvailableLength.Item("StockID") = lStockID
                lStockID += 1
                ' UnitPrice is overwritten with SupplierUnitPrice for every row, whether accepted
                ' or not.
                drAvailableLength.Item("UnitPrice") = drAvailableLength.Item("SupplierUnitPrice")
            Next


            ' The ItemSource relation must be removed first, because ADO.NET refuses to remove a
            ' table that still takes part in a relation.
            oResultDataSet.Relations.Remove("ItemSource")
            oResultDataSet.Tables.Remove("GroupedCoveredAvailableLength")
            oResultDataSet.Tables.Remove("GroupedCoveredMarkItem")

            ' Columns.Remove throws when a name is missing, so every listed column must exist in
            ' ResultItems; removing them keeps them out of the XML sent to the procedure.
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("Item")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("Cost")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("Weight")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("Area")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("PurchaseOrder")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("Source")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("SourceType")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("WasteDivider")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("YardReference")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("TrackingNumber")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("CastReference")
            oResultDataSet.Tables("CoveredAvailableLength").Columns.Remove("CEMark")

            ' The mark tables follow the same rule, so each column removed here must be present.
            ' CoveredMarkItem keeps StockID, ItemID and AvailableLengthsID, which link its marks
            ' to the renumbered rows.
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("ItemGroupID")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Drawing")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("ParentMark")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Mark")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("MarkItem")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Quantity")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Length")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Width")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Phase")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("Lot")
            oResultDataSet.Tables("CoveredMarkItem").Columns.Remove("ItemTypeID")

            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Drawing")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("ParentMark")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Mark")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("MarkItem")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Length")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Width")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Phase")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Lot")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("Item")
            oResultDataSet.Tables("UnCoveredMarkItem").Columns.Remove("ItemTypeID")


            ' Renaming the column changes its element name in the XML: PrelimListing sends
            ' SequenceID, and every other source sends ContractMarkPhaseLotItemID.
            If NestSourceType = enuNestSourceType.PrelimListing Then
                oResultDataSet.Tables("CoveredMarkItem").Columns("ItemListingID").ColumnName = "SequenceID"
                oResultDataSet.Tables("UnCoveredMarkItem").Columns("ItemListingID").ColumnName = "SequenceID"
            Else
                oResultDataSet.Tables("CoveredMarkItem").Columns("ItemListingID").ColumnName = "ContractMarkPhaseLotItemID"
                oResultDataSet.Tables("UnCoveredMarkItem").Columns("ItemListingID").ColumnName = "ContractMarkPhaseLotItemID"
            End If

            'Add NestingOptions Table
            dtNestSettings = NestSettings.Tables(0).Copy
            ' Only the first table of NestSettings is used; it is copied so it can join
            ' oResultDataSet under the name NestingOptions.
            dtNestSettings.TableName = "NestingOptions"
            oResultDataSet.Tables.Add(dtNestSettings)

            ' Name and MillsValueChanged are removed unconditionally, so they must exist; the
            ' other columns below are removed only if present.
            oResultDataSet.Tables("NestingOptions").Columns.Remove("Name")
            oResultDataSet.Tables("NestingOptions").Columns.Remove("MillsValueChanged")

            'Add processing columns in NestingOptions
            If oResultDataSet.Tables("NestingOptions").Columns("NestingID") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("NestingID")
            End If

            If oResultDataSet.Tables("NestingOptions").Columns("CreatedBy") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("CreatedBy")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("CreatedOn") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("CreatedOn")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UpdatedBy") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("UpdatedBy")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UpdatedOn") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("UpdatedOn")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("Version") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("Version")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("System") IsNot Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Remove("System")
            End If

            ' Missing option columns are added without a type, which makes them String columns, so
            ' Boolean and Byte arguments written to them are stored as text. DeliveryDate is the
            ' only one added as DateTime.
            If oResultDataSet.Tables("NestingOptions").Columns("ContractListingID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("ContractListingID")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("ContractBatchID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("ContractBatchID")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("ProductionWorkStationID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("ProductionWorkStationID")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("MaterialSource") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("MaterialSource")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("PrelimAllocation") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("PrelimAllocation")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseFreeInventory") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseFreeInventory")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseFreePurchaseOrders") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseFreePurchaseOrders")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("CreatePO") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("CreatePO")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("AutoReleasePO") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("AutoReleasePO")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("AllocateStock") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("AllocateStock")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("EDIListingTypeID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("EDIListingTypeID")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseSuppliers") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseSuppliers")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseMultipleSuppliers") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseMultipleSuppliers")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("RollingReferences") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("RollingReferences")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseCAM") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseCAM")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("UseDXF") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("UseDXF")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("DXFLocation") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("DXFLocation")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("POFacilityID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("POFacilityID")
            End If

            If oResultDataSet.Tables("NestingOptions").Columns("DeliveryLocationID") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("DeliveryLocationID")
            End If
            If oResultDataSet.Tables("NestingOptions").Columns("DeliveryDate") Is Nothing Then
                oResultDataSet.Tables("NestingOptions").Columns.Add("DeliveryDate", GetType(DateTime))
            End If

            ' NestingOptions must have at least one row. Only Rows(0) is filled, and any further
            ' rows go into the XML with their copied values.
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("ContractListingID") = ContractListingID
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("ContractBatchID") = ContractBatchID
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("ProductionWorkStationID") = ProductionWorkStationID
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("MaterialSource") = MaterialSource
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("PrelimAllocation") = PrelimAllocation
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseFreeInventory") = UseFreeInventory
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseFreePurchaseOrders") = UseFreePurchaseOrders
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("AutoReleasePO") = AutoReleasePO
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("EDIListingTypeID") = EDIListingTypeID
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseSuppliers") = UseSuppliers
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseMultipleSuppliers") = UseMultipleSuppliers
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseCAM") = UseCAM
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("UseDXF") = UseDXF
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("DXFLocation") = DXFLocation
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("POFacilityID") = FacilityID
            ' DeliveryLocationID is written only when positive, and DeliveryDate only when it has
            ' a value. Otherwise the value copied from NestSettings stays, or DBNull for a newly
            ' added column.
            If DeliveryLocationID > 0 Then
                oResultDataSet.Tables("NestingOptions").Rows(0).Item("DeliveryLocationID") = DeliveryLocationID
            End If
            If DeliveryDate.HasValue = True Then
                oResultDataSet.Tables("NestingOptions").Rows(0).Item("DeliveryDate") = DeliveryDate.Value
            End If

            ' These two columns are added without a presence check, so Columns.Add throws
            ' DuplicateNameException if NestSettings already has them.
            oResultDataSet.Tables("NestingOptions").Columns.Add("SavedNestName")
            oResultDataSet.Tables("NestingOptions").Columns.Add("SavedNestDescription")
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("SavedNestName") = SavedNestName
            oResultDataSet.Tables("NestingOptions").Rows(0).Item("SavedNestDescription") = SavedNestDescription

            ' When MaterialSource is 2, ResultItems must contain a RollingReferences table. It is
            ' wrapped in its own dataset, and that XML is stored as text in the RollingReferences
            ' option cell; the table itself also stays in oResultDataSet.
            If MaterialSource = 2 Then
                dsRollingRefs = New DataSet
                dsRollingRefs.Tables.Add(oResultDataSet.Tables("RollingReferences").Copy)
                oResultDataSet.Tables("NestingOptions").Rows(0).Item("RollingReferences") = dsRollingRefs.GetXml()
            End If

            'Add required items dataset
            dtNestSettings = RequiredItems.Tables("RequiredItems").Copy
            ' dtNestSettings is reused to hold each copied RequiredItems table. Tables.Add throws
            ' if a table of the same name is already present, so ResultItems must not contain
            ' RequiredItems, ItemSource or ItemLengths.
            dtNestSettings.TableName = "RequiredItems"
            oResultDataSet.Tables.Add(dtNestSettings)

            'Add item sources
            dtNestSettings = RequiredItems.Tables("ItemSource").Copy
            dtNestSettings.TableName = "ItemSource"
            oResultDataSet.Tables.Add(dtNestSettings)

            'Add item lengths
            dtNestSettings = RequiredItems.Tables("ItemLengths").Copy
            dtNestSettings.TableName = "ItemLengths"
            oResultDataSet.Tables.Add(dtNestSettings)

            ' The whole reshaped dataset goes as @XML and the location list as
            ' @InventoryLocations; LicenceMode is sent as @Mode, as in the other calls.
            oDatabase = New Support.Database("p_obj_contractnesting_Save", ConnectString, True)
            oDatabase.Add("@UserName", UserName)
            oDatabase.Add("@XML", oResultDataSet.GetXml)
            oDatabase.Add("@Mode", LicenceMode)
            oDatabase.Add("@InventoryLocations", oDatasetLocations.GetXml)
            oReturnDataSet = CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)

            ' Two result sets mean PurchaseOrders and NestingResult. Any other count assumes a
            ' SalesOrder set between them, so three or more are named PurchaseOrders, SalesOrder
            ' and NestingResult, while a single result set makes Tables(1) throw.
            oReturnDataSet.Tables(0).TableName = "PurchaseOrders"
            If oReturnDataSet.Tables.Count = 2 Then
                oReturnDataSet.Tables(1).TableName = "NestingResult"
            Else
                oReturnDataSet.Tables(1).TableName = "SalesOrder"
                oReturnDataSet.Tables(2).TableName = "NestingResult"
            End If

            Return oReturnDataSet

        End Function

        ''' <summary>
        ''' Copies seven pricing columns from each welded bar row into a typed SourceItems table and
        ''' sends it as XML; other columns of WeldedBars are left out. Every source row must have
        ''' all seven columns, with values that convert to the target types, such as Int16 for
        ''' PriceUnitID. An empty table still calls the procedure with XML holding no rows.
        ''' </summary>
        Function GetWeldedBarPriceUnit(ByVal WeldedBars As DataTable, ByVal pLicenceMode As Integer) As DataSet

            Dim oDatabase As Support.Database
            Dim oSourceItemsDS As New DataSet
            Dim drSourceItem As DataRow

            oSourceItemsDS.Tables.Add("SourceItems")
            oSourceItemsDS.Tables("SourceItems").Columns.Add("PriceUnitID", GetType(Int16))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("Length", GetType(Double))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("Weight", GetType(Double))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("Area", GetType(Double))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("Cost", GetType(Double))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("ContractCurrencyID", GetType(Integer))
            oSourceItemsDS.Tables("SourceItems").Columns.Add("SupplierCurrencyID", GetType(Integer))

            For Each drWeldedBar As DataRow In WeldedBars.Rows

                drSourceItem = oSourceItemsDS.Tables("SourceItems").NewRow

                drSourceItem.Item("PriceUnitID") = drWeldedBar.Item("PriceUnitID")
                drSourceItem.Item("Length") = drWeldedBar.Item("Length")
                drSourceItem.Item("Weight") = drWeldedBar.Item("Weight")
                drSourceItem.Item("Area") = drWeldedBar.Item("Area")
                drSourceItem.Item("Cost") = drWeldedBar.Item("Cost")
                drSourceItem.Item("ContractCurrencyID") = drWeldedBar.Item("ContractCurrencyID")
                drSourceItem.Item("SupplierCurrencyID") = drWeldedBar.Item("SupplierCurrencyID")

                oSourceItemsDS.Tables("SourceItems").Rows.Add(drSourceItem)

            Next drWeldedBar

            ' The procedure's dataset is returned without renaming its tables.
            oDatabase = New Support.Database("p_obj_contractnesting_get_weldedbar_priceunit", ConnectString, True)
            oDatabase.Add("@UserName", UserName)
            oDatabase.Add("@XML", oSourceItemsDS.GetXml())
            oDatabase.Add("@Mode", pLicenceMode)

            Return CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)

        End Function

        ''' <summary>
        ''' Sends the shape IDs as XML and returns the procedure's dataset unchanged.
        ''' </summary>
        Function GetNestedShapeData(ByVal NestedShapeIDs As DataSet) As DataSet
            Dim oDatabase As Support.Database
            ' Renames the caller's dataset and first table in place, because GetXml uses
            ' DataSetName as the root element and the table name for each row element. The new
            ' names stay on NestedShapeIDs after the call.
            NestedShapeIDs.DataSetName = "NewDataSet"
            NestedShapeIDs.Tables(0).TableName = "NestingResultItemDesign"

            oDatabase = New Support.Database("p_obj_nesting_getshapedata", ConnectString, True)
            oDatabase.Add("@username", UserName)
            oDatabase.Add("@XML", NestedShapeIDs.GetXml)
            Return CType(oDatabase.Execute(ResultType.DataSet, False, True), DataSet)
        End Function

    End Class

End Namespace
