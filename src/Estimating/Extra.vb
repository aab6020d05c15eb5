Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Estimating
''' <summary>
''' Extra records, plus lookups for extra types and calculation types.
''' </summary>
Public Class Extra
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "Extra"
        Me.TableAlias2 = "Extra_Meta"
        Me.TableAliasSearch = "Extra"

        Me.StoredProcInsert = "p_obj_Extra_insert"
        Me.StoredProcUpdate = "p_obj_Extra_update"
        Me.StoredProcDelete = "p_obj_Extra_delete"
        Me.StoredProcSearch = "p_obj_Extra_search"
        Me.StoredProcGetByID = "p_obj_Extra_getbyid"
        Me.StoredProcImport = "p_obj_Extra_import"
        Me.StoredProcExport = "p_obj_Extra_export"
        Me.StoredProcDeleteByID = "p_obj_extra_deletebyid"
    End Sub

    Public Function GetExtraTypesEx() As DataSet
        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_extra_getextratypes_search", ConnectString)

        With dbWork

            .Add("@username", UserName)

            'Execute the stored procedure an return a recordset.
            Dim dsTemp As DataSet = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            ' The count converts to Boolean, so any nonzero count is True. The rename is skipped
            ' only when no table came back.
            If dsTemp.Tables.Count() Then
                dsTemp.Tables(0).TableName = "ExtraTypes"
            End If

            'Return the recordset.
            Return dsTemp
        End With
    End Function

    Public Function GetCalculationTypesEx() As DataSet
        'Create a new Database instance using the stored procedure.
        Dim dbWork As New Support.Database("p_obj_extra_getcalculationtypes_search", ConnectString)

        With dbWork

            .Add("@username", UserName)

            'Execute the stored procedure an return a recordset.
            Dim dsTemp As DataSet = CType(.Execute(Support.Database.ResultType.DataSet), DataSet)

            If dsTemp.Tables.Count() Then
                ' Same check as GetExtraTypesEx. Only the first table is renamed, and any others
                ' keep their default names.
                dsTemp.Tables(0).TableName = "CALCULATIONTYPE"
            End If

            'Return the recordset.
            Return dsTemp
        End With
    End Function

End Class
End Namespace
