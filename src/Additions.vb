''' <summary>
''' Abstract business object for additions. Its constructor passes the user name and connection
''' string to the base class and names the Addition and Addition_Meta table aliases. It sets the
''' remaining aliases and the search alias to empty, and names the addition insert, update, delete,
''' search, get-by-ID and delete-by-ID procedures.
''' </summary>
Public MustInherit Class Additions
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "Addition"
        Me.TableAlias2 = "Addition_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAlias7 = ""
        Me.TableAlias8 = ""
        Me.TableAlias9 = ""
        Me.TableAlias10 = ""
        Me.TableAliasSearch = ""
        Me.StoredProcInsert = "p_obj_addition_insert"
        Me.StoredProcUpdate = "p_obj_addition_update"
        Me.StoredProcDelete = "p_obj_addition_delete"
        Me.StoredProcSearch = "p_obj_addition_search"
        Me.StoredProcGetByID = "p_obj_addition_getbyid"
        Me.StoredProcDeleteByID = "p_obj_addition_deletebyid"
    End Sub

End Class
