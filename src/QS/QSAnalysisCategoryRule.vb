' Business object for rules on analysis categories, mirroring QSCategoryRule. Its constructor sets
' rule and rule-item aliases with their meta tables, uses the QSAnalysisCategory search alias and
' names the analysis-category-rule procedures.
Namespace QS
    Public Class QSAnalysisCategoryRule
		Inherits VelveTra.Base.BaseBusinessObject
		
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)
			
			Me.TableAlias1 = "QSAnalysisCategoryRule"
			Me.TableAlias2 = "QSAnalysisCategoryRule_Meta"
			Me.TableAlias3 = "QSAnalysisCategoryRuleItem"
			Me.TableAlias4 = "QSAnalysisCategoryRuleItem_Meta"
			Me.TableAliasSearch = "QSAnalysisCategory"
			
			Me.StoredProcInsert = "p_obj_qs_analysis_category_rule_insert"
			Me.StoredProcUpdate = "p_obj_qs_analysis_category_rule_update"
			Me.StoredProcDelete = "p_obj_qs_analysis_category_rule_delete"
			Me.StoredProcSearch = "p_obj_qs_analysis_category_rule_search"
			Me.StoredProcGetByID = "p_obj_qs_analysis_category_rule_getbyid"
			' Export and import procedure names are set empty here.
			Me.StoredProcExport = ""
			Me.StoredProcImport = ""
			Me.StoredProcDeleteByID = "p_obj_qs_analysis_category_rule_deletebyid"
		End Sub
		
    End Class
End Namespace
