' Lets the current user switch insert, update and delete notifications on or off for one system
' object, and read back the saved settings. EnableNotification, DisableNotification and
' SetNotification all call the same update_notification_settings procedure with @username and @id.
' They differ only in which flags they pass and with what value, and a flag that is left out is
' not passed at all. GetNotificationSettings reads the settings through a separate search
' procedure, keyed only by user name.
Imports VelveTra.Base
Imports System.Data.SqlClient
Imports VelveTra.Support

Namespace SystemNotification
Public Class SystemNotifcationSettings
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
    End Sub

    ''' <summary>
    ''' Values 1 to 3 each pick one flag and 0 picks all of them; the numbers themselves are never
    ''' sent to the database, only the Boolean flags derived from them.
    ''' </summary>
    Enum NotficationEventType
        All = 0
        Insert = 1
        Update = 2
        Delete = 3
    End Enum

    ''' <summary>
    ''' Only the flags chosen by EventType are sent, each as True. Unchosen flags are not passed at
    ''' all. All selects all three.
    ''' </summary>
    Public Sub EnableNotification(ByRef SystemObjectID As Integer, EventType As NotficationEventType)
        Dim Insert As Boolean = False
        Dim Update As Boolean = False
        Dim Delete As Boolean = False
        ' An EventType outside 0 to 3 matches no case and leaves all three flags False, so only
        ' @username and @id are sent.
        Select Case EventType
            Case NotficationEventType.Delete
                Delete = True
            Case NotficationEventType.Update
                Update = True
            Case NotficationEventType.Insert
                Insert = True
            Case NotficationEventType.All
                Delete = True
                Update = True
                Insert = True
        End Select

        Dim lobjDB As New Support.Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True)
        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@id", SystemObjectID)

        If Insert Then lobjDB.Add("@Insert", True)
        If Update Then lobjDB.Add("@Update", True)
        If Delete Then lobjDB.Add("@Delete", True)

        lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub DisableNotification(ByRef SystemObjectID As Integer, EventType As NotficationEventType)
        Dim Insert As Boolean = False
        Dim Update As Boolean = False
        Dim Delete As Boolean = False
        Select Case EventType
            Case NotficationEventType.Delete
                Delete = True
            Case NotficationEventType.Update
                Update = True
            Case NotficationEventType.Insert
                Insert = True
            Case NotficationEventType.All
                Delete = True
                Update = True
                Insert = True
        End Select

        Dim lobjDB As New Support.Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True)
        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@id", SystemObjectID)

        If Insert Then lobjDB.Add("@Insert", False)
        If Update Then lobjDB.Add("@Update", False)
        If Delete Then lobjDB.Add("@Delete", False)

        lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Unlike the enum-based methods, this always sends all three flags with the given values, so
    ''' each flag is passed explicitly in one call.
    ''' </summary>
    Public Sub SetNotification(ByRef SystemObjectID As Integer, Insert As Boolean, Update As Boolean, Delete As Boolean)
        Dim lobjDB As New Support.Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True)
        lobjDB.Add("@username", Me.UserName)
        lobjDB.Add("@id", SystemObjectID)
        lobjDB.Add("@Insert", Insert)
        lobjDB.Add("@Update", Update)
        lobjDB.Add("@Delete", Delete)

        lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Function GetNotificationSettings() As DataSet
        Dim lobjDB As New Support.Database("p_obj_systemobject_notification_settings_search", Me.ConnectString, True)
        lobjDB.Add("@username", Me.UserName)
        Return lobjDB.Execute(Support.Database.ResultType.DataSet, False, True)
    End Function
End Class
End Namespace
