' Sets up the item grade and inventory business objects on the shared base class. Grade only
' supplies its table aliases and procedure names. Inventory sets just the update, search and
' get-by-id procedures. It adds methods that each build a Database command, add @username first,
' then add the call's arguments and execute a named procedure. Several of these methods take a
' DataSet and send its GetXml output as one parameter, so the DataSet's structure must match what
' the procedure reads.
#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support
#End Region

Namespace Item

    ''' <summary>
    ''' Pairs the Grade table with GradeCrossReference, each with a _Meta table, and names the
    ''' p_obj_Grade procedures.
    ''' </summary>
    Public Class Grade
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Grade"
            Me.TableAlias2 = "Grade_Meta"
            Me.TableAlias3 = "GradeCrossReference"
            Me.TableAlias4 = "GradeCrossReference_Meta"

            Me.TableAliasSearch = "Grade"
            Me.StoredProcInsert = "p_obj_Grade_insert"
            Me.StoredProcUpdate = "p_obj_Grade_update"
            Me.StoredProcDelete = "p_obj_Grade_delete"
            Me.StoredProcSearch = "p_obj_Grade_search"
            Me.StoredProcGetByID = "p_obj_Grade_getbyid"
            Me.StoredProcDeleteByID = "p_obj_grade_deletebyid"
            Me.StoredProcImport = "p_obj_grade_import"
            Me.StoredProcExport = "p_obj_grade_export"
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Only update, search and get-by-id are set. Insert, delete, import and export keep whatever
    ''' the base class gives them.
    ''' </summary>
    Public Class Inventory

        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Inventory"
            Me.TableAlias2 = "Inventory_Meta"

            Me.TableAliasSearch = "Inventory"

            Me.StoredProcUpdate = "p_obj_iteminventory_update"
            Me.StoredProcSearch = "p_obj_iteminventory_search"
            Me.StoredProcGetByID = "p_obj_iteminventory_getbyid"
        End Sub
