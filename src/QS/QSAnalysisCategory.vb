' Business object for categories attached to a QS analysis, configured with four table aliases
' (category and unit, each with a meta table) and the analysis-category procedures. Its extra
' methods each build one stored-procedure call, add the current user name first, then execute it.
' They add an existing category or category set to an analysis, copy categories or save a data set
' sent as XML, delete item listings, and fetch rules. The scalar calls return the procedure's
' single value as an Integer. GetRules renames its data set and first table so callers can address
' them by a fixed name.
Namespace QS
    Public Class QSAnalysisCategory
		Inherits VelveTra.Base.BaseBusinessObject
		
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)
			
			Me.TableAlias1 = "QSAnalysisCategory"
			Me.TableAlias2 = "QSAnalysisCategory_Meta"
			Me.TableAlias3 = "QSAnalysisCategoryUnit"
			Me.TableAlias4 = "QSAnalysisCategoryUnit_Meta"
			Me.TableAliasSearch = "QSAnalysisCategory"
			
			Me.StoredProcInsert = "p_obj_qs_analysis_category_insert"
			Me.StoredProcUpdate = "p_obj_qs_analysis_category_update"
			Me.StoredProcDelete = "p_obj_qs_analysis_category_delete"
			Me.StoredProcSearch = "p_obj_qs_analysis_category_search"
			Me.StoredProcGetByID = "p_obj_qs_analysis_category_getbyid"
			Me.StoredProcDeleteByID = "p_obj_qs_analysis_category_deletebyid"
		End Sub
		
		''' <summary>
		''' Links the existing category intQSCategoryID to the analysis under the supplied name and
		''' description, and returns the procedure's scalar result converted to Integer.
		''' </summary>
		Public Function AddExistingCategory(ByVal intQSAnalysisID As Integer, ByVal intQSCategoryID As Integer, ByVal strQSAnalysisCategoryName As String, ByVal strQSAnalysisCategoryDescription As String) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_add", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@QSAnalysisID", intQSAnalysisID)
			objDB.Add("@QSCategoryID", intQSCategoryID)
			objDB.Add("@QSAnalysisCategoryName", strQSAnalysisCategoryName)
			objDB.Add("@QSAnalysisCategoryDescription", strQSAnalysisCategoryDescription)
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
		
		''' <summary>
		''' Adds the category set intQSCategorySetID to the analysis in one call and returns the
		''' procedure's scalar result.
		''' </summary>
		Public Function AddExistingCategorySet(ByVal intQSAnalysisID As Integer, ByVal intQSCategorySetID As Integer) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_set_add", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@QSAnalysisID", intQSAnalysisID)
			objDB.Add("@QSCategorySetID", intQSCategorySetID)
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
		
		Public Function GetRules(ByVal pQSAnalysisCategoryID As Integer) As DataSet
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_getrules", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@id", pQSAnalysisCategoryID)
			Dim dsData As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
			' The data set and its first table both get the fixed name QSAnalysisCategoryRules; if
			' the procedure returns no result set, Tables(0) throws.
			dsData.DataSetName = "QSAnalysisCategoryRules"
			dsData.Tables(0).TableName = "QSAnalysisCategoryRules"
			Return dsData
		End Function
		
		Public Function CopyCategory(ByVal pQSAnalysisID As Integer, ByVal pQSAnalysisCategoryID As DataSet) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_copy", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@QSAnalysisID", pQSAnalysisID)
			' The whole data set passed as pQSAnalysisCategoryID is serialised with GetXml and
			' sent as one XML parameter, so every table and row it holds reaches the procedure.
			objDB.Add("@QSAnalysisCategories", pQSAnalysisCategoryID.GetXml())
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
		
		''' <summary>
		''' Removes the item listings for one analysis listing ID and returns the procedure's scalar
		''' result.
		''' </summary>
		Public Function DeleteItemListing(ByVal pQSAnalysisListingID As Integer) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_delete_itemlistings", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@QSAnalysisListingID", pQSAnalysisListingID)
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
		
		Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_analysis_category_save_as_new", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			' The full data set goes over as XML text; the data set itself is only read, not
			' changed.
			objDB.Add("@XML", pobjDataSet.GetXml())
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
    End Class
End Namespace
