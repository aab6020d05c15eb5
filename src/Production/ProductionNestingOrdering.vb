' Provides a read-only production nesting ordering object: only the search and get-by-ID procedure
' names are filled in. GetListings fetches the listings for one contract listing into a DataSet
' named ContractListing.
Namespace Production
Public Class ProductionNestingOrdering
    Inherits VelveTra.Base.BaseBusinessObject


    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "ProductionNestingOrdering"
        TableAlias2 = "ProductionNestingOrdering_Meta"
        TableAlias3 = ""
        TableAlias4 = ""

        TableAliasSearch = "ProductionNestingOrdering"


        ' Insert, update, delete, import, export and delete-by-ID are left blank, so only
        ' searching and fetching by ID are configured here.
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = "p_obj_production_nestingordering_search"
        StoredProcGetByID = "p_obj_production_nestingordering_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = ""

    End Sub

#Region " Public Methods "


    ''' <summary>
    ''' Overridable, so a subclass can change how listings are fetched; the result is renamed
    ''' ContractListing for callers.
    ''' </summary>
    Public Overridable Function GetListings(ByVal tintContractListingID As Integer) As DataSet
        Dim objDB As New VelveTra.Support.Database("p_obj_production_nestingordering_get_listings", ConnectString, True)

        objDB.Add("@username", UserName)
        objDB.Add("@id", tintContractListingID)

        GetListings = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetListings.DataSetName = "ContractListing"

    End Function


#End Region

End Class
End Namespace
