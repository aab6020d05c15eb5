' Configures a report business object with system and user report aliases and their meta tables, a
' search alias of Report, and a get-by-ID procedure as its only non-empty procedure name.
Option Explicit On
Imports VelveTra.Base
Imports System.Data.SqlClient
Imports VelveTra.Support


Namespace SystemSettings
Public Class SystemReport
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemReport"
        TableAlias2 = "SystemReport_Meta"
        TableAlias3 = "UserReport"
        TableAlias4 = "UserReport_Meta"

        ' -- Search Alias 
        TableAliasSearch = "Report"

        ' -- Stored Procedures
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_SystemReports_getbyid"

    End Sub

End Class
End Namespace
