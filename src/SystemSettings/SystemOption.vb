' Reads and writes system option values. GetAll returns the full option set, SetValue changes one
' option's value by ID, and the version and currency helpers each run a stored procedure and pick
' a single value out of its first table. GetDBVersion and GetClientSupportedVersions re-fetch all
' options on every call and filter them in memory. GetSpecificOption alone swallows errors and
' returns Nothing.
Option Explicit On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class SystemOption
    Inherits BaseBusinessObject
    '-------------------------------------------------------------------------------------------------------
    '
    ' Purpose: System Option manages token values used by the system 
    '
    '-----------------------------------------------------------------------------------------------------

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemOption"
        TableAlias2 = "SystemOption_Meta"

        ' -- Search Alias 
        TableAliasSearch = "SystemOption"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_SystemOption_insert"
        StoredProcUpdate = "p_obj_SystemOption_update"
        StoredProcDelete = "p_obj_SystemOption_delete"
        StoredProcSearch = "p_obj_SystemOption_search"
        StoredProcGetByID = "p_obj_SystemOption_getbyid"
    End Sub

    Public Function GetAll() As DataSet

        Dim tobjDatabase As Database
        Dim tdstResults As DataSet

        tobjDatabase = New Database("p_obj_systemoption_getall", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tdstResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' The DataSet is named SystemOptionObject and its tables are renamed by the inherited
        ' RenameDataTables. The version helpers below skip this step and read table 0 by index.
        tdstResults.DataSetName = TableAlias1 & "Object"
        RenameDataTables(tdstResults)
        Return tdstResults

    End Function
    Public Sub SetValue(ByVal tnSystemOptionID As Integer, ByVal tcNewValue As String)

        Dim tobjDatabase As Database

        tobjDatabase = New Database("p_obj_systemoption_set_value", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@id", tnSystemOptionID)
        tobjDatabase.Add("@value", tcNewValue)
        ' The scalar that the procedure returns is discarded.
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub
    Public Function GetDBVersion() As String

        Dim tobjDatabase As Database
        Dim tdstOptions As DataSet

        tobjDatabase = New Database("p_obj_systemoption_getall", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tdstOptions = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        Dim tdtvOption As DataView
        tdtvOption = New DataView(tdstOptions.Tables(0))
        ' Picks the first row with SystemOptionID 0, in table order since the view has no sort.
        ' With no such row the method returns the string "0". A row whose Value is DBNull makes
        ' CStr throw InvalidCastException.
        tdtvOption.RowFilter = "SystemOptionID = 0"
        If tdtvOption.Count > 0 Then
            Return CStr(tdtvOption.Item(0).Item("Value"))
        Else
            Return "0"
        End If


    End Function
    Public Function GetClientSupportedVersions() As String

        Dim tobjDatabase As Database
        Dim tdstOptions As DataSet


        tobjDatabase = New Database("p_obj_systemoption_getall", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tdstOptions = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        Dim tdtvOption As DataView
        tdtvOption = New DataView(tdstOptions.Tables(0))
        ' Uses the same lookup as GetDBVersion but for SystemOptionID 95. If the rows hold IDs 0,
        ' 12 and 95, the view keeps only the 95 row and its Value is returned.
        tdtvOption.RowFilter = "SystemOptionID = 95"
        If tdtvOption.Count > 0 Then
            Return CStr(tdtvOption.Item(0).Item("Value"))
        Else
            Return "0"
        End If

    End Function
    Public Function GetSystemCurrencyCode() As String
        Dim tobjDatabase As Database
        Dim tdstOptions As DataSet

        tobjDatabase = New Database("p_obj_systemoption_getcurrency", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tdstOptions = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Returns the second column (index 1) of the first row as a string, or an empty string
        ' when the first table has no rows. The procedure must return at least one table.
        If tdstOptions.Tables(0).Rows.Count > 0 Then
            Return CStr(tdstOptions.Tables(0).Rows(0).Item(1))
        Else : Return ""
        End If

    End Function
    Public Function GetSpecificOption(ByVal pOptionID As Integer) As DataSet

        Dim tobjDatabase As Database
        Dim tdstOption As DataSet

        Try

            tobjDatabase = New Database("p_obj_systemoption_getoptionbyid", ConnectString, True)
            tobjDatabase.Add("@UserName", UserName)
            tobjDatabase.Add("@id", pOptionID)
            tdstOption = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Return tdstOption
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class
End Namespace
