' Maps the extractor type table for update and get-by-ID only. The insert, delete, search and
' delete-by-ID procedure names are empty strings, and the third and fourth aliases are blank.
Imports VelveTra.Support
Imports System.Data.SqlClient
Imports VelveTra.Base

Namespace Production
    Public Class ProductionRequiredTaskExtractorType
        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionRequiredTaskExtractorType"
            TableAlias2 = "ProductionRequiredTaskExtractorType_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionRequiredTaskExtractorType"


            StoredProcInsert = ""
            ' Only update and get-by-ID have procedures, so this object can change and read an
            ' existing type but not create or remove one through them.
            StoredProcUpdate = "p_obj_productionrequiredtaskextractortype_update"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_productionrequiredtaskextractortype_getbyid"
            StoredProcDeleteByID = ""

        End Sub

    End Class
End Namespace
