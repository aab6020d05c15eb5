' Configures a project business object by calling the base constructor with the user name and
' connection string, then setting the project table aliases and stored procedure names.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support


Namespace SystemSettings
Public Class Project
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)


        TableAlias1 = "Project"
        TableAlias2 = "Project_Meta"

        ' -- Search Alias 
        TableAliasSearch = "Project"
        ' -- Stored Procedures
        StoredProcInsert = "p_obj_Project_insert"
        StoredProcUpdate = "p_obj_Project_update"
        StoredProcDelete = "p_obj_Project_delete"
        StoredProcSearch = "p_obj_Project_search"
        StoredProcGetByID = "p_obj_Project_getbyid"
        ' Project also names a delete-by-ID procedure next to the ordinary delete procedure.
        StoredProcDeleteByID = "p_obj_Project_deletebyid"
    End Sub

End Class
End Namespace
