' Maps lookups and their values onto the inherited business-object operations. Three extra reads
' each call one stored procedure with the current user name and return its result.
imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

Public Class Lookup
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "Lookup"
        TableAlias2 = "Lookup_Meta"

        TableAlias3 = "LookupValue"
        TableAlias4 = "LookupValue_Meta"

        TableAliasSearch = "Lookup"

        StoredProcInsert = "p_obj_Lookup_insert"
        StoredProcUpdate = "p_obj_Lookup_update"
        StoredProcDelete = "p_obj_Lookup_delete"
        StoredProcSearch = "p_obj_Lookup_search"
        StoredProcGetByID = "p_obj_Lookup_GetByID"
        StoredProcImport = "p_obj_lookup_import"
        StoredProcExport = "p_obj_lookup_export"
    End Sub

    Public Function GetExtendedLookup(ByVal tstrLookupName As String, Optional ByVal pintDependantID As Integer = 0) As DataSet

        Dim objDB As Database
        Dim ds As DataSet

        objDB = New Database("p_obj_lookup_get_extended", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@lookup_name", tstrLookupName)
        objDB.Add("@p1", pintDependantID)
        ds = objDB.Execute(Database.ResultType.DataSet, False, True)
        ds.DataSetName = "Root"
        If ds.Tables.Count <> 0 Then ds.Tables(0).TableName = "Lookup"
        Return ds

    End Function

    ''' <summary>
    ''' Reads the first column of the first row of the first result table and implicitly converts it
    ''' to Integer. An empty result raises an index error.
    ''' </summary>
    Public Function GetLookupValueKey(ByVal tstrLookupName As String, ByVal tstrLookupValueName As String) As Integer
        Dim objDB As Database
        Dim ds As DataSet
        Dim intKey As Integer

        objDB = New Database("p_obj_lookup_get_lookupvaluekey", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@lookupname", tstrLookupName)
        objDB.Add("@lookupvaluename", tstrLookupValueName)
        ds = objDB.Execute(Database.ResultType.DataSet, False, True)
        intKey = ds.Tables(0).Rows(0).Item(0)
        Return intKey
    End Function

    Public Function GetLookupsByName(ByVal tstrLookupName As String) As DataSet
        Dim objDB As Database
        Dim ds As DataSet

        objDB = New Database("p_obj_lookup_search_lookup", ConnectString, True)
        objDB.Add("@username", UserName)
        ' Rows and ID are fixed at 0, so only the name narrows the search. The result tables are
        ' returned without renaming.
        objDB.Add("@rows", 0)
        objDB.Add("@id", 0)
        objDB.Add("@name", tstrLookupName)
        ds = objDB.Execute(Database.ResultType.DataSet, False, True)
        Return ds
    End Function

End Class

End Namespace
