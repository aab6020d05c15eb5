' Reads module-level data for the current user. The constructor sets the SystemModule alias and a
' get-by-ID procedure. Each of the two methods calls a fixed stored procedure with the user name,
' names the returned DataSet Root, and gives fixed names to the result tables by position so
' callers can address them by name.
Option Explicit On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class SystemModule
    Inherits BaseBusinessObject
    '-------------------------------------------------------------------------------------------------------
    '
    ' Purpose:System Module manages software modules e.g Payroll, Financial,Systems Settings etc
    '
    '-----------------------------------------------------------------------------------------------------

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemModule"
        TableAlias2 = ""

        ' -- Search Alias 
        TableAliasSearch = ""

        ' -- Stored Procedures
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_systemmodule_getbyid"

    End Sub

    ''' <summary>
    ''' The access type is passed through unchanged. If the procedure returns no tables, the DataSet
    ''' comes back empty but still named Root.
    ''' </summary>
    Public Function GetModuleObjects(ByVal tstrAccessType As String) As DataSet

        Dim tobjDatabase As Database
        Dim tdstResults As DataSet

        tobjDatabase = New Database("p_obj_systemmodule_get_module_objects", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@access_type", tstrAccessType)
        tdstResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        tdstResults.DataSetName = "Root"
        If tdstResults.Tables.Count <> 0 Then

            tdstResults.Tables(0).TableName = "SystemObjects"
        End If

        Return tdstResults

    End Function
    Public Function GetNavigationFormDetails(ByVal intSystemModule As Integer) As DataSet

        Dim tobjDatabase As Database
        Dim tdstResults As DataSet

        tobjDatabase = New Database("p_obj_systemmodule_get_navigatation_form_details", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@id", intSystemModule)
        tdstResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        tdstResults.DataSetName = "Root"
        ' Once any table is returned, indexes 1 and 2 are read as well, so the procedure must
        ' return at least three tables. For example, four tables become SystemObjects,
        ' ReportGroups, Reports and Videos, and a fifth keeps its original name.
        If tdstResults.Tables.Count <> 0 Then

            tdstResults.Tables(0).TableName = "SystemObjects"
            tdstResults.Tables(1).TableName = "ReportGroups"
            tdstResults.Tables(2).TableName = "Reports"
            If tdstResults.Tables.Count >= 4 Then
                tdstResults.Tables(3).TableName = "Videos"
            End If

        End If

        Return tdstResults

    End Function
End Class
End Namespace
