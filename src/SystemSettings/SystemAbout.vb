' Supplies system information for an about box. The constructor sets only the SystemInfo alias and
' blanks the other names, and GetInfo runs its own fixed procedure with no parameters and returns
' the resulting DataSet.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class SystemAbout
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemInfo"
        TableAlias2 = ""

        ' -- Search Alias 
        TableAliasSearch = ""

        ' -- Stored Procedures
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = ""

    End Sub
    Public Function GetInfo() As DataSet
        ' Purpose:  Gets System information for the about box
        Dim tobjDatabase As Database
        Dim tdtsResults As DataSet


        ' No @username parameter is added, so the procedure is called with no arguments at all.
        tobjDatabase = New Database("p_obj_system_About", ConnectString, True)

        tdtsResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)


        Return tdtsResults
    End Function

End Class
End Namespace
