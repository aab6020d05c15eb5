' Binds the inherited base object to the estimate item listing fitting tables, with a process
' child table, and to the item listing fitting procedures. Its aliases match the names
' EstimateItemListing.GetItemFittings gives its two result tables. AddFittingGroup adds a fitting
' group to an item listing with a quantity and returns nothing.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class EstimateItemFitting
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "EstimateItemFitting"
        Me.TableAlias2 = "EstimateItemFitting_Meta"
        Me.TableAlias3 = "EstimateItemFittingProcess"
        Me.TableAlias4 = "EstimateItemFittingProcess_Meta"
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAlias7 = ""
        Me.TableAlias8 = ""
        Me.TableAlias9 = ""
        Me.TableAlias10 = ""
        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_estimate_itemlisting_fitting_insert"
        Me.StoredProcUpdate = "p_obj_estimate_itemlisting_fitting_update"
        Me.StoredProcDelete = "p_obj_estimate_itemlisting_fitting_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_estimate_itemlisting_fitting_getbyid"
        Me.StoredProcDeleteByID = "p_obj_estimate_itemlisting_fitting_deletebyid"
    End Sub

    Public Sub AddFittingGroup(ByVal tnItemListingID As Integer, ByVal tnFittingGroupID As Integer, ByVal tnQuantity As Integer)
        With New Support.Database("p_obj_estimate_fittinggroup_add", ConnectString)
            .Add("@username", UserName)
            .Add("@FittingGroupID", tnFittingGroupID)
            .Add("@ItemListingID", tnItemListingID)
            .Add("@Quantity", tnQuantity)
            ' Unlike EstimateAssemblyItemFitting.AddFittingGroup, the Scalar result is discarded,
            ' so the caller gets no Boolean back.
            .Execute(Support.Database.ResultType.Scalar)
        End With
    End Sub

End Class
End Namespace
