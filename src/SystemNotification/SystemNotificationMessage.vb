' Wraps system notification messages. The constructor names the table aliases and the CRUD
' procedures for the inherited members. Four methods then move one message through its processing
' states by ID. MarkAsProcessing reports whether its call succeeded, while MarkAsProcessed,
' MarkAsFailed and Reset send their call and discard the scalar result.
Imports VelveTra.Base

Namespace SystemNotification
Public Class SystemNotificationMessage
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "SystemNotificationMessage"
        Me.TableAlias2 = "SystemNotificationMessage_Meta"
        Me.TableAliasSearch = "SystemNotificationMessage"

        Me.StoredProcInsert = "p_obj_systemnotificationmessage_insert"
        Me.StoredProcUpdate = "p_obj_systemnotificationmessage_update"
        Me.StoredProcDelete = "p_obj_systemnotificationmessage_delete"
        Me.StoredProcSearch = "p_obj_systemnotificationmessage_search"
        Me.StoredProcGetByID = "p_obj_systemnotificationmessage_getbyid"

		Me.StoredProcDeleteByID = "p_obj_systemnotificationmessage_deletebyid"

    End Sub

    Public Function MarkAsProcessing(ByVal MessageID As Int32) As Boolean
		'Set the message to be processing.... on sql level a record lock will be set
		Dim lobjDB As New Support.Database("p_obj_systemnotificationmessage_markasprocessing", Me.ConnectString, True)

		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ID", MessageID)
		Dim retVal As Integer = CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))
        ' True only when the procedure's scalar result is 0; a result of 1, for example, gives
        ' False.
        Return retVal = 0
    End Function

    Public Sub MarkAsProcessed(ByVal MessageID As Int32, Optional Notes As String = Nothing)
		Dim lobjDB As New Support.Database("p_obj_systemnotificationmessage_markasprocessed", Me.ConnectString, True)

		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ID", MessageID)
        ' Nothing and empty notes both leave @notes out entirely, whereas MarkAsFailed always
        ' sends @Notes.
        If Not String.IsNullOrEmpty(Notes) Then
            lobjDB.Add("@notes", Notes)
        End If

        Dim retVal As Integer = CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))
    End Sub

    Public Sub MarkAsFailed(ByVal MessageID As Int32, Notes As String)
        Dim lobjDB As New Support.Database("p_obj_systemnotificationmessage_markasfailed", Me.ConnectString, True)

        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@ID", MessageID)
        lobjDB.Add("@Notes", Notes)

        Dim retVal As Integer = CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))
    End Sub

    Public Sub Reset(ByVal MessageID As Int32)
        Dim lobjDB As New Support.Database("p_obj_systemnotificationmessage_reset", Me.ConnectString, True)

        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@ID", MessageID)

        Dim retVal As Integer = CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))
    End Sub

End Class
End Namespace
