' Business object for QS categories and their units, configured with four table aliases and a full
' set of procedures including export and import. Two extra calls sit beside the inherited ones:
' one fetches a category's rules as a renamed data set, the other sends a data set to the
' save-as-new procedure.
Namespace QS
    Public Class QSCategory
		Inherits VelveTra.Base.BaseBusinessObject
		
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)
			
			Me.TableAlias1 = "QSCategory"
			Me.TableAlias2 = "QSCategory_Meta"
			Me.TableAlias3 = "QSCategoryUnit"
			Me.TableAlias4 = "QSCategoryUnit_Meta"
			Me.TableAliasSearch = "QSCategory"
			
			Me.StoredProcInsert = "p_obj_qs_category_insert"
			Me.StoredProcUpdate = "p_obj_qs_category_update"
			Me.StoredProcDelete = "p_obj_qs_category_delete"
			Me.StoredProcSearch = "p_obj_qs_category_search"
			Me.StoredProcGetByID = "p_obj_qs_category_getbyid"
			Me.StoredProcExport = "p_obj_qs_category_export"
			Me.StoredProcImport = "p_obj_qs_category_import"
			Me.StoredProcDeleteByID = "p_obj_qs_category_deletebyid"
		End Sub
		
		''' <summary>
		''' The data set and its first table are both named QSCategoryRules; a call that returns no
		''' result set would fail at Tables(0).
		''' </summary>
		Public Function Getrules(ByVal pQSCategoryID As Integer) As DataSet
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_category_getrules", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@id", pQSCategoryID)
			Dim dsData As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
			dsData.DataSetName = "QSCategoryRules"
			dsData.Tables(0).TableName = "QSCategoryRules"
			Return dsData
		End Function
		
		''' <summary>
		''' The data set is sent whole as XML; the Integer returned is the procedure's scalar
		''' result.
		''' </summary>
		Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer
			Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_qs_category_save_as_new", Me.ConnectString, True)
			objDB.Add("@username", Me.UserName)
			objDB.Add("@XML", pobjDataSet.GetXml())
			Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
		End Function
    End Class
End Namespace
