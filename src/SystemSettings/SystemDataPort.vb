' Sets up a business object whose only non-empty procedure name is a search. The constructor
' assigns the SystemDataPort table and search aliases and sets the insert, update, delete,
' get-by-ID and import names to empty strings.
Option Explicit On
Imports VelveTra.Base
Imports VelveTra.Support


Namespace SystemSettings
Public Class SystemDataPort
    Inherits BaseBusinessObject
    '-------------------------------------------------------------------------------------------------------
    '
    ' Purpose: System Data port manages import/export of all system data. 
    '
    '-----------------------------------------------------------------------------------------------------

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemDataPort"
        TableAlias2 = ""
        TableAlias3 = ""

        ' -- Search Alias 
        TableAliasSearch = "SystemDataPort"

        ' -- Stored Procedures
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        ' Search is the one operation given a procedure here, and it is paired with the
        ' SystemDataPort search alias.
        StoredProcSearch = "p_obj_systemdataport_search"
        StoredProcGetByID = ""
        StoredProcImport = ""

    End Sub
End Class
End Namespace
