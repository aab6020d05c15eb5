Option Strict Off

Imports System
Imports VelveTra.Support
Imports VelveTra.Base

Namespace ContractManagement
    ''' <summary>
    ''' Contract with phases, invoice schedule and totals, plus site and off-site addresses, each
    ''' with contacts.
    ''' </summary>
    Public Class Contract
        Inherits BaseBusinessObject

#Region " Constructors "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            ' The aliases come in pairs of a table and its _Meta twin, except
            ' ContractInvoiceTotals and the search alias. GetByID looks up tables named like
            ' aliases 8, 10, 12 and 14, and GetByIDLight names its tables like aliases 1, 3, 5 and
            ' 7, so the same names appear whichever way a contract is loaded.
            TableAlias1 = "Contract"
            TableAlias2 = "Contract_Meta"
            TableAlias3 = "ContractPhase"
            TableAlias4 = "ContractPhase_Meta"
            TableAlias5 = "ContractInvoiceSchedule"
            TableAlias6 = "ContractInvoiceSchedule_Meta"
            TableAlias7 = "ContractInvoiceTotals"
            TableAlias8 = "Address"
            TableAlias9 = "Address_Meta"
            TableAlias10 = "Contact"
            TableAlias11 = "Contact_Meta"
            TableAlias12 = "OffSiteAddress"
            TableAlias13 = "OffSiteAddress_Meta"
            TableAlias14 = "OffSiteContact"
            TableAlias15 = "OffSiteContact_Meta"
            TableAliasSearch = "Contract"

            ' These p_obj_Contract_* names are handed to the base class; the public functions
            ' below build their own Database calls with other procedure names and do not go
            ' through them.
            StoredProcInsert = "p_obj_Contract_insert"
            StoredProcUpdate = "p_obj_Contract_update"
            StoredProcDelete = "p_obj_Contract_delete"
            StoredProcSearch = "p_obj_Contract_search"
            StoredProcGetByID = "p_obj_Contract_getbyid"
            StoredProcDeleteByID = "p_obj_Contract_deletebyid"
        End Sub
#End Region