#End Region

        ''' <summary>
        ''' Takes a transaction line id and returns the DataSet named "ItemTransactionHeader".
        ''' </summary>
        Public Function gettransactionpointer(ByVal ItemInventoryTransID As Integer) As DataSet

            Dim ldtbGetParent As Database
            ldtbGetParent = New Database("p_obj_iteminventory_trans_getparent", Me.ConnectString, True)
            ldtbGetParent.Add("@username", Me.UserName)
            ldtbGetParent.Add("@TransActionLineID", ItemInventoryTransID)
            Dim data As DataSet = ldtbGetParent.Execute(Database.ResultType.DataSet, False, True)
            data.DataSetName = "ItemTransactionHeader"
            Return data

        End Function

        ''' <summary>
        ''' Returns True whenever Execute does not throw. The procedure's result is not read, so the
        ''' value reports no more than that the call completed.
        ''' </summary>
        Public Function releaselock(ByVal ItemInventoryTransID As Integer) As Boolean

            Dim ldtbRelease As Database
            ldtbRelease = New Database("p_obj_iteminventory_releaselock", Me.ConnectString, True)
            ldtbRelease.Add("@username", Me.UserName)
            ldtbRelease.Add("@TransactionLineID", ItemInventoryTransID)
            ldtbRelease.Execute(Database.ResultType.Scalar, False, True)
            Return True

        End Function

        ''' <summary>
        ''' Any exception is caught and replaced by an empty DataSet with no tables. Callers cannot
        ''' tell a failed call from a phase with no marks, and must check Tables.Count before
        ''' reading Tables(0).
        ''' </summary>
        Public Function GetMarks(ByVal pPhaseID As Integer) As DataSet

            Try
                Dim ldtbGetListing As Database
                Dim lobjDataSet As DataSet

                ldtbGetListing = New Database("p_obj_contract_detailedlisting_get_phase_marks", Me.ConnectString, True)
                ldtbGetListing.Add("@username", Me.UserName)
                ldtbGetListing.Add("@PhaseID", pPhaseID)
                lobjDataSet = ldtbGetListing.Execute(Database.ResultType.DataSet, False, True)

                Return lobjDataSet

            Catch ex As Exception
                Return New DataSet
            End Try

        End Function


        ''' <summary>
        ''' Looks up one item for one supplier, using the same "ItemSupplierObject" name that
        ''' GetAlternateInventory also applies.
        ''' </summary>
        Public Overridable Function GetItemSupplier(ByVal tintItemID As Integer, ByVal tintSupplierID As Integer) As DataSet
            Dim ldtbGetListing As Database
            Dim lobjDataSet As DataSet

            ldtbGetListing = New Database("p_obj_purchaseorder_getitemsupplier", Me.ConnectString, True)
            ldtbGetListing.Add("@username", Me.UserName)
            ldtbGetListing.Add("@id", tintItemID)
            ldtbGetListing.Add("@SupplierID", tintSupplierID)
            lobjDataSet = ldtbGetListing.Execute(Database.ResultType.DataSet, False, True)
            lobjDataSet.DataSetName = "ItemSupplierObject"
            Return lobjDataSet
        End Function

        ''' <summary>
        ''' Returns the "Shape" column of the first row. If no table or no row comes back, it
        ''' returns Nothing instead of throwing.
        ''' </summary>
        Public Function GetShape(ByVal ShapeID As Integer) As String

            Dim ldtb_GetByID As Database
            Dim lobjDataSet As DataSet

            ldtb_GetByID = New Database("p_obj_ItemInventoryShape_getbyid", Me.ConnectString, True)
            ldtb_GetByID.Add("@username", Me.UserName)

            ldtb_GetByID.Add("@ItemInventoryShapeID", ShapeID)
            lobjDataSet = ldtb_GetByID.Execute(Database.ResultType.DataSet, False, True)
            If lobjDataSet.Tables.Count > 0 AndAlso lobjDataSet.Tables(0).Rows.Count > 0 Then
                Return lobjDataSet.Tables(0).Rows(0).Item("Shape")
            Else
                Return Nothing
            End If


        End Function

        Public Function GetAlternateInventory(ByVal ItemID As Integer, ByVal Length As Double, ByVal Width As Double, ByVal IgnoreInventory As DataTable, Optional ByVal FacilityID As Integer = Nothing) As DataSet

            Dim ldtbProcSearch As Database
            Dim lobjDataSet As DataSet
            Dim lobjIgnoreDataSet As New DataSet
            lobjIgnoreDataSet.DataSetName = "Inventory"
            ' A DataTable can belong to only one DataSet. IgnoreInventory must not already be in
            ' one or Add throws, and after this call it stays attached to lobjIgnoreDataSet.
            lobjIgnoreDataSet.Tables.Add(IgnoreInventory)

            ' The ignore list is sent as XML. GetXml uses the DataSet name as its root element, so
            ' the root is "Inventory" and each row appears under IgnoreInventory's own table name.
            ldtbProcSearch = New Database("p_obj_iteminventory_SearchAlternateItem", Me.ConnectString, True)
            ldtbProcSearch.Add("@username", Me.UserName)
            If FacilityID <> Nothing Then ldtbProcSearch.Add("@FacilityID", FacilityID)
            ldtbProcSearch.Add("@ItemID", ItemID)
            ldtbProcSearch.Add("@Length", Length)
            ldtbProcSearch.Add("@Width", Width)
            ldtbProcSearch.Add("@IgnoreInventory", lobjIgnoreDataSet.GetXml)
            lobjDataSet = ldtbProcSearch.Execute(Database.ResultType.DataSet, False, True)
            lobjDataSet.DataSetName = "ItemSupplierObject"
            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Applies one pricing change to every inventory row listed in the DataSet's XML. The
        ''' change type, value and description are passed through unchanged, and the returned
        ''' DataSet is discarded.
        ''' </summary>
        Public Sub BatchUpdatePricing(ByVal InventoryIDs As System.Data.DataSet, ByVal changetype As Integer, _
                                 ByVal changeValue As Double, ByVal changeDescription As String)


            Dim ldtbProcUpdate As Database

            ldtbProcUpdate = New Database("p_obj_ItemInventory_updatePricing", Me.ConnectString, True)
            ldtbProcUpdate.Add("@username", Me.UserName)
            ldtbProcUpdate.Add("@XML", InventoryIDs.GetXml)
            ldtbProcUpdate.Add("@changetype", changetype)
            ldtbProcUpdate.Add("@changeValue", changeValue)
            ldtbProcUpdate.Add("@changeDescription", changeDescription)


            ldtbProcUpdate.Execute(Database.ResultType.DataSet, False, True)
        End Sub

        Public Sub BatchUpdateItemProperties(ByVal InventoryIDs As System.Data.DataSet, ByVal CEMark As String, ByVal CastReference As String, ByVal CountryOfOrigin As String)


            Dim ldtbProcUpdate As Database

            ldtbProcUpdate = New Database("p_obj_ItemInventory_BatchUpdate", Me.ConnectString, True)
            ldtbProcUpdate.Add("@username", Me.UserName)
            ldtbProcUpdate.Add("@XML", InventoryIDs.GetXml)
            If CEMark IsNot Nothing Then ldtbProcUpdate.Add("@CEMark", CEMark)
            If CastReference IsNot Nothing Then ldtbProcUpdate.Add("@CastReference", CastReference)
            If CountryOfOrigin <> String.Empty Then ldtbProcUpdate.Add("@CountryOfOrigin", CountryOfOrigin)


            ldtbProcUpdate.Execute(Database.ResultType.DataSet, False, True)
        End Sub

    End Class

End Namespace
