' Binds the inherited base object to the assembly item fitting tables, including a process child
' table, and to its stored procedures, then adds two direct calls. AddFittingGroup inserts a
' fitting group against an assembly item and reports the outcome as a Boolean. SaveAsNew sends a
' whole DataSet as XML and returns an Integer. The first two aliases match the names
' EstimateAssemblyItem.GetFittings gives its results.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class EstimateAssemblyItemFitting
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "EstimateAssemblyItemFitting"
        Me.TableAlias2 = "EstimateAssemblyItemFitting_Meta"
        Me.TableAlias3 = "EstimateAssemblyItemFittingProcess"
        Me.TableAlias4 = "EstimateAssemblyItemFittingProcess_Meta"
        Me.TableAliasSearch = "EstimateAssemblyItemFitting"

        Me.StoredProcInsert = "p_obj_EstimateAssemblyItemFitting_insert"
        Me.StoredProcUpdate = "p_obj_EstimateAssemblyItemFitting_update"
        Me.StoredProcDelete = "p_obj_EstimateAssemblyItemFitting_delete"
        Me.StoredProcSearch = "p_obj_EstimateAssemblyItemFitting_search"
        Me.StoredProcGetByID = "p_obj_EstimateAssemblyItemFitting_getbyid"
        Me.StoredProcImport = "p_obj_EstimateAssemblyItemFitting_import"
        Me.StoredProcExport = "p_obj_EstimateAssemblyItemFitting_export"
        Me.StoredProcDeleteByID = "p_obj_EstimateAssemblyItemFitting_deletebyid"
    End Sub

    Public Function AddFittingGroup(ByVal pintEstimateAssemblyItemID As Integer, ByVal pintFittingGroupID As Integer, ByVal pintQuantity As Integer) As Boolean
        Dim dbWork As New Support.Database("p_obj_estimateassemblyitemfittinggroup_insert", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@EstimateAssemblyItemID", pintEstimateAssemblyItemID)
            .Add("@FittingGroupID", pintFittingGroupID)
            .Add("@Quantity", pintQuantity)

            Dim intRetVal As Integer
            intRetVal = CType(.Execute(Support.Database.ResultType.Scalar), Integer)
            ' Convert.ToBoolean turns 0 into False and any other value into True, so a result of 1
            ' or -1 both give True.
            Return Convert.ToBoolean(intRetVal)
        End With
    End Function

    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
        Dim dbWork As New Support.Database("p_obj_estimateassemblyitemfitting_save_as_new", ConnectString)
        With dbWork
            .Add("@username", Me.UserName)
            ' Same XML hand-off as EstimateAssemblyItem.SaveAsNew, but sent to the fitting save
            ' procedure.
            .Add("@XML", pobjDataSet.GetXml)

            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)
        End With
    End Function
End Class
End Namespace