#Region " Overrides "
        ''' <summary>
        ''' Adds parent-child relations after loading. The four tables and their key columns must
        ''' exist, or Add throws.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            Dim lobjDS As DataSet
            ' Relations are added only after the base load returns, so every table the two Add
            ' calls name must already be in this DataSet. Otherwise the Tables lookup yields
            ' Nothing and the Columns call on it throws.
            lobjDS = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
            ' Add creates constraints by default. A duplicate AddressID in Address, or a Contact
            ' whose AddressID has no matching address, throws here.
            lobjDS.Relations.Add("Contact", lobjDS.Tables("Address").Columns("AddressID"), lobjDS.Tables("Contact").Columns("AddressID"))
            ' Off-site contacts link through their AddressID column to OffSiteAddressID.
            lobjDS.Relations.Add("OffSiteContact", lobjDS.Tables("OffSiteAddress").Columns("OffSiteAddressID"), lobjDS.Tables("OffSiteContact").Columns("AddressID"))
            ' The caller gets the DataSet with both relations in place. From an Address row,
            ' GetChildRows("Contact") then returns the contacts that share its AddressID, and the
            ' same works for "OffSiteContact".
            Return lobjDS
        End Function
#End Region

#Region " Public Functions "
        ''' <summary>
        ''' Does not send a user name. Tables are named by position, so the procedure must return at
        ''' least four result sets in this order.
        ''' </summary>
        Public Function GetByIDLight(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            lobjData = New Database("p_sup_contract_getbyid", ConnectString, True)
            lobjData.Add("@id", pintContractID)
            ' The same Execute flags are used by every call in this class, so this result comes
            ' back the same way as the others even though the procedure is a p_sup_ one.
            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' Renaming makes the tables reachable by the same names that GetByID and the
            ' constructor aliases use. Any fifth or later result set keeps its default name.
            lobjDS.Tables(0).TableName = "Contract"
            lobjDS.Tables(1).TableName = "ContractPhase"
            lobjDS.Tables(2).TableName = "ContractInvoiceSchedule"
            lobjDS.Tables(3).TableName = "ContractInvoiceTotals"

            Return lobjDS

        End Function

        Public Function GetContractPhases(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' The procedure receives both the user name and the contract ID. The DataSet it
            ' returns has the shape UpdateContractPhases serializes.
            lobjData = New Database("p_obj_contract_phase_getbyid", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Only the first result set is named; any others keep their default names.
            lobjDS.Tables(0).TableName = "ContractPhase"

            Return lobjDS

        End Function

        ''' <summary>
        ''' Sends all phases as one XML document. A null scalar result cannot be converted by CInt
        ''' and throws.
        ''' </summary>
        Public Function UpdateContractPhases(ByVal pobjDataSet As DataSet) As Integer
            Dim lobjData As Database
            Dim lintResult As Integer
            lobjData = New Database("p_obj_contract_phase_update", ConnectString, True)
            lobjData.Add("@UserName", UserName)
            ' GetXml writes current values only, with no row state or schema, so the XML alone
            ' cannot tell added rows from modified ones. A Nothing DataSet throws here, before
            ' anything reaches the database.
            lobjData.Add("@XML", pobjDataSet.GetXml)
            ' The scalar is returned to the caller as it is, and nothing here checks it against a
            ' success value.
            lintResult = CInt(lobjData.Execute(Database.ResultType.Scalar, False, True))
            Return lintResult
        End Function
        Public Function GetContractLots(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' This overload sends no @PhaseID. The procedure's own handling of a missing phase
            ' decides whether lots from every phase come back.
            lobjData = New Database("p_obj_contract_get_Lots", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        Public Function GetContractLots(ByVal pintContractID As Integer, ByVal pintPhaseID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            lobjData = New Database("p_obj_contract_get_Lots", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)
            ' This is the only difference from the one-argument overload. Both call
            ' p_obj_contract_get_Lots and leave the result tables unnamed.
            lobjData.Add("@PhaseID", pintPhaseID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        ''' <summary>
        ''' Returns the procedure's result sets with their default table names.
        ''' </summary>
        Public Function GetContractNestResults(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' Only the user name and the contract ID are sent, so any narrowing by phase or lot
            ' has to be done by the caller on the returned rows.
            lobjData = New Database("p_obj_contract_get_NestResult", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        Public Function GetContractBatches(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' Batch rows come back unnamed. The ContractBatch class below handles updating and
            ' loading a single batch through its own procedures.
            lobjData = New Database("p_obj_contract_get_Batches", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        ''' <summary>
        ''' Narrows marks by contract, phase and lot together.
        ''' </summary>
        Public Function GetContractMarkPhaseLotMarks(ByVal pintContractID As Integer, ByVal pintPhaseID As Integer, ByVal pintLotID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' All three IDs are always sent, so there is no overload that leaves phase or lot open
            ' as there is for GetContractLots.
            lobjData = New Database("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarks", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)
            lobjData.Add("@PhaseID", pintPhaseID)
            lobjData.Add("@LotID", pintLotID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        ''' <summary>
        ''' True only when the first row's HasLines equals 1. No result set, or no rows, gives
        ''' False. The comparison is late bound under Option Strict Off.
        ''' </summary>
        Public Function CheckPhaseHasMarks(ByVal pintPhaseID As Integer) As Boolean
            Dim lobjDatabase As Database
            Dim lobjDataSet As DataSet
            lobjDatabase = New Database("p_obj_contract_phase_hasmarks", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@PhaseID", pintPhaseID)
            ' Only the first result set and its first row are read. Any further rows or tables are
            ' ignored.
            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            If (lobjDataSet.Tables.Count > 0) Then
                If (lobjDataSet.Tables(0).Rows.Count > 0) Then
                    ' For example, a HasLines of 1 returns True, while 0 or 2 returns False. If
                    ' the first table has no HasLines column, DataRow.Item throws
                    ' ArgumentException instead of returning False.
                    If (lobjDataSet.Tables(0).Rows(0).Item("HasLines") = 1) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Same filters as GetContractMarkPhaseLotMarks, returning item rows.
        ''' </summary>
        Public Function GetContractMarkPhaseLotMarkItems(ByVal pintContractID As Integer, ByVal pintPhaseID As Integer, ByVal pintLotID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet

            ' This takes the same parameters in the same order as the marks call. Only the
            ' procedure name differs, so the two results can be matched on the same contract,
            ' phase and lot.
            lobjData = New Database("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarkItems", ConnectString, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@id", pintContractID)
            lobjData.Add("@PhaseID", pintPhaseID)
            lobjData.Add("@LotID", pintLotID)

            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDS
        End Function

        Public Function GetContractChildItems(ByVal pintContractID As Integer) As DataSet
            Dim lobjData As Database
            Dim lobjDS As DataSet
            lobjData = New Database("p_obj_contract_getchildobject_ids", ConnectString, True)
            lobjData.Add("@username", UserName)
            ' This call names the contract parameter @ContractID, where most calls in this class
            ' use @id. A copy of this code for another procedure must use the name that procedure
            ' expects.
            lobjData.Add("@ContractID", pintContractID)
            lobjDS = CType(lobjData.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Return lobjDS
        End Function

        Public Function GetContractReports(ByVal pintModuleID As Integer, ByVal pintContractID As Integer, ByVal pBlnMyReports As Boolean) As DataSet
            Dim lobjDatabase As Database
            Dim lobjDataSet As DataSet
            lobjDatabase = New Database("p_obj_contract_getreports", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ModuleID", pintModuleID)
            lobjDatabase.Add("@ContractID", pintContractID)
            ' The Boolean goes to the procedure unchanged. What "my reports" limits the list to is
            ' decided by the procedure, not here.
            lobjDatabase.Add("@MyReports", pBlnMyReports)
            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Return lobjDataSet
        End Function

        Public Function GetContractReportsModules(ByVal pintContractID As Integer, ByVal pBlnMyReports As Boolean) As DataSet
            Dim lobjDatabase As Database
            Dim lobjDataSet As DataSet
            ' The contract and MyReports filters match GetContractReports, but @ModuleID is not
            ' sent. A ModuleID taken from this result can be passed to that call.
            lobjDatabase = New Database("p_obj_contract_getreportmodules", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@MyReports", pBlnMyReports)
            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Return lobjDataSet
        End Function

        ''' <summary>
        ''' Returns the check result unchanged; the caller decides whether archiving may go ahead.
        ''' </summary>
        Public Function CheckIfCanArchive(ByVal pintContractID As Integer) As DataSet

            Dim lobjDatabase As Database
            Dim lobjDataSet As DataSet

            lobjDatabase = New Database("p_obj_contract_archive_checkcanarchive", ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", pintContractID)
            ' The DataSet is returned without reading any of its tables, so the caller has to
            ' check both the table count and the row count before using it.
            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            Return lobjDataSet

        End Function

        ''' <summary>
        ''' Any scalar result is discarded.
        ''' </summary>
        Public Sub Archive(ByVal pintContractID As Integer)

            Dim lobjDatabase As Database

            ' Nothing here calls CheckIfCanArchive first. Whether the check runs before archiving
            ' depends on the order the caller uses.
            lobjDatabase = New Database("p_obj_contract_archive", Me.ConnectString, True)
            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@ID", pintContractID)
            ' The Scalar result type is requested, but its value is dropped. Failures show up only
            ' as exceptions thrown by Execute.
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Reverses Archive for the same ID, and any result is discarded.
        ''' </summary>
        Public Sub UnArchive(ByVal pintContractID As Integer)

            Dim lobjDatabase As Database

            ' The parameters match Archive, so the same contract ID and user name go to both
            ' procedures.
            lobjDatabase = New Database("p_obj_contract_unarchive", Me.ConnectString, True)
            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@ID", pintContractID)
            ' As with Archive, the scalar is discarded, so success cannot be read from a return
            ' value.
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Batch object limited to update and get-by-id. The insert, delete, search and delete-by-id
    ''' names are empty.
    ''' </summary>
    Public Class ContractBatch
        Inherits BaseBusinessObject

#Region " Constructors "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "ContractBatch"
            Me.TableAlias2 = "ContractBatch_Meta"
            ' Only the first four aliases and the search alias are assigned. Aliases 3 and 4 are
            ' set to empty strings, and the higher-numbered aliases are not set here.
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""
            Me.TableAliasSearch = "ContractBatch"

            Me.StoredProcInsert = ""
            ' Update and get-by-id are the only two operations given procedure names. The other
            ' four are left as empty strings, as the class summary notes.
            Me.StoredProcUpdate = "p_obj_contract_batch_update"
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_contract_batch_getbyid"
            Me.StoredProcDeleteByID = ""
        End Sub
#End Region

    End Class
End Namespace
