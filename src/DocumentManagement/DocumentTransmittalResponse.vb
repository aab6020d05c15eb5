Imports System.Collections.Generic
Namespace DocumentManagement
Public Class DocumentTransmittalResponse
    Inherits VelveTra.Base.BaseBusinessObject

    Private mTransmittalID As Integer = 0

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, ByVal tIntTransmittalID As Integer)
        MyBase.New(tstrUserName, tstrConnectString)
        mTransmittalID = tIntTransmittalID

        'Define base properties.
        TableAlias1 = "DocumentTransmittalResponse"
        TableAlias2 = "DocumentTransmittalResponse_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAliasSearch = ""

        StoredProcInsert = "p_obj_document_transmittal_response_insert"
        StoredProcUpdate = "p_obj_document_transmittal_response_update"
        StoredProcDelete = "p_obj_document_transmittal_response_delete"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_document_transmittal_response_getbyid"

        StoredProcImport = ""
        StoredProcExport = ""
        StoredProcDeleteByID = "p_obj_document_transmittal_response_deletebyid"
    End Sub

    ''' <summary>
    ''' Retrieves one full record along with all mapped metadata based upon the
    ''' unique ID value 'tintEntityID'.  This overrides the base GetByID which will
    ''' only bring back the initial table.
    ''' </summary>
    ''' <param name="tintEntityID">
    ''' Calls will specify which specific EntityID is being retrieved from
    ''' the entity list.
    ''' </param>
    ''' <param name="tblnCancelRecentlyUsed">
    ''' If true, the 'cancel recent view' option will be used.
    ''' </param>
    ''' <param name="strRunAsUser">If supplied, will 'become' the passed user account prior to pulling the item. If omitted, does not change run-as-user.</param>
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet

        ' The constructor always sets this name, so the exception is only reached if the property
        ' is cleared afterwards.
        If StoredProcGetByID = "" Then
            Throw New Exception("This object does not support GetByID functionality")
        Else
            ' As in the base GetByID, the lookup runs as strRunAsUser when one is given.
            If strRunAsUser = "" Then strRunAsUser = UserName
            objDatabase = New VelveTra.Support.Database(StoredProcGetByID, ConnectString, True)
            objDatabase.Add("@username", strRunAsUser)
            objDatabase.Add("@id", tintEntityID)
            ' This parameter is the reason for the override: every lookup is scoped by the
            ' transmittal given to the constructor.
            objDatabase.Add("@TransmittalID", mTransmittalID)

            'Add the parameter to cancel recently user status.
            If tblnCancelRecentlyUsed = True Then
                objDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
            ' With the alias set in the constructor this gives DocumentTransmittalResponseObject.
            objDataSet.DataSetName = TableAlias1 & "Object"

            'Rename all of the tables inside of the dataset to a valid value.  This DB call actually
            'has the same default name for both tables, so adding minor code here (goal was no
            'extra DB calls) to check for and fixed duplicate table names.
            RenameDataTables(objDataSet)
            Return objDataSet
        End If
    End Function

End Class
End Namespace
