' Maps estimates onto their stored procedures and adds direct procedure calls for CAD listing
' import, pricing review, calculation, nesting, and a lite create/search path. The constructor
' fills the table aliases and procedure names held by the base class. Most other methods build one
' Database call with the user name plus an estimate ID, a session GUID or DataSet XML, and then
' return the raw result or discard it. The CAD listing methods all take a SessionGUID, so the
' calls for one import are tied together by passing the same GUID. GetNextEstimateName reads the
' default Name from the meta table of the record with ID 0.
Option Explicit On

Imports System.Xml

Namespace Estimating
Public Class Estimate
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "Estimate"
        TableAlias2 = "Estimate_Meta"
        TableAlias3 = "EstimateEnquiry"
        TableAlias4 = "EstimateEnquiry_Meta"
        TableAlias5 = "EstimateSubSection"
        TableAlias6 = "EstimateSubSection_Meta"
        TableAlias7 = "EstimateExtra"
        TableAlias8 = "EstimateExtra_Meta"
        ' Aliases 9 and 10 are left empty because this object names eight tables.
        TableAlias9 = ""
        TableAlias10 = ""

        TableAliasSearch = "Estimate"

        ' standard procs
        StoredProcInsert = "p_obj_Estimate_insert"
        StoredProcUpdate = "p_obj_Estimate_update"
        StoredProcDelete = "p_obj_Estimate_delete"
        StoredProcSearch = "p_obj_Estimate_search"
        StoredProcGetByID = "p_obj_Estimate_getbyid"
        StoredProcDeleteByID = "p_obj_Estimate_deletebyid"


    End Sub

    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        'Calls the same thing so...
        Dim ds As DataSet

        ds = MyBase.GetByID(tintEntityID)

        Return ds
    End Function

    ''' <summary>
    ''' Creates an estimate through p_obj_estimate_insert_alt from individual values rather than
    ''' XML, and returns the scalar result as an Integer. FacilityID is 1 when omitted.
    ''' </summary>
    Public Overloads Function Insert(ByVal tstrEstimateName As String,
                           ByVal tintUsageEnabled As Short,
                           ByVal tintFittingsMode As Short,
                           ByVal tintTemplateEstimateID As Integer,
                           ByVal pEstimateDescription As String,
                           Optional ByVal FacilityID As Integer = 1) As Integer

        Dim ID As Integer
        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_insert_alt", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@Name", tstrEstimateName)
        objDB.Add("@UsageEnabled", tintUsageEnabled)
        objDB.Add("@FittingsMode", tintFittingsMode)
        objDB.Add("@TemplateEstimateID", tintTemplateEstimateID)

        objDB.Add("@Description", pEstimateDescription)
        objDB.Add("@FacilityID", FacilityID)

        ID = CInt(objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

        Return ID

    End Function

    ''' <summary>
    ''' Sends the CAD listing DataSet as XML along with the estimate and CAD interface IDs. The
    ''' first returned table is renamed EstimateCADListing. There is no table-count guard, so a
    ''' result with no tables throws on Tables(0).
    ''' </summary>
    Public Function CADListingParse(ByVal tobjDataSet As System.Data.DataSet,
                                    ByVal tnEstimateID As Integer,
                                    ByVal tnCadInterfaceID As Integer,
                                    ByVal SessionGUID As String) As DataSet

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_parse", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@XML", tobjDataSet.GetXml)
        objDB.Add("@EstimateID", tnEstimateID)
        objDB.Add("@cadinterfaceid", tnCadInterfaceID)
        objDB.Add("@SessionGUID", SessionGUID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "EstimateCADListing"

        Return ds

    End Function

    ''' <summary>
    ''' Reads the listing back for the estimate and session, naming the first table
    ''' EstimateCADListing so the result matches what CADListingParse returns.
    ''' </summary>
    Public Function CADListingGet(ByVal tnEstimateID As Integer, ByVal SessionGUID As String) As DataSet

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_get", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ID", tnEstimateID)
        objDB.Add("@SessionGUID", SessionGUID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "EstimateCADListing"

        Return ds

    End Function

    Public Sub CADListingDelete(ByVal tnEstimateID As Integer, ByVal SessionGUID As String, Optional ByVal tblnNewEstimate As Boolean = False)

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_delete", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ID", tnEstimateID)
        objDB.Add("@NewEstimate", tblnNewEstimate)
        objDB.Add("@SessionGUID", SessionGUID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Sub


    ''' <summary>
    ''' Runs the plate procedure for the estimate and session and does not return its DataSet.
    ''' </summary>
    Public Sub CADListingPerformPlateLogic(ByVal tnEstimateID As Integer, ByVal SessionGUID As String)

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_plate_logic", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ID", tnEstimateID)
        objDB.Add("@SessionGUID", SessionGUID)

        objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

    End Sub

    ''' <summary>
    ''' Sends the listing DataSet as XML, with a persist flag that is 1 when omitted. The scalar
    ''' result is discarded, and the caller's DataSet is not reassigned.
    ''' </summary>
    Public Sub CADListingLoad(ByRef tobjDataSet As System.Data.DataSet, ByVal SessionGUID As String, Optional ByVal tintPersistCrossReferences As Integer = 1)

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_load", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@XML", tobjDataSet.GetXml)
        objDB.Add("@PersistCrossReferences", tintPersistCrossReferences)
        objDB.Add("@SessionGUID", SessionGUID)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Sub CADListingCreateEstimate(ByVal tobjDataSet As System.Data.DataSet,
                                        ByVal tstrName As String,
                                        ByVal tintEstimateType As Integer,
                                        ByVal tblnFittingMode As Boolean,
                                        ByVal tintLabourMatrix As Integer,
                                        ByVal SessionGUID As String)

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_cadlisting_createestimate", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@XML", tobjDataSet.GetXml)
        objDB.Add("@Name", tstrName)
        objDB.Add("@EstimateType", tintEstimateType)
        objDB.Add("@FittingsMode", tblnFittingMode)
        objDB.Add("@LabourMatrix", tintLabourMatrix)
        objDB.Add("@SessionGUID", SessionGUID)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Returns the procedure's DataSet without renaming any tables.
    ''' </summary>
    Public Function GetReviewPrices(tnEstimateID As Integer) As DataSet

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_get_review_unitprices", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)

        Return DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function


    ''' <summary>
    ''' Runs the calculation with only the user name and ID. StruCadLiteCalculate calls the same
    ''' procedure with extra parameters.
    ''' </summary>
    Public Function Calculate(ByVal tnEstimateID As Integer) As DataSet

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_calculate", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)

        Return DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function


    ''' <summary>
    ''' Returns the single summary row, or Nothing when the first table has zero rows or more than
    ''' one row. For example, two rows gives Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GetByID_Summary(ByVal tnEstimateID As Integer) As DataRow

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimate_getbyid_summary", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        If ds.Tables(0).Rows.Count = 1 Then
            Return ds.Tables(0).Rows(0)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' tintSubsectionID is always sent, so the procedure receives 0 when no subsection is given.
    ''' </summary>
    Public Function GetNestingInputs(ByVal tnEstimateID As Integer, Optional ByVal tintSubsectionID As Integer = 0) As DataSet

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_get_nesting_inputs", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)
        objDB.Add("@subsectionid", tintSubsectionID)

        Return DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function

    Public Function GetNestingResults(ByVal tnEstimateID As Integer) As DataSet

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_get_nesting_results", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)

        Return DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function

    ''' <summary>
    ''' Uses the same procedure as Insert, but fixes the usage and fittings modes at 0, sends no
    ''' description or facility, and supplies the estimate content as an XML string.
    ''' </summary>
    Public Function StruCadLiteInsert(ByVal tstrEstimateName As String,
                                      ByVal tcXML As String,
                                      Optional ByVal tintTemplateEstimateID As Integer = 0) As Integer

        Dim ID As Integer
        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_insert_alt", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@Name", tstrEstimateName)
        objDB.Add("@UsageEnabled", 0)
        objDB.Add("@FittingsMode", 0)
        objDB.Add("@TemplateEstimateID", tintTemplateEstimateID)
        objDB.Add("@XML", tcXML)

        ID = CInt(objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

        Return ID

    End Function

    Public Sub StruCadLiteCalculate(ByVal tnEstimateID As Integer, ByVal tcReviewPricesXML As String)

        Dim objDB As VelveTra.Support.Database

        ' Same procedure as Calculate, plus a persist flag of 1, a fixed @p1 of 4 and the review
        ' prices XML. The result is not returned.
        objDB = New VelveTra.Support.Database("p_obj_estimate_calculate", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@id", tnEstimateID)
        objDB.Add("@PersistMaterialPrices", 1)
        objDB.Add("@p1", 4)
        objDB.Add("@CheckRatesXML", tcReviewPricesXML)

        Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Sub

    ''' <summary>
    ''' Runs the item listing procedure for the estimate and discards the scalar result.
    ''' </summary>
    Public Sub StruCadLiteCalculateWeightAreaValue(ByVal tnEstimateID As Integer)

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_calculate_itemlisting_all", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@id", tnEstimateID)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Reads three positional entries: 0 for rows, 1 for id and 2 for name. Each is added only when
    ''' it is not DBNull, so the array needs at least three elements or indexing throws.
    ''' </summary>
    Public Function StruCadLiteSearch(ByVal tarrParameters() As Object) As DataSet

        Dim objDB As New VelveTra.Support.Database("p_obj_estimate_search_lite", ConnectString, True)
        objDB.Add("@username", UserName)

        Dim ds As DataSet
        Dim obj As Object

        If Not IsDBNull(tarrParameters(0)) Then
            objDB.Add("@rows", tarrParameters(0))
        End If

        If Not IsDBNull(tarrParameters(1)) Then
            objDB.Add("@id", tarrParameters(1))
        End If

        ' An empty name is replaced by "*" before it is sent. For example, "" is sent as "*",
        ' while "AB" is sent as "AB".
        If Not IsDBNull(tarrParameters(2)) Then
            obj = tarrParameters(2)
            If Len(obj) = 0 Then
                obj = "*"
            End If
            objDB.Add("@name", obj)
        End If

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        ' Names the DataSet after TableAlias1 (Estimate), and names the first table after
        ' TableAliasSearch when at least one table exists and the alias is not empty.
        ds.DataSetName = Me.TableAlias1

        If ds.Tables.Count >= 1 And Me.TableAliasSearch <> "" Then
            ds.Tables(0).TableName = Me.TableAliasSearch
        End If

        Return ds

    End Function

    ''' <summary>
    ''' Same lookup as Enquiry.GetNextName: the first non-null Default of the Name meta row from
    ''' record 0, or an empty string.
    ''' </summary>
    Public Function GetNextEstimateName() As String

        Dim dr As DataRow
        Dim drrLookups() As DataRow
        Dim ds As DataSet

        ds = MyBase.GetByID(0)

        drrLookups = ds.Tables(Me.TableAlias2).Select("[ColumnName] = 'Name'", "")
        If Not drrLookups Is Nothing Then
            For Each dr In drrLookups
                If Not IsDBNull(dr("Default")) Then
                    Return CType(dr("Default"), String)
                End If

            Next

        End If
        Return ""

    End Function

    ''' <summary>
    ''' Sends the source estimate ID, the new name and the DataSet XML, and returns the scalar
    ''' result as an Integer.
    ''' </summary>
    Public Function SaveAsNew(ByVal tstrEstimateName As String,
                              ByVal tintEstimateID As Integer,
                              ByVal tobjDataSet As System.Data.DataSet) As Integer

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_estimate_saveasnew", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@id", tintEstimateID)
        objDB.Add("@Name", tstrEstimateName)
        objDB.Add("@XML", tobjDataSet.GetXml)

        Return CInt(objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

    End Function

    Public Sub RemoveItemsByFacility(ByVal EstimateAssemblyID As Integer, ByVal FacilityID As Integer)

        Dim objDB As VelveTra.Support.Database
        Dim ds As DataSet

        objDB = New VelveTra.Support.Database("p_obj_estimate_remove_items_by_facility", ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@ID", EstimateAssemblyID)
        objDB.Add("@FacilityID", FacilityID)

        ds = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Sub

End Class
End Namespace
