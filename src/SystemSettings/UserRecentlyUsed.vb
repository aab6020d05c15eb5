' Business object for a user's recently used items that names only a get-by-id procedure. The
' insert, update, delete and search names are set to empty strings.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class UserRecentlyUsed
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "UserRecentlyUsed"

        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_userrecentlyused_getbyid"
    End Sub

End Class
End Namespace
