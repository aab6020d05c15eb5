' Business object for QS category sets and the categories they contain, configured with set and
' set-category aliases plus their meta tables and the category-set procedures.
' QSAnalysisCategory.AddExistingCategorySet attaches such a set to an analysis.
Namespace QS
		Public Class QSCategorySet
		Inherits VelveTra.Base.BaseBusinessObject
		
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)
			
			Me.TableAlias1 = "QSCategorySet"
			Me.TableAlias2 = "QSCategorySet_Meta"
			Me.TableAlias3 = "QSCategorySetCategory"
			Me.TableAlias4 = "QSCategorySetCategory_Meta"
			' Aliases five and six, along with import and export, are explicitly set to empty.
			Me.TableAlias5 = ""
			Me.TableAlias6 = ""
			Me.TableAliasSearch = "QSCategorySet"
			
			Me.StoredProcInsert = "p_obj_qs_category_set_insert"
			Me.StoredProcUpdate = "p_obj_qs_category_set_update"
			Me.StoredProcDelete = "p_obj_qs_category_set_delete"
			Me.StoredProcSearch = "p_obj_qs_category_set_search"
			Me.StoredProcGetByID = "p_obj_qs_category_set_getbyid"
			Me.StoredProcImport = ""
			Me.StoredProcExport = ""
			Me.StoredProcDeleteByID = "p_obj_qs_category_set_deletebyid"
		End Sub
		
	End Class
End Namespace
