' Runs a contract's detailed-listing work through stored procedures, one Database command per
' method. Each method adds the current user name and its own parameters, executes the command, and
' either returns the result or renames its tables. The constructor registers the table aliases and
' the insert, update, delete, search and get-by-ID procedures the base class uses. The CAD listing
' and revision methods take a contract ID and a session key. Nothing is carried between those
' calls inside this class, so any order between them lives outside it. TableAlias1 is shared
' state: it names most returned DataSets and is switched briefly by the user-field overrides.
Imports VelveTra.Support

Namespace ContractManagement.Detailed
    Public Class ContractListing
        Inherits Base.BaseBusinessObject

#Region "Constructor Code"
        ''' <summary>
        ''' Only stores names that the base class reads later. No database call happens here, so
        ''' construction cannot fail on a bad connect string; that would only show on the first
        ''' Execute.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' Besides the base class, the getters below build DataSetName from this alias, so by
            ' default they return DataSets named "ContractListingObject".
            TableAlias1 = "ContractListing"
            TableAlias2 = "ContractListing_Meta"
            TableAlias3 = ""
            TableAlias4 = ""

            TableAliasSearch = "ContractListing"
            StoredProcInsert = "p_obj_contract_detailedlisting_insert"
            StoredProcUpdate = "p_obj_contract_detailedlisting_update"
            StoredProcDelete = "p_obj_contract_detailedlisting_delete"
            StoredProcSearch = "p_obj_contract_detailedlisting_search"
            StoredProcGetByID = "p_obj_contract_detailedlisting_getbyid"
            StoredProcDeleteByID = "p_obj_contract_detailedlisting_deletebyid"
        End Sub
#End Region

