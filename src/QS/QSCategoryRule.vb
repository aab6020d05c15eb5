' Business object for rules that belong to QS categories. Its constructor sets rule and rule-item
' aliases with their meta tables, a QSCategory search alias, and the category-rule procedures.
Namespace QS
    Public Class QSCategoryRule
		Inherits VelveTra.Base.BaseBusinessObject
		
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)
			
			Me.TableAlias1 = "QSCategoryRule"
			Me.TableAlias2 = "QSCategoryRule_Meta"
			Me.TableAlias3 = "QSCategoryRuleItem"
			Me.TableAlias4 = "QSCategoryRuleItem_Meta"
			Me.TableAliasSearch = "QSCategory"
			
			Me.StoredProcInsert = "p_obj_qs_category_rule_insert"
			Me.StoredProcUpdate = "p_obj_qs_category_rule_update"
			Me.StoredProcDelete = "p_obj_qs_category_rule_delete"
			Me.StoredProcSearch = "p_obj_qs_category_rule_search"
			Me.StoredProcGetByID = "p_obj_qs_category_rule_getbyid"
			' Export and import are left blank, unlike QSCategory, which names both.
			Me.StoredProcExport = ""
			Me.StoredProcImport = ""
			Me.StoredProcDeleteByID = "p_obj_qs_category_rule_deletebyid"
		End Sub
		
    End Class
End Namespace
