' Configures the facility object and adds read methods that call facility procedures and rename
' the tables they return. Unlike the other settings objects, it also sets a third and a fourth
' table alias. GetFacilityDetails and GetFacilityDefaultLocations call the same details procedure:
' the first names both returned tables, and the second drops the locations table. Import and
' export procedure names are set to empty strings.
Imports VelveTra.Support
Imports VelveTra.Base

Namespace SystemSettings
Public Class Facility
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "Facility"
        Me.TableAlias2 = "Facility_Meta"
        Me.TableAlias3 = "FacilityTaskWeeklyCapacity"
        Me.TableAlias4 = "FacilityTaskWeeklyCapacity_Meta"
        Me.TableAliasSearch = "Facility"

        Me.StoredProcInsert = "p_obj_Facility_insert"
        Me.StoredProcUpdate = "p_obj_Facility_update"
        Me.StoredProcDelete = "p_obj_Facility_delete"
        Me.StoredProcSearch = "p_obj_Facility_search"
        Me.StoredProcGetByID = "p_obj_Facility_getbyid"
        Me.StoredProcImport = ""
        Me.StoredProcExport = ""

        Me.StoredProcDeleteByID = "p_obj_Facility_deletebyid"
    End Sub

    Public Overridable Function GetFacilityDetails(ByVal FacilityID As Int32) As DataSet
        Dim lobjDB As New Database("p_obj_facility_getdetails", Me.ConnectString, True)

        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@FacilityID", FacilityID)

        ' The procedure must return at least two result sets, or Tables(1) throws.
        Dim ds As DataSet = CType(lobjDB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.DataSetName = "Facility"
        ds.Tables(0).TableName = "Facility"
        ds.Tables(1).TableName = "Locations"

        Return ds
    End Function

    ''' <summary>
    ''' Gets the facility details without the locations table.
    ''' </summary>
    Public Function GetFacilityDefaultLocations(ByVal FacilityID As Int32) As DataSet
        Dim lobjDB As New Database("p_obj_facility_getdetails", Me.ConnectString, True)

        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@FacilityID", FacilityID)

        ' This runs the same query as GetFacilityDetails, so the locations result set is still
        ' fetched before being dropped. RemoveAt(1) drops only index 1, so with three tables the
        ' third would shift down to Tables(1).
        Dim ds As DataSet = CType(lobjDB.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.DataSetName = "Facility"
        ds.Tables(0).TableName = "Facility"
        'remove the second table as not required for the return value
        ds.Tables.RemoveAt(1)
        Return ds
    End Function

    Public Function GetFacilityReportTemplate(ByVal FacilityID As Int32) As DataSet
        Dim lobjDb As New Database("p_obj_facility_getreporttemplates", Me.ConnectString, True)
        lobjDb.Add("@username", Me.UserName)
        lobjDb.Add("@FacilityID", FacilityID)

        ' DirectCast requires Execute to return an actual DataSet; anything else throws
        ' InvalidCastException instead of being converted.
        Dim ds As DataSet = DirectCast(lobjDb.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.DataSetName = "FacilityReportTemplates"
        ds.Tables(0).TableName = "FacilityReportTemplates"
        Return ds
    End Function

    Public Function GetDefaultFacilityNestingDetails() As DataSet
        Dim lobjDb As New Database("p_obj_facility_getdefaultnestingdetails", Me.ConnectString, True)
        lobjDb.Add("@username", Me.UserName)

        Dim ds As DataSet = DirectCast(lobjDb.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.DataSetName = "FacilityNestingDetails"
        ds.Tables(0).TableName = "FacilityNestingDetails"
        Return ds
    End Function

End Class
End Namespace
