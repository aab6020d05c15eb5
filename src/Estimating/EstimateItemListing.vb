' Gives estimate item listings their database access: the constructor binds the base object to the
' ItemListing tables and the item listing procedures. Each other method wraps one stored procedure
' call that starts with the user name. Fetch methods rename the returned tables so the DataSets
' line up with other objects' aliases, such as EstimateExtra and EstimateItemFitting. The lookups
' return Nothing unless exactly one table or one row comes back. InsertExtras reshapes the
' caller's DataSets before sending them as XML, so the objects passed in lose columns and a table.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Xml

Namespace Estimating
Public Class EstimateItemListing
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' TableAlias1 also forms the DataSetName "ItemListingObject" in the fetch methods below.
        Me.TableAlias1 = "ItemListing"
        Me.TableAlias2 = "ItemListing_Meta"
        Me.TableAlias3 = "EstimateItemUsageProcess"
        Me.TableAlias4 = "EstimateItemUsageProcess_Meta"
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAlias7 = ""
        Me.TableAlias8 = ""
        Me.TableAlias9 = ""
        Me.TableAlias10 = ""
        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_estimate_itemlisting_insert"
        Me.StoredProcUpdate = "p_obj_estimate_itemlisting_update"
        Me.StoredProcDelete = "p_obj_estimate_itemlisting_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_estimate_itemlisting_getbyid"
        Me.StoredProcDeleteByID = "p_obj_estimate_itemlisting_deletebyid"
    End Sub

    Public Overridable Function GetExtras(ByVal tintEntityID As Integer) As DataSet

        ' Returns Nothing only when the get-by-ID procedure name has been cleared; the procedure
        ' actually called here is the extras one.
        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_get_extras", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Named to match EstimateExtra's TableAlias1 and TableAlias2; the procedure must
            ' return at least two result sets or Tables(1) throws.
            dsTemp.Tables(0).TableName = "EstimateExtra"
            dsTemp.Tables(1).TableName = "EstimateExtra_Meta"

            Return dsTemp
        End With

    End Function

    Public Overridable Function GetItemFittings(ByVal tintEntityID As Integer) As DataSet

        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_get_fittings", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Named to match EstimateItemFitting's TableAlias1 and TableAlias2.
            dsTemp.Tables(0).TableName = "EstimateItemFitting"
            dsTemp.Tables(1).TableName = "EstimateItemFitting_Meta"

            Return dsTemp
        End With
    End Function

    ''' <summary>
    ''' Same procedure and one-table rule as EstimateAssemblyItem.GetItemUsages; FacilityID is 1
    ''' when omitted.
    ''' </summary>
    Public Function ItemGetItemUsages(ByVal tnItemID As Integer, Optional ByVal FacilityID As Integer = 1) As DataTable
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getitemusages", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemID", tnItemID)
            .Add("@FacilityID", FacilityID)


            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' A result with zero or two tables yields Nothing, not the first table.
            If dsData.Tables.Count = 1 Then
                Return dsData.Tables(0)
            End If
        End With

        Return Nothing
    End Function

    ''' <summary>
    ''' Same procedure and one-table rule as EstimateAssemblyItem.GetItemUsageProcesses.
    ''' </summary>
    Public Function GetItemUsageProcesses(ByVal tnItemUsageID As Integer, ByVal tnItemID As Integer, ByVal tnLength As Double, ByVal tnWidth As Double) As DataTable
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getusageprocesses", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemUsageID", tnItemUsageID)
            .Add("@ItemID", tnItemID)
            .Add("@Length", tnLength)
            .Add("@Width", tnWidth)

            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            If dsData.Tables.Count = 1 Then
                Return dsData.Tables(0)
            End If
        End With

        Return Nothing

    End Function

    Public Function ItemGetEstimateSupplier(ByVal tnItemID As Integer, ByVal tnEstimateSupplier As Byte, Optional ByVal FacilityID As Integer = 1) As DataRow
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getsupplier", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemID", tnItemID)
            ' The supplier selector is sent as a Byte, so only values 0 to 255 can be passed.
            .Add("@EstimateSupplier", tnEstimateSupplier)
            .Add("@FacilityID", FacilityID)

            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' Only a single-row result counts: zero rows or two matching suppliers both return
            ' Nothing. Tables(0) is read without a table count check, so the procedure must return
            ' at least one result set.
            If dsData.Tables(0).Rows.Count = 1 Then
                Return dsData.Tables(0).Rows(0)
            End If
        End With

        Return Nothing
    End Function

    Public Function GetFittingProperties(ByVal tnItemUsageID As Integer, ByVal tnLength As Double) As DataRow
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getusagefittingpercentages", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemUsageID", tnItemUsageID)
            .Add("@Length", tnLength)

            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' Returns the row only when exactly one comes back; for example, two rows for the
            ' usage and length give Nothing.
            If dsData.Tables(0).Rows.Count = 1 Then
                Return dsData.Tables(0).Rows(0)
            End If
        End With

        Return Nothing
    End Function

    Public Overridable Function GetItemListingByID_Lite(ByVal tintEntityID As Integer) As DataSet

        ' Same guard as GetExtras.
        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getbyid_lite", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Uses the same table names as EstimateSubSection.GetItemListing and
            ' GetItemListing_Lite, so results from either source share table names.
            dsTemp.Tables(0).TableName = "ItemListing"
            dsTemp.Tables(1).TableName = "ItemListing_Meta"

            Return dsTemp
        End With

    End Function

    Public Function SaveAsNew(ByVal tobjDataSet As DataSet) As Integer
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_saveasnew", ConnectString)
        With dbWork
            .Add("@UserName", Me.UserName)
            ' Sends every table of the DataSet as one XML string; the Integer comes from the
            ' procedure's scalar result.
            .Add("@XML", tobjDataSet.GetXml)

            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)
        End With
    End Function

    Public Function AddAssembly(ByVal EstimateSubsectionID As Integer, ByVal EstimateAssemblyID As Integer, ByVal Name As String, ByVal Description As String, ByVal Quantity As Integer) As Integer
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_assembly_add", ConnectString)
        With dbWork
            .Add("@UserName", Me.UserName)
            .Add("@EstimateSubsectionID", EstimateSubsectionID)
            .Add("@EstimateAssemblyID", EstimateAssemblyID)
            .Add("@Name", Name)
            .Add("@Description", Description)
            .Add("@Quantity", Quantity)
            ' Name, description and quantity are passed as given; the scalar result is converted
            ' to Integer with CType.
            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)
        End With
    End Function


    Public Function GetAssembly(ByVal ItemListingID As Integer) As DataSet
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_assembly_get", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemListingID", ItemListingID)

            Dim dsTemp As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Only the first result set is renamed, so the procedure needs to return at least one.
            dsTemp.Tables(0).TableName = "Assembly"
            Return dsTemp
        End With
    End Function

    ''' <summary>
    ''' The assembly is identified by a GUID passed as a string, not by a numeric ID.
    ''' </summary>
    Public Function UpdateAssembly(ByVal AssemblyGUID As String, ByVal AssemblyName As String, ByVal AssemblyDescription As String, ByVal AssemblyQuantity As Integer) As Integer
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_assembly_update", ConnectString)
        With dbWork
            .Add("@UserName", Me.UserName)
            .Add("@AssemblyGUID", AssemblyGUID)
            .Add("@AssemblyName", AssemblyName)
            .Add("@AssemblyDescription", AssemblyDescription)
            .Add("@AssemblyQuantity", AssemblyQuantity)
            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)

        End With
    End Function

    Public Sub InsertExtras(ByVal ItemListingDataset As DataSet, ByVal NewItemExtra As DataSet)

        ' Remove all columns except ItemListingID and ItemID
        For i As Integer = ItemListingDataset.Tables(0).Columns.Count - 1 To 0 Step -1
            ' The loop runs from the last column down so that RemoveAt does not shift columns
            ' still to be checked. For columns ItemListingID, Name, ItemID and Cost, it removes
            ' Cost at index 3 and Name at index 1, leaving ItemListingID and ItemID. This changes
            ' the caller's table in place.
            If ItemListingDataset.Tables(0).Columns(i).ColumnName <> "ItemListingID" And ItemListingDataset.Tables(0).Columns(i).ColumnName <> "ItemID" Then
                ItemListingDataset.Tables(0).Columns.RemoveAt(i)
            End If
        Next

        ' Drops the meta table from the caller's DataSet so its rows stay out of the XML; Remove
        ' throws ArgumentException if the DataSet has no table of that name.
        NewItemExtra.Tables.Remove("EstimateExtra_meta")

        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_insert_extras", Me.ConnectString)
        With dbWork
            .Add("@username", Me.UserName)
            .Add("@xml", ItemListingDataset.GetXml)
            ' Two XML strings go over: the trimmed item listings and the new extra rows.
            .Add("@NewItemExtra", NewItemExtra.GetXml)
            .Execute(Support.Database.ResultType.Scalar)
        End With

    End Sub

    Public Sub DeleteExtras(ByVal ItemListingDataset As DataSet)

        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_delete_extras", Me.ConnectString)
        With dbWork
            .Add("@username", Me.UserName)
            ' Unlike InsertExtras, the DataSet is sent whole, with every column and table it
            ' holds.
            .Add("@xml", ItemListingDataset.GetXml)

            .Execute(Support.Database.ResultType.Scalar)
        End With

    End Sub

End Class
End Namespace
