' Binds the inherited base object to the EstimateExtra tables and procedures, leaving the spare
' aliases and the search procedure empty. It adds three calls that work on groups of extras.
' AddExtraGroup and SubSectionCopyExtra run procedures for their side effects and ignore what
' comes back. GetItemExtraRates sends a DataSet as XML and returns the rates with the first table
' renamed.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
Public Class EstimateExtra
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "EstimateExtra"
        Me.TableAlias2 = "EstimateExtra_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAlias7 = ""
        Me.TableAlias8 = ""
        Me.TableAlias9 = ""
        Me.TableAlias10 = ""
        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_estimate_extra_insert"
        Me.StoredProcUpdate = "p_obj_estimate_extra_update"
        Me.StoredProcDelete = "p_obj_estimate_extra_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_estimate_extra_getbyid"
        Me.StoredProcDeleteByID = "p_obj_estimate_extra_deletebyid"
    End Sub

    Public Sub AddExtraGroup(ByVal tnEstimateID As Integer, ByVal tnExtraGroupID As Integer, ByVal tnEstimateSubSectionID As Integer, ByVal tnItemListingID As Integer, ByVal tlFinalExtra As Boolean)
        With New Support.Database("p_obj_estimate_extragroup_add", ConnectString)
            .Add("@username", UserName)
            .Add("@ExtraGroupID", tnExtraGroupID)
            .Add("@EstimateID", tnEstimateID)
            .Add("@EstimateSubSectionID", tnEstimateSubSectionID)
            .Add("@ItemListingID", tnItemListingID)
            ' The flag goes to the procedure as a Boolean; the Scalar result is discarded, so the
            ' caller has no return value to check.
            .Add("@FinalExtra", tlFinalExtra)
            .Execute(Support.Database.ResultType.Scalar)
        End With
    End Sub

    Public Sub SubSectionCopyExtra(ByVal tnEstimateID As Integer, ByVal tnSourceSubsectionID As Integer, ByVal tnTargetSubsectionID As Integer)
        With New Support.Database("p_obj_estimate_subsection_copy_extras", ConnectString)
            .Add("@username", UserName)
            .Add("@EstimateID", tnEstimateID)
            .Add("@SourceSubsectionID", tnSourceSubsectionID)
            .Add("@TargetSubsectionID", tnTargetSubsectionID)
            ' Both subsection IDs are passed together with the estimate ID, and the result is
            ' discarded.
            .Execute(Support.Database.ResultType.Scalar)
        End With
    End Sub

    Public Function GetItemExtraRates(ByVal ItemExtraRates As DataSet) As DataSet
        With New Support.Database("p_obj_estimate_extra_get_item_rates", ConnectString)
            .Add("@username", UserName)
            .Add("@xml", ItemExtraRates.GetXml)
            Dim dsData As DataSet = DirectCast(.Execute(Support.Database.ResultType.DataSet), DataSet)
            ' Only the first result table is renamed; any further tables keep the names Execute
            ' gave them.
            dsData.Tables(0).TableName = "ItemExtraRate"
            Return dsData
        End With
    End Function
End Class
End Namespace
