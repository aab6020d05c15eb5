' Gives estimate subsections their database access: the constructor binds the base object to the
' EstimateSubSection tables and procedures. Each other method wraps one stored procedure call that
' starts with the user name. AddSubsectionSet, MoveToSubsection and DeleteItemExtras ignore what
' the procedure returns, while CopySubsection returns an Integer from it. The three fetch methods
' rename their first two result tables to match the EstimateExtra and EstimateItemListing aliases.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Xml

Namespace Estimating
Public Class EstimateSubSection
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' TableAlias1 also forms the DataSetName "EstimateSubSectionObject" in the fetch methods
        ' below.
        Me.TableAlias1 = "EstimateSubSection"
        Me.TableAlias2 = "EstimateSubSection_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAlias7 = ""
        Me.TableAlias8 = ""
        Me.TableAlias9 = ""
        Me.TableAlias10 = ""
        Me.TableAliasSearch = ""

        Me.StoredProcInsert = "p_obj_estimate_subsection_insert"
        Me.StoredProcUpdate = "p_obj_estimate_subsection_update"
        Me.StoredProcDelete = "p_obj_estimate_subsection_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_estimate_subsection_getbyid"
        Me.StoredProcDeleteByID = "p_obj_estimate_subsection_deletebyid"
    End Sub

    Public Sub AddSubsectionSet(ByVal tnEstimateID As Integer, ByVal tnSubsectionSetID As Integer)
        With New Support.Database("p_obj_estimate_subsection_set", ConnectString)
            .Add("@username", UserName)
            .Add("@EstimateID", tnEstimateID)
            .Add("@SubsectionSetID", tnSubsectionSetID)
            ' The Scalar result is discarded, so the call has no return value to check.
            .Execute(Support.Database.ResultType.Scalar)
        End With
    End Sub

    Public Function CopySubsection(ByVal tnEstimateID As Integer, ByVal tnSourceSubsectionID As Integer, ByVal tcTargetSubsectionName As String, ByVal tnQuantity As Double, ByVal tcDescription As String, ByVal tnUnitID As Integer, ByVal tnMergeSubsection As Byte) As Integer
        With New Support.Database("p_obj_estimate_subsection_copy", ConnectString)
            .Add("@username", UserName)
            .Add("@EstimateID", tnEstimateID)
            .Add("@SourceSubsectionID", tnSourceSubsectionID)
            .Add("@TargetSubsectionName", tcTargetSubsectionName)
            .Add("@Quantity", tnQuantity)
            .Add("@Description", tcDescription)
            ' A unit ID of 0 leaves @UnitID off the call entirely, so the procedure receives no
            ' unit; any other value, such as 5, is sent.
            If tnUnitID <> 0 Then .Add("@UnitID", tnUnitID)
            ' The merge flag is a Byte, so values run from 0 to 255 rather than True or False.
            .Add("@MergeSubsection", tnMergeSubsection)
            ' Returns the procedure's scalar result converted to Integer; a value that cannot
            ' convert throws InvalidCastException.
            Return CType(.Execute(Support.Database.ResultType.Scalar), Integer)
        End With
    End Function

    Public Overridable Function GetExtras(ByVal tintEntityID As Integer) As DataSet

        ' Returns Nothing only when the get-by-ID procedure name has been cleared; the constructor
        ' sets it.
        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_subsection_get_extras", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Same table names as EstimateItemListing.GetExtras, so both DataSets carry
            ' EstimateExtra and EstimateExtra_Meta tables; at least two result sets are required.
            dsTemp.Tables(0).TableName = "EstimateExtra"
            dsTemp.Tables(1).TableName = "EstimateExtra_Meta"

            Return dsTemp
        End With

    End Function

    Public Overridable Function GetItemListing(ByVal tintEntityID As Integer) As DataSet

        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_subsection_get_itemlisting", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            ' Matches EstimateItemListing's TableAlias1 and TableAlias2 so the rows line up with
            ' that object.
            dsTemp.Tables(0).TableName = "ItemListing"
            dsTemp.Tables(1).TableName = "ItemListing_Meta"

            Return dsTemp
        End With

    End Function

    ''' <summary>
    ''' Same shape as GetItemListing but calls the lite procedure; the result tables get identical
    ''' names.
    ''' </summary>
    Public Overridable Function GetItemListing_Lite(ByVal tintEntityID As Integer) As DataSet

        If (Me.StoredProcGetByID = "") Then Return Nothing

        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_estimate_subsection_get_itemlisting_Lite", ConnectString, True)

        With dbWork

            .Add("@username", UserName)
            .Add("@id", tintEntityID)

            'Execute the stored procedure and return a recordset.
            Dim dsTemp As DataSet
            dsTemp = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            dsTemp.DataSetName = Me.TableAlias1 & "Object"
            dsTemp.Tables(0).TableName = "ItemListing"
            dsTemp.Tables(1).TableName = "ItemListing_Meta"

            Return dsTemp
        End With

    End Function

    Public Sub MoveToSubsection(ByVal pintEstimateSubsectionID As Integer, ByVal pstrXML As String)
        Dim dbWork As New Support.Database("p_obj_estimate_itemlisting_move_to_subsection", ConnectString)
        With dbWork
            .Add("@username", UserName)
            .Add("@EstimateSubsectionID", pintEstimateSubsectionID)
            ' The XML string is passed as given, with no conversion from a DataSet, so the caller
            ' must build it.
            .Add("@XML", pstrXML)
            .Execute(Support.Database.ResultType.Scalar)
        End With
    End Sub

    Public Sub DeleteItemExtras(ByVal EstimateSubsectionID As Integer, ByVal ExtraName As String)
        Dim dbWork As New Support.Database("p_obj_estimate_subsection_delete_item_extras", Me.ConnectString)
        With dbWork
            .Add("@username", Me.UserName)
            .Add("@EstimateSubsectionID", EstimateSubsectionID)
            ' Extras are selected by subsection ID and extra name; the Scalar result is discarded.
            .Add("@ExtraName", ExtraName)

            .Execute(Support.Database.ResultType.Scalar)
        End With

    End Sub

End Class
End Namespace
