' Configures a business object for notes attached to system objects. It sets the table, meta and
' search aliases and names procedures only for update and get-by-ID, while insert, delete and
' search are set to empty strings.
Option Explicit On
Imports VelveTra.Base
Imports System.Data.SqlClient
Imports VelveTra.Support


Namespace SystemSettings
Public Class SystemObjectNote
    Inherits BaseBusinessObject

    '-------------------------------------------------------------------------------------------------------
    '
    ' Purpose: System Object Notes 
    '
    '-----------------------------------------------------------------------------------------------------

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemObjectNote"
        ' The meta alias follows the same name-plus-_Meta pattern as the other objects in this
        ' namespace.
        TableAlias2 = "SystemObjectNote_Meta"

        ' -- Search Alias 
        TableAliasSearch = "SystemObjectNote"

        ' -- Stored Procedures
        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_systemobjectnote_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_systemobjectnote_getbyid"
    End Sub
End Class
End Namespace
