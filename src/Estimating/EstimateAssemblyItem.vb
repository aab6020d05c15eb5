' Gives estimate assembly items their database access: the constructor binds the inherited base
' object to four table aliases and to insert, update, delete, search, get, import, export and
' delete-by-ID procedures. The other methods each build a Support.Database call, add the user name
' first, and return either a reshaped result or a scalar. The usage lookups return Nothing unless
' exactly one result table comes back. GetExtras and GetFittings rename two result tables so the
' DataSet matches the child objects' aliases.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class EstimateAssemblyItem
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' TableAlias1 also forms the DataSetName in GetExtras and GetFittings, giving
        ' "EstimateAssemblyItemObject".
        Me.TableAlias1 = "EstimateAssemblyItem"
        Me.TableAlias2 = "EstimateAssemblyItem_Meta"
        Me.TableAlias3 = "EstimateAssemblyItemUsageProcess"
        Me.TableAlias4 = "EstimateAssemblyItemUsageProcess_Meta"
        Me.TableAliasSearch = "EstimateAssemblyItem"

        Me.StoredProcInsert = "p_obj_EstimateAssemblyItem_insert"
        Me.StoredProcUpdate = "p_obj_EstimateAssemblyItem_update"
        Me.StoredProcDelete = "p_obj_EstimateAssemblyItem_delete"
        Me.StoredProcSearch = "p_obj_EstimateAssemblyItem_search"
        Me.StoredProcGetByID = "p_obj_EstimateAssemblyItem_getbyid"
        Me.StoredProcImport = "p_obj_EstimateAssemblyItem_import"
        Me.StoredProcExport = "p_obj_EstimateAssemblyItem_export"
        Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItem_deletebyid"
    End Sub

    Public Function GetItemUsages(ByVal pintItemID As Integer, Optional ByVal FacilityID As Integer = 1) As DataTable
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getitemusages", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemID", pintItemID)
            .Add("@FacilityID", FacilityID)

            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' Exactly one result table is required; if the procedure returns none, or two such as
            ' a data table plus a meta table, the caller gets Nothing rather than the first table.
            If dsData.Tables.Count = 1 Then
                Return dsData.Tables(0)
            End If
        End With

        Return Nothing
    End Function

    Public Function GetItemUsageProcesses(ByVal pintItemUsageID As Integer, ByVal pintItemID As Integer, ByVal pdblLength As Double, ByVal pdblWidth As Double) As DataTable
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_getusageprocesses", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@ItemUsageID", pintItemUsageID)
            .Add("@ItemID", pintItemID)
            .Add("@Length", pdblLength)
            .Add("@Width", pdblWidth)

            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' Same one-table rule as GetItemUsages; length and width are passed through unchanged
            ' as Double.
            If dsData.Tables.Count = 1 Then
                Return dsData.Tables(0)
            End If
        End With

        Return Nothing

    End Function

    Public Overridable Function GetExtras(ByVal pintEstimateAssemblyItemID As Integer) As DataSet
        ' The guard tests the get-by-ID procedure name, not the extras procedure called here; the
        ' constructor sets it, so Nothing comes back only if a caller or subclass has cleared it.
        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimateassemblyitem_get_extras", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@id", pintEstimateAssemblyItemID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' The procedure must return at least two result sets; they are renamed to match
            ' EstimateAssemblyItemExtra's TableAlias1 and TableAlias2.
            dsTemp.Tables(0).TableName = "EstimateAssemblyItemExtra"
            dsTemp.Tables(1).TableName = "EstimateAssemblyItemExtra_Meta"

            Return dsTemp
        End With
    End Function

    Public Overridable Function GetFittings(ByVal pintEstimateAssemblyItemID As Integer) As DataSet
        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimateassemblyitem_get_fittings", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@id", pintEstimateAssemblyItemID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Renamed to match EstimateAssemblyItemFitting's TableAlias1 and TableAlias2; fewer
            ' than two result sets makes Tables(1) throw.
            dsTemp.Tables(0).TableName = "EstimateAssemblyItemFitting"
            dsTemp.Tables(1).TableName = "EstimateAssemblyItemFitting_Meta"

            Return dsTemp
        End With
    End Function

    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
        Dim dbWork As New Support.Database("p_obj_estimateassemblyitem_save_as_new", ConnectString)
        With dbWork
            .Add("@username", Me.UserName)
            ' The whole DataSet goes over as one XML string from GetXml, so all of its tables are
            ' sent together.
            .Add("@XML", pobjDataSet.GetXml)

            ' The scalar result is converted with CType; a value that cannot become an Integer
            ' throws InvalidCastException.
            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)
        End With
    End Function
End Class
End Namespace
