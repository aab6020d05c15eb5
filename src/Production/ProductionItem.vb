' Defines the production item business object, whose constructor sets the aliases and procedure
' names that the inherited standard operations use. GetProductionItems adds one direct lookup of
' production items by mark item ID, which can optionally run under another user name.
Namespace Production
Public Class ProductionItem
	Inherits VelveTra.Base.BaseBusinessObject

    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "ProductionItem"
        TableAlias2 = "ProductionItem_Meta"

        TableAliasSearch = "ProductionItem"


        StoredProcInsert = "p_obj_productionitem_insert"
        StoredProcUpdate = "p_obj_productionitem_update"
        StoredProcDelete = "p_obj_productionitem_delete"
        StoredProcSearch = "p_obj_productionitem_search"
        StoredProcGetByID = "p_obj_productionitem_getbyid"
        ' Import and export procedure names are set here as well as the usual insert, update,
        ' delete, search and get names.
        StoredProcImport = "p_obj_productionitem_import"
        StoredProcExport = "p_obj_productionitem_export"
        StoredProcDeleteByID = "p_obj_productionitem_deletebyid"
    End Sub

#Region " Overriden Parent Functions "

    Public Function GetProductionItems(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objDB As VelveTra.Support.Database
        Dim strStoredProc As String

        ' Despite the parameter's name, the lookup is by mark item: tintEntityID is sent as @id to
        ' the getbymarkitemid procedure.
        strStoredProc = "p_obj_productionitem_getbymarkitemid"

        ' An empty run-as user falls back to the signed-in UserName; passing a name sends that
        ' user as @username instead.
        If strRunAsUser = "" Then
            strRunAsUser = UserName
        End If
        objDB = New VelveTra.Support.Database(strStoredProc, ConnectString, True)

        objDB.Add("@username", strRunAsUser)
        objDB.Add("@id", tintEntityID)

        GetProductionItems = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function
#End Region

End Class
End Namespace
