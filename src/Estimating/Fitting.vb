' Sets up the estimating business objects on a shared base class. Each constructor passes the user
' name and connection string to the base, then sets the table aliases and stored procedure names
' that the base class's generic methods read. ItemPriceMatrix and ItemUsage add their own calls.
' Each builds a Database command for a named procedure, adds @username first, adds the call's
' arguments and executes it. The alias and procedure names are per-instance state, so methods that
' change them, such as ExportItemExtraRates and ImportItemExtraRates, affect every later call on
' the same object unless they put the values back.
#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support
#End Region

Namespace Estimating
    ''' <summary>
    ''' Binds the base object to the Fitting and FittingProcess tables, each with a _Meta companion,
    ''' and to the p_obj_Fitting procedures.
    ''' </summary>
    Public Class Fitting
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        ''' <summary>
        ''' The aliases and procedure names are assigned after MyBase.New returns, so these values
        ''' replace anything the base constructor set.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Fitting"
            Me.TableAlias2 = "Fitting_Meta"
            Me.TableAlias3 = "FittingProcess"
            Me.TableAlias4 = "FittingProcess_Meta"

            Me.TableAliasSearch = "Fitting"
            Me.StoredProcInsert = "p_obj_Fitting_insert"
            Me.StoredProcUpdate = "p_obj_Fitting_update"
            Me.StoredProcDelete = "p_obj_Fitting_delete"
            Me.StoredProcSearch = "p_obj_Fitting_search"
            Me.StoredProcGetByID = "p_obj_Fitting_getbyid"
            Me.StoredProcDeleteByID = "p_obj_fitting_deletebyid"
            Me.StoredProcExport = "p_obj_fitting_export"
            Me.StoredProcImport = "p_obj_fitting_import"
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Same setup as Fitting, with FittingGroup as the parent table and FittingGroupItem as the
    ''' child, each paired with a _Meta table.
    ''' </summary>
    Public Class FittingGroup
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "FittingGroup"
            Me.TableAlias2 = "FittingGroup_Meta"
            Me.TableAlias3 = "FittingGroupItem"
            Me.TableAlias4 = "FittingGroupItem_Meta"

            Me.TableAliasSearch = "FittingGroup"
            Me.StoredProcInsert = "p_obj_FittingGroup_insert"
            Me.StoredProcUpdate = "p_obj_FittingGroup_update"
            Me.StoredProcDelete = "p_obj_FittingGroup_delete"
            Me.StoredProcSearch = "p_obj_FittingGroup_search"
            Me.StoredProcGetByID = "p_obj_FittingGroup_getbyid"
            Me.StoredProcDeleteByID = "p_obj_fittinggroup_deletebyid"
            Me.StoredProcExport = "p_obj_fittinggroup_export"
            Me.StoredProcImport = "p_obj_fittinggroup_import"
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' Configured for six tables but only the update and get-by-id procedures. Insert, delete and
    ''' search are set to empty strings, so the class relies on its custom methods instead.
    ''' </summary>
    Public Class ItemPriceMatrix
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "PriceMatrix"
            Me.TableAlias2 = "AdditionWeight"
            Me.TableAlias3 = "AdditionWeight_Meta"
            Me.TableAlias4 = "AdditionTransport"
            Me.TableAlias5 = "AdditionTransport_Meta"
            Me.TableAlias6 = "UserDefinedColumns"

            ' Update below exits early when StoredProcUpdate is empty. These empty values
            ' therefore mark the operations this object does not offer.
            Me.TableAliasSearch = ""
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = "p_obj_itempricematrix_update"
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_itempricematrix_getbyid"
            ' Set to False here only; the other classes in this file keep whatever value the base
            ' class gives.
            Me.DeleteMetadataOnSave = False
        End Sub
#End Region


#Region " Custom methods"

        Public Function GetItemPriceMatrix(ByVal tintSectionTypeID As Integer, ByVal FacilityID As Integer, Optional ByVal tintGradeID As Integer = 0) As DataSet
            Dim ldtbGetListing As Database
            Dim lobjDataSet As DataSet

            ldtbGetListing = New Database("p_obj_itempricematrix_getbyid", Me.ConnectString, True)
            ldtbGetListing.Add("@username", Me.UserName)
            ldtbGetListing.Add("@id", tintSectionTypeID)
            ldtbGetListing.Add("@FacilityID", FacilityID)
            ' A grade of 0 is the default and means "not supplied", so @gradeid is left off and
            ' the procedure's own default applies. A real grade id of 0 therefore cannot be
            ' requested.
            If tintGradeID <> 0 Then
                ldtbGetListing.Add("@gradeid", tintGradeID)
            End If
            lobjDataSet = ldtbGetListing.Execute(Database.ResultType.DataSet, False, True)
            ' With TableAlias1 set to "PriceMatrix", the DataSet is named "PriceMatrixObject".
            ' RenameDataTables then runs on the result.
            lobjDataSet.DataSetName = Me.TableAlias1 + "Object"
            Me.RenameDataTables(lobjDataSet)
            Return lobjDataSet
        End Function

        ''' <summary>
        ''' tobjDataSet is typed Object, so GetXml is bound late and resolved at run time. A value
        ''' without a GetXml member fails only when this line runs. FacilityID travels next to the
        ''' XML rather than inside it.
        ''' </summary>
        Public Sub Update(ByVal tobjDataSet As Object, ByVal FacilityID As Integer)
            Dim ldtbUpdate As Database

            ' Keeps the call a no-op when no update procedure is configured.
            If Me.StoredProcUpdate = "" Then
                Exit Sub
            End If

            ' Convert to XML
            ldtbUpdate = New Database(Me.StoredProcUpdate, Me.ConnectString, True)
            ldtbUpdate.Add("@UserName", Me.UserName)
            ldtbUpdate.Add("@XML", tobjDataSet.GetXml)
            ldtbUpdate.Add("@FacilityID", FacilityID)
            ldtbUpdate.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Copies prices for one section type from one grade to another. The eight flags go to the
        ''' procedure unchanged, one parameter each, and the result is not used.
        ''' </summary>
        Public Sub CopyGradePrices(ByVal tintSectionTypeID As Integer, _
                                   ByVal tintFromGradeID As Integer, ByVal tintToGradeID As Integer, _
                                   ByVal tblnStockist As Boolean, ByVal tblnMill As Boolean, ByVal tblnBOQStockist As Boolean, ByVal tblnBOQMill As Boolean, _
                                   ByVal pblnMillDiscount As Boolean, ByVal pblnBOQMillDiscount As Boolean, ByVal pblnStockistDiscount As Boolean, ByVal pblnBOQStockistDiscount As Boolean)

            Dim ldtbCopy As Database
            Dim lobjDataSet As DataSet

            ldtbCopy = New Database("p_obj_itempricematrix_copygradeprices", Me.ConnectString, True)
            ldtbCopy.Add("@username", Me.UserName)
            ldtbCopy.Add("@sectiontypeid", tintSectionTypeID)
            ldtbCopy.Add("@fromgradeid", tintFromGradeID)
            ldtbCopy.Add("@togradeid", tintToGradeID)
            ldtbCopy.Add("@stockist", tblnStockist)
            ldtbCopy.Add("@mill", tblnMill)
            ldtbCopy.Add("@BOQstockist", tblnBOQStockist)
            ldtbCopy.Add("@BOQmill", tblnBOQMill)
            ldtbCopy.Add("@MillDiscount", pblnMillDiscount)
            ldtbCopy.Add("@BOQMillDiscount", pblnBOQMillDiscount)
            ldtbCopy.Add("@StockistDiscount", pblnStockistDiscount)
            ldtbCopy.Add("@BOQStockistDiscount", pblnBOQStockistDiscount)
            lobjDataSet = ldtbCopy.Execute(Database.ResultType.Scalar, False, True)

        End Sub
        ''' <summary>
        ''' The first returned table is renamed "UserDefinedItemExtra". If the procedure returns no
        ''' tables, Tables(0) throws.
        ''' </summary>
        Public Function GetUserDefinedItemExtras() As DataSet
            Dim get_user_defined As Database
            Dim lobjdataset As DataSet

            get_user_defined = New Database("p_obj_itempricematrix_get_user_defined_item_extras", Me.ConnectString, True)
            get_user_defined.Add("@username", Me.UserName)
            lobjdataset = get_user_defined.Execute(Database.ResultType.DataSet, False, True)
            lobjdataset.Tables(0).TableName = "UserDefinedItemExtra"
            Return lobjdataset
        End Function

        ''' <summary>
        ''' Sends the whole DataSet as XML in one parameter. Its table and column names therefore
        ''' have to match what the procedure reads, for example the "UserDefinedItemExtra" table
        ''' produced by GetUserDefinedItemExtras.
        ''' </summary>
        Public Sub UpdateUserDefinedItemExtras(ByVal UserDefinedExtraRates As DataSet)
            Dim update_defined As Database
            Dim lobjdataset As DataSet

            update_defined = New Database("p_obj_itempricematrix_update_user_defined_item_extras", Me.ConnectString, True)
            update_defined.Add("@username", Me.UserName)
            update_defined.Add("@xml", UserDefinedExtraRates.GetXml)
            lobjdataset = update_defined.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Repoints StoredProcExport and leaves it that way. Any later Export call on this
        ''' instance, including the base one, uses the extra-rates procedure. ImportItemExtraRates,
        ''' by contrast, restores its values.
        ''' </summary>
        Public Function ExportItemExtraRates() As String
            Me.StoredProcExport = "p_obj_item_extra_rates_export"
            Return MyBase.Export("")
        End Function

        ''' <summary>
        ''' StoredProcImport and TableAlias1 point at the extra rates for this call only, and are
        ''' put back afterwards, even when the import throws.
        ''' </summary>
        Public Function ImportItemExtraRates(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean
            ' Both values are captured before the swap so the Finally block can put them back.
            Dim strSaveImportSP As String = Me.StoredProcImport
            Dim strSaveTableAlias1 As String = Me.TableAlias1
            Me.StoredProcImport = "p_obj_item_extra_rates_import"
            Me.TableAlias1 = "ItemExtraRates"
            Try
                ' Return inside Try still runs the Finally block before the base result reaches
                ' the caller. A thrown import also passes through it.
                Return MyBase.Import(pXMLFileName, pBatchSize, tarrParameters)
            Finally
                Me.StoredProcImport = strSaveImportSP
                Me.TableAlias1 = strSaveTableAlias1
            End Try
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Uses ten aliases, read as five table/_Meta pairs: the usage itself, its items, processes,
    ''' fittings and fitting percentages.
    ''' </summary>
    Public Class ItemUsage
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "ItemUsage"
            Me.TableAlias2 = "ItemUsage_Meta"
            Me.TableAlias3 = "ItemUsageItem"
            Me.TableAlias4 = "ItemUsageItem_Meta"
            Me.TableAlias5 = "ItemUsageProcess"
            Me.TableAlias6 = "ItemUsageProcess_Meta"
            Me.TableAlias7 = "ItemUsageFitting"
            Me.TableAlias8 = "ItemUsageFitting_Meta"
            Me.TableAlias9 = "ItemUsageFittingPercentage"
            Me.TableAlias10 = "ItemUsageFittingPercentage_Meta"

            ' The search alias is "Estimate", not "ItemUsage". Search_Ex renames its first result
            ' table to this value.
            Me.TableAliasSearch = "Estimate"
            Me.StoredProcInsert = "p_obj_itemusage_insert"
            Me.StoredProcUpdate = "p_obj_itemusage_update"
            Me.StoredProcDelete = "p_obj_itemusage_delete"
            Me.StoredProcSearch = "p_obj_itemusage_search"
            Me.StoredProcGetByID = "p_obj_itemusage_getbyid"
            Me.StoredProcDeleteByID = "p_obj_itemusage_deletebyid"
            Me.StoredProcExport = "p_obj_itemusage_export"
            Me.StoredProcImport = "p_obj_itemusage_import"

        End Sub
#End Region


#Region " Custom methods"

        ''' <summary>
        ''' Copies labour, fittings and fitting percentages from one usage to another, as selected
        ''' by the flags.
        ''' </summary>
        Public Sub BatchUpdate_CopyUsage _
             (ByVal tnTargetItemUsageID As Integer, _
              ByVal tnSourceItemUsageID As Integer, _
              ByVal pCopyLabour As Boolean, _
              ByVal pCopyFittings As Boolean, _
              ByVal pCopyFittingsPercentages As Boolean)

            ' When target and source are the same id, nothing is sent, so a usage is never copied
            ' onto itself.
            If tnTargetItemUsageID <> tnSourceItemUsageID Then
                Dim lData As Database

                lData = New Database("p_obj_itemusage_batchupdate_copyusage", Me.ConnectString, True)
                lData.Add("@username", Me.UserName)
                lData.Add("@TargetItemUsageID", tnTargetItemUsageID)
                lData.Add("@SourceItemUsageID", tnSourceItemUsageID)
                lData.Add("@CopyLabour", pCopyLabour)
                lData.Add("@CopyFittings", pCopyFittings)
                lData.Add("@CopyFittingsPercentages", pCopyFittingsPercentages)

                lData.Execute(Database.ResultType.Scalar, False, True)
            End If

        End Sub

        ''' <summary>
        ''' Creates a new usage named pUsageName on the target item, seeded from the source usage.
        ''' Unlike the copy method, it has no guard comparing its ids.
        ''' </summary>
        Public Sub BatchUpdate_CreateUsage _
             (ByVal tnTargetItemID As Integer, _
              ByVal tnSourceItemUsageID As Integer, _
              ByVal pUsageName As String, _
              ByVal pCreateLabour As Boolean, _
              ByVal pCreateFittings As Boolean, _
              ByVal pCreateFittingsPercentages As Boolean)

            Dim lData As Database

            lData = New Database("p_obj_itemusage_batchupdate_createusage", Me.ConnectString, True)
            lData.Add("@username", Me.UserName)
            lData.Add("@TargetItemID", tnTargetItemID)
            lData.Add("@SourceItemUsageID", tnSourceItemUsageID)
            lData.Add("@UsageName", pUsageName)
            lData.Add("@CreateLabour", pCreateLabour)
            lData.Add("@CreateFittings", pCreateFittings)
            lData.Add("@CreateFittingsPercentages", pCreateFittingsPercentages)

            lData.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Looks up usages by item id rather than usage id. The DataSet is named "ItemUsageObject",
        ''' and its tables are not renamed.
        ''' </summary>
        Public Overridable Function GetByItemID(ByVal tintID As Integer) As DataSet
            Dim ldtb_GetByID As Database
            Dim lobjDataSet As DataSet
            ldtb_GetByID = New Database("p_obj_itemusage_getby_itemid", Me.ConnectString, True)
            ldtb_GetByID.Add("@username", Me.UserName)
            ldtb_GetByID.Add("@id", tintID)
            lobjDataSet = ldtb_GetByID.Execute(Database.ResultType.DataSet, False, True)
            lobjDataSet.DataSetName = Me.TableAlias1 + "Object"
            Return lobjDataSet
        End Function

        Public Function Search_Ex(ByVal tarrParameters() As Object) As DataSet
            Dim i As Integer
            Dim lstrParamName As String
            Dim lvarParamValue As Object
            Dim ldtbSearch As Database
            Dim lobjDataSet As DataSet

            ldtbSearch = New Database("p_obj_itemusage_search_ex", Me.ConnectString, True)
            ldtbSearch.Add("@username", Me.UserName)

            'Add @rows
            If Not IsDBNull(tarrParameters(0)) Then ldtbSearch.Add("@rows", tarrParameters(0))

            'Add @id
            If Not IsDBNull(tarrParameters(1)) Then ldtbSearch.Add("@id", tarrParameters(1))

            'Add @Name
            If Not IsDBNull(tarrParameters(2)) Then
                lvarParamValue = tarrParameters(2)
                ' Len returns 0 for both an empty string and Nothing, so either is sent as "*".
                If Len(lvarParamValue) = 0 Then lvarParamValue = "*"
                ldtbSearch.Add("@name", lvarParamValue)
            End If


            'Add Search parameters from Metadata
            For i = 3 To tarrParameters.Length - 1
                lvarParamValue = Nothing
                ' Worked example: index 3 becomes "@p1" and index 5 becomes "@p3", so metadata
                ' parameters are numbered from 1.
                lstrParamName = "@p" + CStr(i - 2)
                lvarParamValue = tarrParameters(i)
                If Not IsDBNull(lvarParamValue) Then
                    If Len(lvarParamValue) = 0 Then lvarParamValue = "*"
                    ldtbSearch.Add(lstrParamName, lvarParamValue)
                End If
            Next i

            lobjDataSet = ldtbSearch.Execute(Database.ResultType.DataSet, False, True)
            ' Named with TableAlias1 alone ("ItemUsage"), without the "Object" suffix that
            ' GetByItemID adds.
            lobjDataSet.DataSetName = Me.TableAlias1

            'Rename first table to TableAliasSearch
            If lobjDataSet.Tables.Count >= 1 And Me.TableAliasSearch <> "" Then
                lobjDataSet.Tables(0).TableName = Me.TableAliasSearch
            End If
            Return lobjDataSet

        End Function

#End Region


    End Class

    ''' <summary>
    ''' Configures a single Process table and its _Meta table. No custom methods are added.
    ''' </summary>
    Public Class Process
        Inherits BaseBusinessObject
#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Process"
            Me.TableAlias2 = "Process_Meta"

            Me.TableAliasSearch = "Process"
            Me.StoredProcInsert = "p_obj_Process_insert"
            Me.StoredProcUpdate = "p_obj_Process_update"
            Me.StoredProcDelete = "p_obj_Process_delete"
            Me.StoredProcSearch = "p_obj_Process_search"
            Me.StoredProcGetByID = "p_obj_Process_getbyid"
            Me.StoredProcImport = "p_obj_process_import"
            Me.StoredProcExport = "p_obj_process_export"
            Me.StoredProcDeleteByID = "p_obj_process_deletebyid"
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Configures the subsection set header and item tables, each with a _Meta table.
    ''' </summary>
    Public Class SubsectionSet
        Inherits BaseBusinessObject

#Region " Public Override Methods "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "EstimateSubsectionSet"
            Me.TableAlias2 = "EstimateSubsectionSet_Meta"
            Me.TableAlias3 = "EstimateSubsectionSetItem"
            Me.TableAlias4 = "EstimateSubsectionSetItem_Meta"

            Me.TableAliasSearch = "EstimateSubsectionSet"
            Me.StoredProcInsert = "p_obj_estimatesubsectionset_insert"
            Me.StoredProcUpdate = "p_obj_estimatesubsectionset_update"
            Me.StoredProcDelete = "p_obj_estimatesubsectionset_delete"
            Me.StoredProcSearch = "p_obj_estimatesubsectionset_search"
            Me.StoredProcGetByID = "p_obj_estimatesubsectionset_getbyid"
            Me.StoredProcImport = "p_obj_estimatesubsectionset_import"
            Me.StoredProcExport = "p_obj_estimatesubsectionset_export"
            Me.StoredProcDeleteByID = "p_obj_estimatesubsectionset_deletebyid"
            Me.StoredProcImport = "p_obj_estimatesubsectionset_import"
            Me.StoredProcExport = "p_obj_estimatesubsectionset_export"
        End Sub

#End Region

#Region " Custom Methods"

        ''' <summary>
        ''' Replaces the base property with the fixed text "Subsection Set".
        ''' </summary>
        Public Overrides ReadOnly Property GetBusinessObjectName() As String
            Get
                Return "Subsection Set"
            End Get

        End Property

        Public Shadows Function Export(ByVal ptype As Integer) As String

            ' The constructor sets StoredProcExport, so this check matters only if the value has
            ' been cleared on the instance.
            If StoredProcExport = "" Then Throw New Exception("This object does not support export functionality")

            Dim str As String = ""
            Dim ldtbExport As Database
            ldtbExport = New Database(Me.StoredProcExport, Me.ConnectString, True)
            ldtbExport.Add("@username", Me.UserName)
            ldtbExport.Add("@SetTypeID", ptype)
            ' Execute returns an Object, which is converted to String on assignment.
            str = ldtbExport.Execute(Database.ResultType.Xml, False, True)
            Return str

        End Function

#End Region

    End Class

End Namespace
