' Maps estimate assemblies and their items onto stored procedures. The constructor sets four table
' aliases and the standard procedure names, including import and export, held by the base class.
' Each extra method makes one Database call with the user name: one reads an assembly's items, one
' saves a DataSet as a new assembly, and one removes items for a facility. Option Strict On is
' set, so results are converted explicitly with DirectCast and CInt.
Option Explicit On
Option Strict On

Namespace Estimating
Public Class EstimateAssembly
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' define object specific meta data
        TableAlias1 = "EstimateAssembly"
        TableAlias2 = "EstimateAssembly_Meta"
        TableAlias3 = "EstimateAssemblyItem"
        TableAlias4 = "EstimateAssemblyItem_Meta"

        TableAliasSearch = "EstimateAssembly"

        ' standard procs
        StoredProcInsert = "p_obj_EstimateAssembly_insert"
        StoredProcUpdate = "p_obj_EstimateAssembly_update"
        StoredProcDelete = "p_obj_EstimateAssembly_delete"
        StoredProcSearch = "p_obj_EstimateAssembly_search"
        StoredProcGetByID = "p_obj_EstimateAssembly_getbyid"
        StoredProcImport = "p_obj_EstimateAssembly_import"
        StoredProcExport = "p_obj_EstimateAssembly_export"
        StoredProcDeleteByID = "p_obj_EstimateAssembly_deletebyid"

    End Sub

    Public Function GetEstimateAssemblyItems(ByVal pintEstimateAssemblyID As Integer) As DataSet

        Dim objDB As VelveTra.Support.Database
        objDB = New VelveTra.Support.Database("p_obj_estimateassembly_get_estimateassemblyitems", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", pintEstimateAssemblyID)
        Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        ' Renames the first table to EstimateAssemblyItem, the same name as TableAlias3. A result
        ' with no tables is returned unchanged.
        If (ds.Tables.Count <> 0) Then ds.Tables(0).TableName = "EstimateAssemblyItem"
        Return ds

    End Function

    ''' <summary>
    ''' Sends the whole DataSet as XML and returns the scalar result as an Integer. If the DataSet
    ''' is Nothing, the call throws before the database is reached.
    ''' </summary>
    Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimateassembly_save_as_new", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@XML", pobjDataSet.GetXml)
        Return CInt(objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

    End Function

    ''' <summary>
    ''' Follows the same pattern as Estimate.RemoveItemsByFacility but calls the assembly-level
    ''' procedure. No result is returned to the caller.
    ''' </summary>
    Public Sub RemoveItemsByFacility(ByVal EstimateAssemblyID As Integer, ByVal FacilityID As Integer)

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimateassembly_remove_items_by_facility", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ID", EstimateAssemblyID)
        objDB.Add("@FacilityID", FacilityID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Sub

End Class
End Namespace
