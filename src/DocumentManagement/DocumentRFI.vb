Imports System.Collections.Generic
Namespace DocumentManagement
''' <summary>
''' Custom Module functionality for Document Transmital/RFI.
''' </summary>
Public Class DocumentRFI
    Inherits VelveTra.Base.BaseBusinessObject

    ''' <summary>
    ''' Shares all six transmittal tables and both delete procedures with DocumentTransmittal. Only
    ''' insert, update, search, GetByID and the wizard use RFI-specific procedures.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        'Define base properties.
        TableAlias1 = "DocumentTransmittal"
        TableAlias2 = "DocumentTransmittal_Meta"
        TableAlias3 = "DocumentTransmittalRecipient"
        TableAlias4 = "DocumentTransmittalRecipient_Meta"
        TableAlias5 = "DocumentTransmittalDocument"
        TableAlias6 = "DocumentTransmittalDocument_Meta"
        TableAliasSearch = "DocumentTransmittal"

        StoredProcInsert = "p_obj_document_rfi_insert"
        StoredProcUpdate = "p_obj_document_rfi_update"
        ' Deletes go through the transmittal procedures, the same names that DocumentTransmittal
        ' sets.
        StoredProcDelete = "p_obj_document_transmittal_delete"
        StoredProcSearch = "p_obj_document_rfi_search"
        StoredProcGetByID = "p_obj_document_rfi_getbyid"

        StoredProcImport = ""
        StoredProcExport = ""
        StoredProcDeleteByID = "p_obj_document_transmittal_deletebyid"
    End Sub


    ''' <summary>
    ''' Returns a PendingWizrd Dataset used during transmittal creation.
    ''' </summary>
    ''' <param name="pOption">1 - Project Pending, 2 - Contact Pending. 3 - Outstanding</param>
    ''' <param name="pContactID">Specifies the ContactID if the pOption is 2</param>
    ''' <param name="pDocumentID">Specifices a document to search for.</param>
    ''' <returns>PendingWizard Dataset</returns>
    Public Function GetPendingTransmittal(ByVal pOption As Int32, ByVal pContactID As Int32, ByVal pDocumentID As Int32) As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        ' pContactID and pDocumentID are always sent, whatever pOption is. Per the summary, the
        ' contact ID only matters when pOption is 2.
        objDatabase = New VelveTra.Support.Database("p_obj_document_pending_transmittal_wizard", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@bytype", pOption)
        objDatabase.Add("@contactID", pContactID)
        objDatabase.Add("@documentID", pDocumentID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' This name becomes the root element if the caller serializes the result with GetXml or
        ' WriteXml.
        objDataSet.DataSetName = "PendingWizard"
        Return objDataSet
    End Function


    ''' <summary>
    ''' Returns a list of documents in the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    Public Function GetDocumentTransmittalDocuments(ByVal pintTransmittalID As Integer) As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_getdocument", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = "DocumentTransmittalDocument"
        Return objDataSet
    End Function


    ''' <summary>
    ''' Adds a document to the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentRevisionID">DocumentRevisionID to add</param>
    Public Sub AddDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_adddocument", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' Here @id carries the transmittal ID. The package, copy and distribution-list methods
        ' below use @id for the other ID instead.
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Adds a recipient to the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intContactID">ContactID to add</param>
    Public Sub AddDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_addrecipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Returns the main transmittal recipients
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    Public Function GetDocumentTransmittalRecipients(ByVal pintTransmittalID As Integer) As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_getrecipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = "DocumentTransmittalRecipient"
        Return objDataSet
    End Function


    ''' <summary>
    ''' Adds a document package and its members to the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentPackageID">Document Package ID</param>
    Public Sub AddDocumentTransmittalPackageRecipient(ByVal pintTransmittalID As Integer, ByVal intDocumentPackageID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_addpackage_recipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' @id is the package ID and the transmittal goes in @transmittalID. This is the reverse of
        ' the document and recipient methods above.
        objDatabase.Add("@id", intDocumentPackageID)
        objDatabase.Add("@transmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Adds a document package to the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentPackageID">Document Package ID</param>
    Public Sub AddDocumentTransmittalPackage(ByVal pintTransmittalID As Integer, ByVal intDocumentPackageID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_addpackage", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' Same layout as the package-recipient call: @id is the package and @transmittalID is the
        ' receiving transmittal.
        objDatabase.Add("@id", intDocumentPackageID)
        objDatabase.Add("@transmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Adds a transmittal copy to the main transmittal.
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentTransmittalID">Document Transmittal ID to add</param>
    Public Sub AddDocumentTransmittalCopy(ByVal pintTransmittalID As Integer, ByVal intDocumentTransmittalID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_addtransmittal", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' @id is the transmittal being added as a copy. pintTransmittalID is the transmittal that
        ' receives it.
        objDatabase.Add("@id", intDocumentTransmittalID)
        objDatabase.Add("@transmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Adds a copy recipient to the transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentTransmittalID">Document Transmittal ID to add</param>
    Public Sub AddDocumentTransmittalCopyRecipient(ByVal pintTransmittalID As Integer, ByVal intDocumentTransmittalID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_addtransmittal_recipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' The second argument is sent as @id and the receiving transmittal as @transmittalID, as
        ' in AddDocumentTransmittalCopy.
        objDatabase.Add("@id", intDocumentTransmittalID)
        objDatabase.Add("@transmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Deletes a DocumentRevision from the Transmittal.
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intDocumentRevisionID">DocumentRevisionID to delete</param>
    Public Sub DeleteDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_deletedocument", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Deleted a recipient from the Transmittal.
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="intContactID">Contact ID to delete</param>
    Public Sub DeleteDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_deleterecipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Toggles the contact as the team leader.
    ''' </summary>
    ''' <param name="pintTransmittalID"></param>
    ''' <param name="intContactID"></param>
    ''' <param name="intIsLeader"></param>
    Public Sub SetRecipientTeamLeader(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer, ByVal intIsLeader As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_set_teamleader", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)
        ' intIsLeader is passed through unchanged as @IsLeader.
        objDatabase.Add("@IsLeader", intIsLeader)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub



    ''' <summary>
    ''' Adds recipients to the list based on the DocumentDistributionList
    ''' </summary>
    ''' <param name="pintID">DocumentDistributionListID</param>
    ''' <param name="pintTransmittalID">DocumentTransmittalID</param>
    Public Sub AddDocumentDistributionListRecipient(ByVal pintID As Integer, ByVal pintTransmittalID As Integer)
        ' Argument order is list ID first, then transmittal ID, the reverse of the other Add
        ' methods. Both are Integer, so swapped arguments still compile.
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_add_distribution_recipient", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintID)
        objDatabase.Add("@transmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Returns all responses for a specific transmittal
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    Public Function GetTransmittalResponses(ByVal pintTransmittalID As Integer) As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_getresponses", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' This procedure takes @TransmittalID rather than the @id used by the other transmittal
        ' getters.
        objDatabase.Add("@TransmittalID", pintTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = "DocumentTransmittalResponses"
        Return objDataSet
    End Function


    ''' <summary>
    ''' Removes an outstanding pending once a transmittal is created
    ''' </summary>
    ''' <param name="pintTransmittalID">Document Transmittal ID</param>
    ''' <param name="pintDocumentRevisionID">Document Revision ID in question</param>
    ''' <param name="pRecipientID">Recipient ID in question</param>
    Public Sub RemoveOldPending(ByVal pintTransmittalID As Integer, ByVal pintDocumentRevisionID As Integer, ByVal pRecipientID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        ' Parameter names here are @DocumentTransmittalID and @RecipientID, not the @id and
        ' @ContactID used by the recipient calls above.
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_pending_done", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@DocumentTransmittalID", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", pintDocumentRevisionID)
        objDatabase.Add("@RecipientID", pRecipientID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Creates an RFI from the wizard.
    ''' </summary>
    ''' <param name="objDataSet">Table containing one RevisionID-ContactID per row.</param>
    Public Function CreateRFIFromWizard(ByVal objDataSet As DataSet, ByVal pName As String, ByVal pSentBy As Int32, ByVal pSubject As Object, ByVal pNotes As Object, ByVal pMulti As Integer, ByVal pFinal As Integer, ByVal pResponseMessageID As Integer, ByVal pResponseDate As Object, ByVal pIntContractID As Int32, Optional ByVal pFacilityID As Int32 = 0) As DataSet
        Dim objDatabase As VelveTra.Support.Database
        objDatabase = New VelveTra.Support.Database("p_obj_document_rfi_wizard", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' The whole dataset is serialized with GetXml, so its dataset, table and column names
        ' become the element names the procedure receives. Renaming any of them changes the XML it
        ' gets.
        objDatabase.Add("@xml", objDataSet.GetXml)
        objDatabase.Add("@name", pName)
        objDatabase.Add("@sentbyID", pSentBy)
        objDatabase.Add("@Subject", pSubject)
        objDatabase.Add("@Notes", pNotes)
        objDatabase.Add("@Multi", pMulti)
        objDatabase.Add("@Final", pFinal)
        objDatabase.Add("@ResponseMessageID", pResponseMessageID)
        ' Subject, notes and response date are typed Object and are passed on without conversion.
        objDatabase.Add("@ResponseDate", pResponseDate)
        objDatabase.Add("@ContractID", pIntContractID)
        ' @FacilityID is only sent for a positive ID. 0 (the default) or a negative value leaves
        ' the parameter out rather than sending it.
        If pFacilityID > 0 Then
            objDatabase.Add("@FacilityID", pFacilityID)
        End If
        ' Unlike the getters, no DataSetName is assigned here; the result keeps whatever name the
        ' call gives it.
        Return objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    End Function

    ''' <summary>
    ''' Set Transmittal as sent regardless of reason or response
    ''' </summary>
    ''' <param name="intDocumentTransmittalID"></param>
    Public Sub SetDocumentTransmittalAsSent(ByVal intDocumentTransmittalID As Integer)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_set_as_sent", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' Only @id is sent. SetTransmittalAsSent below uses the same procedure with a list instead
        ' of a single ID.
        objDatabase.Add("@id", intDocumentTransmittalID)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Update a list of transmittals via xml dataset where keyfield=DocumentTransmittalID
    ''' </summary>
    ''' <param name="objLookupDataSet">Dataset with the table of DocumentTransmittals and DocumentTransmittalIDs</param>
    Public Sub SetTransmittalAsSent(ByVal objLookupDataSet As DataSet)
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_document_transmittal_set_as_sent", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' @id is fixed at 0 and the IDs travel in @transmittals as the GetXml of the lookup
        ' dataset. Its table and column names are therefore what the procedure receives.
        objDatabase.Add("@id", 0)
        objDatabase.Add("@transmittals", objLookupDataSet.GetXml)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Implementing custom UserField settings in the Document RFI object.
    ''' </summary>
    ''' <param name="pIntID"></param>
    Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As System.Data.DataSet
        ' TableAlias1 is switched to DocumentRFI and not switched back. Later calls on this
        ' instance that read TableAlias1 see DocumentRFI until an Update user-field method resets
        ' it to DocumentTransmittal.
        TableAlias1 = "DocumentRFI"
        Return MyBase.GetUserFieldData(pIntID)
    End Function

    ''' <summary>
    ''' Implementing custom UserField settings in the Document RFI object.
    ''' </summary>
    Public Overrides Function GetUserFields() As System.Data.DataSet
        ' As in GetUserFieldData, the alias stays DocumentRFI after the call returns.
        TableAlias1 = "DocumentRFI"
        Return MyBase.GetUserFields()
    End Function

    ''' <summary>
    ''' Implementing custom UserField settings in the Document RFI object.
    ''' </summary>
    ''' <param name="tintEntityID"></param>
    ''' <param name="objDataSet"></param>
    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
        ' The alias is only reset to DocumentTransmittal if the base call returns normally; an
        ' exception leaves it at DocumentRFI.
        TableAlias1 = "DocumentRFI"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        TableAlias1 = "DocumentTransmittal"
    End Sub


    ''' <summary>
    ''' Implementing custom UserField settings in the Document RFI object.
    ''' </summary>
    ''' <param name="objDataSet"></param>
    Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
        ' Same switch and reset as UpdateUserFieldData. An exception from the base call leaves the
        ' alias at DocumentRFI.
        TableAlias1 = "DocumentRFI"
        MyBase.UpdateUserFields(objDataSet)
        TableAlias1 = "DocumentTransmittal"
    End Sub


End Class
End Namespace