#Region "CAD Listing Protocol"
        ''' <summary>
        ''' The whole DataSet goes over as XML from GetXml, which writes row data without schema,
        ''' along with the contract, CAD interface and session keys. The integer returned is the
        ''' procedure's scalar result passed through CInt.
        ''' </summary>
        Public Function CADListingParse(ByVal tobjDataSet As System.Data.DataSet, _
                                        ByVal tnContractID As Integer, _
                                        ByVal tnCadInterfaceID As Integer, _
                                        ByVal SessionGuid As String) As Integer

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_parse", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", tobjDataSet.GetXml())
            lobjDatabase.Add("@ContractID", tnContractID)
            lobjDatabase.Add("@cadinterfaceid", tnCadInterfaceID)
            lobjDatabase.Add("@SessionGuid", SessionGuid)
            Return CInt(lobjDatabase.Execute(Database.ResultType.Scalar, False, True))

        End Function

        ''' <summary>
        ''' Expects at least three result sets. Tables are renamed by position, so if the procedure
        ''' returns fewer, indexing Tables(1) or Tables(2) raises an exception before anything is
        ''' returned.
        ''' </summary>
        Public Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGuid As String) As System.Data.DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_get", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", tnContractID)
            lobjDatabase.Add("@SessionGuid", SessionGuid)
            Dim CadListing As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' These names are fixed by result order: the first set becomes the listing rows, the
            ' second its meta rows, the third the record-type counts.
            CadListing.Tables(0).TableName = "ContractDetailedCADListing"
            CadListing.Tables(1).TableName = "ContractDetailedCADListing_Meta"
            CadListing.Tables(2).TableName = "RecordTypeCounts"

            Return CadListing

        End Function

        Public Function CADListingGet(ByVal tnContractID As Integer, _
                                      ByVal SessionGuid As String, _
                                      ByVal pblnCountOnly As Boolean) As Integer
            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_get", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", tnContractID)
            lobjDatabase.Add("@SessionGuid", SessionGuid)
            lobjDatabase.Add("@CountOnly", pblnCountOnly)
            Return CInt(lobjDatabase.Execute(Database.ResultType.Scalar, False, True))
        End Function

        Public Sub CADListingDelete(ByVal SessionGuid As String, _
                                    ByVal tnContractListingID As Integer, _
                                    Optional ByVal tblnNewRecord As Boolean = False)

            Dim lobjDataBase As New Database("p_obj_contract_detailedlisting_cadlisting_delete", _
                ConnectString, True)
            lobjDataBase.Add("@username", UserName)
            lobjDataBase.Add("@ID", tnContractListingID)
            lobjDataBase.Add("@New", tblnNewRecord)
            lobjDataBase.Add("@SessionGuid", SessionGuid)

            Dim objDataSet As DataSet = CType(lobjDataBase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Sub

        ''' <summary>
        ''' Sends the caller's pending edits, with item IDs from NewItems merged in, to the
        ''' revalidate procedure for one contract. The user-revalidate flag is passed through
        ''' unchanged. Both ByRef arguments are only read. pobjDataSet keeps its own values and
        ''' pending row states after the call.
        ''' </summary>
        Public Sub CADListingRevalidateMarks(ByVal SessionGuid As String, _
                                             ByVal pintContractID As Integer, _
                                             ByRef pobjDataSet As System.Data.DataSet, _
                                             ByVal pblnUserRevalidate As Boolean, _
                                             ByRef NewItems As System.Data.DataTable)

            ' GetChanges returns Nothing when no row has changed, and an empty copy of the caller's
            ' set takes its place so the call below still goes ahead. Only changed rows are serialized, unlike
            ' CADListingParse, which sends the whole DataSet. Edits below touch this copy, not
            ' pobjDataSet.
            Dim ldatChanges As DataSet = pobjDataSet.GetChanges()
            If ldatChanges Is Nothing Then ldatChanges = pobjDataSet.Clone()

#Region " -- Items Added Automatically, between Database Calls -- "
            ' A Nothing NewItems skips the merge, and the changed rows are sent as they are.
            If Not NewItems Is Nothing Then
                ' The column is added to the copy only when NewItems carries it and the copy lacks
                ' it. Then GetXml writes it for every row, with values only where a match below
                ' fills them in.
                If Not ldatChanges.Tables(0).Columns.Contains("CDCLID_BasedOff") AndAlso NewItems.Columns.Contains("CDCLID_BasedOff") Then
                    ldatChanges.Tables(0).Columns.Add("CDCLID_BasedOff", GetType(Integer))
                End If
                ' Each NewItems row is matched to changed rows by ContractDetailedCADListingID.
                ' For example, ID 42 gives the filter "ContractDetailedCADListingID=42". A
                ' NewItems row with no matching changed row is skipped. When the copy came from
                ' Clone it has no rows, so nothing matches and NewItems has no effect.
                For Each ldrNewRow As System.Data.DataRow In NewItems.Rows
                    Dim larrDataRows() As System.Data.DataRow = _
                        ldatChanges.Tables(0).Select("ContractDetailedCADListingID=" & _
                                                     ldrNewRow("ContractDetailedCADListingID").ToString)
                    Dim lintIndex As Integer = 0
                    ' Every matching row is updated, not just the first, so duplicates sharing one
                    ' ID all take the same ItemID.
                    While lintIndex < larrDataRows.Length
                        Dim ldrRow As DataRow = larrDataRows(lintIndex)
                        ldrRow("ItemID") = ldrNewRow("ItemID")
                        ' This check passes when the column existed in both sets or was added
                        ' above. If NewItems lacks the column, only ItemID is copied.
                        If ldatChanges.Tables(0).Columns.Contains("CDCLID_BasedOff") AndAlso NewItems.Columns.Contains("CDCLID_BasedOff") Then
                            ldrRow("CDCLID_BasedOff") = ldrNewRow("CDCLID_BasedOff")
                        End If
                        lintIndex += 1
                    End While
                Next
            End If
#End Region

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revalidatemark", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            ' The XML is built from the edited copy, so the merged ItemID and CDCLID_BasedOff
            ' values reach the procedure but never the caller's DataSet.
            lobjDatabase.Add("@XML", ldatChanges.GetXml())
            lobjDatabase.Add("@contractid", pintContractID)
            lobjDatabase.Add("@UserRevalidate", pblnUserRevalidate)
            lobjDatabase.Add("@SessionGuid", SessionGuid)


            lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' Loads marks for the contract and session. When a revision DataSet is given, it also
        ''' sends a filtered XML of its rows plus the ignore flags. Without one, only the four base
        ''' parameters are added and the XML and flag parameters are left off the command entirely.
        ''' </summary>
        Public Sub CADListingLoadMarks(ByVal pintContractID As Integer, _
                                       ByVal SessionGUID As String, _
                                       Optional ByRef pobjRevisionDataset As DataSet = Nothing, _
                                       Optional ByVal IgnoreNewItems As Boolean = False, _
                                       Optional ByVal IgnoreChangeItems As Boolean = False, _
                                       Optional ByVal IgnoreRemoveItems As Boolean = False, _
                                       Optional ByVal RemoveInvalidRevisedMarks As Boolean = False, _
                                       Optional ByVal pintPersistCrossReferences As Integer = 1)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_load_marks", ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)
            lobjDatabase.Add("@PersistCrossReferences", pintPersistCrossReferences)

            If Not pobjRevisionDataset Is Nothing Then

                ' Clone is taken first and copies only the schema, so the XML set starts empty and
                ' holds only rows imported below.
                Dim lobjRevisionXMLDataSet As DataSet = pobjRevisionDataset.Clone()
                ' AcceptChanges commits the caller's DataSet in place. Pending row states are
                ' cleared, and rows marked Deleted are removed before the Select, so deleted rows
                ' can never be sent.
                pobjRevisionDataset.AcceptChanges()
                ' Only rows whose Ignore column equals 1 are candidates for the XML.
                Dim larrDataRows As DataRow() = pobjRevisionDataset.Tables(0).Select("Ignore=1")
                For Each ldrDataRow As DataRow In larrDataRows
                    ' A row is dropped when its RevisionStatus matches a category the caller chose
                    ' to ignore: 0 with IgnoreNewItems, 1 with IgnoreChangeItems, 2 with
                    ' IgnoreRemoveItems. For example, a row with status 1 is dropped when
                    ' IgnoreChangeItems is True and imported when it is False. Any other status
                    ' value is always imported.
                    If Not (IgnoreNewItems And ldrDataRow.Item("RevisionStatus") = 0) _
                    AndAlso Not (IgnoreChangeItems And ldrDataRow.Item("RevisionStatus") = 1) _
                    AndAlso Not (IgnoreRemoveItems And ldrDataRow.Item("RevisionStatus") = 2) Then
                        lobjRevisionXMLDataSet.Tables(0).ImportRow(ldrDataRow)
                    End If
                Next
                ' Forces a full garbage collection and blocks until pending finalizers finish,
                ' before the XML string is built.
                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' The flags are sent alongside the filtered XML, so the procedure receives both
                ' the remaining rows and which categories were left out.
                lobjDatabase.Add("@XML", lobjRevisionXMLDataSet.GetXml())
                lobjDatabase.Add("@IgnoreNewItems", IgnoreNewItems)
                lobjDatabase.Add("@IgnoreChangeItems", IgnoreChangeItems)
                lobjDatabase.Add("@IgnoreRemoveItems", IgnoreRemoveItems)
                lobjDatabase.Add("@RemoveInvalidRevisedMarks", RemoveInvalidRevisedMarks)

            End If

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Returns the procedure's result sets. The two Booleans are passed through without being
        ''' read here.
        ''' </summary>
        Public Function CADListingLoadMarkItems(ByVal pintContractID As Integer, _
                                                ByVal SessionGUID As String, _
                                                ByVal ReturnMarkItems As Boolean, _
                                                ByVal HoldMarksWhenNewMarkItemDoesNotImport As Boolean) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_load_markitems", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@ReturnMarkItems", ReturnMarkItems)
            lobjDatabase.Add("@HoldMarksWhenNewMarkItemDoesNotImport", HoldMarksWhenNewMarkItemDoesNotImport)
            lobjDatabase.Add("@SessionGUID", SessionGUID)


            Dim lLoadMarkItems As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Renames only when exactly one table comes back. With any other count, the tables
            ' keep whatever names the Database wrapper gave them.
            If lLoadMarkItems.Tables.Count = 1 Then
                lLoadMarkItems.Tables(0).TableName = "SourceItems"
            End If

            Return lLoadMarkItems

        End Function

        Public Sub CADListingLoadPhaseLots(ByVal pintContractID As Integer, ByVal SessionGUID As String)
            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_load_phase_lots", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Unlike most flags in this class, cross-reference persistence and invalid-mark handling
        ''' are Integers, defaulting to 1 and 0. The procedure's scalar is returned through CInt.
        ''' </summary>
        Public Function CADListingLoadUpdateTotals(ByVal pintContractID As Integer, _
                                                   ByVal SessionGUID As String, _
                                                   Optional ByVal pintPersistCrossReferences As Integer = 1, Optional ByVal pintIgnoreInvalidMarks As Integer = 0) As Integer

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_load_update_totals", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@PersistCrossReferences", pintPersistCrossReferences)
            lobjDatabase.Add("@IgnoreInvalidMarks", pintIgnoreInvalidMarks)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            Return CInt(lobjDatabase.Execute(Database.ResultType.Scalar, False, True))

        End Function

#Region " --- Contract Listing Revisions methods are no longer TRANSACTIONED --- "

        ''' <summary>
        ''' CByte raises an OverflowException if the scalar falls outside 0 to 255. A result of 300,
        ''' for example, fails here instead of being truncated.
        ''' </summary>
        Public Function CADListingGetRevisions_Prepare(ByVal pintContractID As Integer, _
                                                       ByVal SessionGUID As String) As Byte

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_prepare", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            Return CByte(lobjDatabase.Execute(Database.ResultType.Scalar, False, True))

        End Function

        ''' <summary>
        ''' This method and the ChangeItems, RemoveItems and Status methods below each run one
        ''' procedure and return nothing. They share only the contract ID and session key with
        ''' CADListingGetRevisions_Results, which is where output comes back.
        ''' </summary>
        Public Sub CADListingGetRevisions_NewItems(ByVal pintContractID As Integer, _
                                                   ByVal SessionGUID As String)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_new_items", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub CADListingGetRevisions_ChangeItems(ByVal pintContractID As Integer, _
                                                      ByVal SessionGUID As String)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_change_items", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub CADListingGetRevisions_RemoveItems(ByVal pintContractID As Integer, _
                                                      ByVal SessionGUID As String)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_remove_items", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub CADListingGetRevisions_Status(ByVal pintContractID As Integer, _
                                                 ByVal SessionGUID As String)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_status_items", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Expects at least five result sets and renames them by position. The relation below then
        ''' looks tables up by those new names, so the renaming must come first.
        ''' </summary>
        Public Function CADListingGetRevisions_Results(ByVal tnContractID As Integer, ByVal SessionGUID As String) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_result_items", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", tnContractID)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lobjDataSet.Tables(0).TableName = "ContractDetailedCADListing"
            lobjDataSet.Tables(1).TableName = "RecordTypeCounts"
            lobjDataSet.Tables(2).TableName = "NestedMarkItems"
            lobjDataSet.Tables(3).TableName = "ProductionWorkOrder"
            lobjDataSet.Tables(4).TableName = "ProductionWorkOrderContract"
            ' The last argument, False, makes the relation add no unique or foreign-key
            ' constraints. Contract rows whose ProductionWorkOrderID has no parent row, and
            ' duplicate parent IDs, are both accepted. Both columns must exist with compatible
            ' types, or Add raises an exception.
            lobjDataSet.Relations.Add("ItemSource", _
             lobjDataSet.Tables("ProductionWorkOrder").Columns("ProductionWorkOrderID"), _
             lobjDataSet.Tables("ProductionWorkOrderContract").Columns("ProductionWorkOrderID"), _
             False)

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Both hold options are passed through as they are, with the contract and session keys. No
        ''' result is returned.
        ''' </summary>
        Public Sub CADListingRemoveMarkItems(ByVal pintContractID As Integer, _
                                             ByVal SessionGUID As String, _
                                             ByVal pblnHoldMarkItems As Boolean, _
                                             ByVal HoldRemovedSiblingMarkItems As Boolean)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_remove", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@HoldMarkItems", pblnHoldMarkItems)
            lobjDatabase.Add("@HoldRemovedSiblingMarkItems", HoldRemovedSiblingMarkItems)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Here the cross-reference setting is a Boolean, whereas CADListingLoadMarks and
        ''' CADListingLoadUpdateTotals pass an Integer for the same parameter name.
        ''' </summary>
        Public Sub CADListingReviseMarkItems(ByVal pintContractID As Integer, _
                                             ByVal SessionGUID As String, _
                                             ByVal pintPersistCrossReferences As Boolean, _
                                             ByVal HoldRevisedSiblingMarkItems As Boolean)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_revised_items_revise", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@PersistCrossReferences", pintPersistCrossReferences)
            lobjDatabase.Add("@HoldRevisedSiblingMarkItems", HoldRevisedSiblingMarkItems)
            lobjDatabase.Add("@SessionGUID", SessionGUID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' The DataSet is named from TableAlias1, which gives "ContractListingObject" outside the
        ''' user-field overrides. Its tables keep the wrapper's names.
        ''' </summary>
        Public Function GetDrawings(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_drawings", _
                ConnectString, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Passes a source mark ID and a target listing ID. The copy itself happens in the
        ''' procedure, and nothing is returned.
        ''' </summary>
        Public Sub CopyMark(ByVal pintFromMarkID As Integer, _
                            ByVal pintToContractListingID As Integer)

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_copy_mark", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@FromContractMarkID", pintFromMarkID)
            lobjDatabase.Add("@ToContractListingID", pintToContractListingID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub


        ''' <summary>
        ''' Takes the same source and target listing IDs as a copy, plus a drawing name, and returns
        ''' the procedure's result sets under the shared DataSet name.
        ''' </summary>
        Public Function CopyDrawingsSearch(ByVal pintFromContractListingID As Integer, _
                                           ByVal pintToContractListingID As Integer, _
                                           ByVal pstrDrawingName As String) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_copy_drawing_search", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@FromContractListingID", pintFromContractListingID)
            lobjDatabase.Add("@ToContractListingID", pintToContractListingID)
            lobjDatabase.Add("@DrawingName", pstrDrawingName)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarks(ByVal pintContractListingID As Integer, _
                                 Optional ByVal pintContractDrawingID As Integer = 0, _
                                 Optional ByVal pblnDisplayPhases As Boolean = False, _
                                 Optional ByVal DisplayInstances As Boolean = False, _
                                 Optional ByVal DisplayBlackFlagInstances As Boolean = False) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_marks", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)
            lobjDatabase.Add("@ContractDrawingid", pintContractDrawingID)

            If pblnDisplayPhases = True Then
                lobjDatabase.Add("@DisplayPhases", 1)
            End If

            If DisplayInstances = True Then
                lobjDatabase.Add("@DisplayInstances", 1)
            End If

            If DisplayBlackFlagInstances = True Then
                lobjDatabase.Add("@DisplayBlackFlagInstances", 1)
            End If

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"
            ' Only the first table is renamed to Marks. Any further tables keep the wrapper's
            ' names.
            lobjDataSet.Tables(0).TableName = "Marks"

            Return lobjDataSet

        End Function

        Public Function GetMarkItems(ByVal pintContractMarkID As Integer, _
                                     Optional ByVal MarkGUID As Guid = Nothing, _
                                     Optional ByVal DisplayBlackFlagInstances As Boolean = False) As DataSet

            'gets the complete markitem list for the provided contractmark
            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_markitems", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractMarkID)

            ' MarkGUID defaults to Nothing, which for a Guid is Guid.Empty. The parameter is
            ' therefore sent only when the caller supplies a non-empty Guid.
            If MarkGUID <> Guid.Empty Then
                lobjDatabase.Add("@MarkGUID", MarkGUID)
            End If

            If DisplayBlackFlagInstances = True Then
                lobjDatabase.Add("@DisplayBlackFlagInstances", 1)
            End If

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"
            lobjDataSet.Tables(0).TableName = "MarkItems"

            Return lobjDataSet

        End Function

        Public Function GetListingTotals(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_totals", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Overload choice follows the argument's type. An Integer variable picks the listing
        ''' overload above, so contract-level totals need a Long, for example CLng(contractID).
        ''' </summary>
        Public Function GetListingTotals(ByVal pintContractID As Long) As DataSet
            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_totals", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet
        End Function

#Region "Contract Listing On Hold Marks"
        ''' <summary>
        ''' Unlike most getters here, this one and the next return the DataSet without setting
        ''' DataSetName.
        ''' </summary>
        Public Function GetCompletedContractListingInventoryAtSite(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_marks_at_site", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDataSet

        End Function

        Public Function GetContractListingAllocatedInventory(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_allocated_items_in_inventory", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' The listing ID goes to the on-hold procedure, and the result is named from TableAlias1
        ''' like the other getters.
        ''' </summary>
        Public Function GetMarksOnHold(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_cadlisting_get_marks_onhold", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function
#End Region

        'gets the list of marks currently assigned to a production stage
        Public Function GetMarksAtProductionStage(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_marks_at_production_stage", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        'gets the list of markitems currently assigned to a production stage
        Public Function GetMarkItemsAtProductionStage(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_markitems_at_production_stage", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        'gets the list of marks that are assigned to a production process
        Public Function GetMarksAtProductionProcess(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_marks_at_production_process", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        'gets the list of marks that are being invoiced out to a client
        Public Function GetMarksInvoiced(ByVal pintContractID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_salesinvoice_getcontractmarks", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDataSet

        End Function

        'gets the list of markitems that belong to a production processes
        Public Function GetMarkItemsAtProductionProcess(ByVal pintContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_markitems_at_production_process", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarkItemsByUnit(ByVal pintContractListingID As Integer, _
                                           ByVal pType As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_markitem_at_units", _
                ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintContractListingID)
            lobjDatabase.Add("@Type", pType)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Takes a contract ID, not a listing ID. The item type is an Int16, and the DataSet name
        ''' is left unset.
        ''' </summary>
        Public Function GetContractItems(ByVal ContractID As Integer, _
                                         ByVal pintItemTypeID As Int16) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_contractitems", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", ContractID)
            lobjDatabase.Add("@ItemTypeID", pintItemTypeID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDataSet

        End Function

#Region "User Field Overriding"

        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet

            ' TableAlias1 is shared instance state. The base user-field methods read it, and the
            ' methods here name their DataSets from it. Each override sets it back to
            ' ContractListing after the base call.
            TableAlias1 = "ContractDetailedListing"

            ' Assigning to the function name sets the return value. The function still runs the
            ' reset on the next line before returning it.
            GetUserFieldData = MyBase.GetUserFieldData(pIntID)

            TableAlias1 = "ContractListing"

        End Function

        Public Overrides Function GetUserFields() As DataSet

            TableAlias1 = "ContractDetailedListing"

            GetUserFields = MyBase.GetUserFields()

            TableAlias1 = "ContractListing"

        End Function

        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, _
                                                 ByVal objDataSet As DataSet)

            TableAlias1 = "ContractDetailedListing"

            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)

            TableAlias1 = "ContractListing"

        End Sub

        Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)

            TableAlias1 = "ContractDetailedListing"

            MyBase.UpdateUserFields(objDataSet)

            TableAlias1 = "ContractListing"

        End Sub

        ''' <summary>
        ''' Returns the same value that the overrides switch TableAlias1 to, not the default alias
        ''' set in the constructor.
        ''' </summary>
        Public Overrides ReadOnly Property GetBusinessObjectName() As String
            Get
                Return "ContractDetailedListing"
            End Get
        End Property

#End Region

        Public Function GetAllListedMarkItems(ByVal ContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_all_listed_markitems", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"
            ' The first table gets the same name, MarkItems, as in GetMarkItems, so code reading
            ' that table works with either method's result.
            lobjDataSet.Tables(0).TableName = "MarkItems"

            Return lobjDataSet

        End Function

        Public Function GetMarksAtProductionLocation(ByVal ContractListingID As Integer, _
                                                     Optional ByVal SubContractorsOnly As Boolean = False) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_production_locations", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)
            lobjDatabase.Add("@WorkOrderTypeID", 2)
            lobjDatabase.Add("@SubContractorsOnly", SubContractorsOnly)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarkItemsAtProductionLocation(ByVal ContractListingID As Integer, _
                                                         Optional ByVal SubContractorsOnly As Boolean = False) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_production_locations", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)
            lobjDatabase.Add("@WorkOrderTypeID", 3)
            lobjDatabase.Add("@SubContractorsOnly", SubContractorsOnly)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarksByDocumentDrawingStatus(ByVal ContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_document_status", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)
            lobjDatabase.Add("@ListingTypeID", 1)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarkItemsByDocumentDrawingStatus(ByVal ContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_document_status", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)
            lobjDatabase.Add("@ListingTypeID", 2)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

        Public Function GetMarksBySiteDeliveryNote(ByVal ContractListingID As Integer) As DataSet

            Dim lobjDatabase As New Database("p_obj_contract_detailedlisting_get_marks_on_delivery_notes", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", ContractListingID)

            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            Return lobjDataSet

        End Function

    End Class

End Namespace
