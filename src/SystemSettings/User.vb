' Wraps the user-related stored procedures for login, logout, sessions, permissions and the user
' record itself. The constructor registers the table aliases and procedure names used by the base
' business object. Every other method builds its own Database command from a procedure name and
' ConnectString, adds named parameters and calls Execute for either a Scalar or a DataSet result.
' Most calls send the object's UserName, while Login and Logout take the user name as an argument.
' The permission queries and the layout-reset check catch every exception and return Nothing or
' False instead.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
''' <summary>
''' Per-user business object over the User and UserRole tables and their _Meta companions. Insert
''' and Update are overridden so that Notes is sent as its own parameter.
''' </summary>
Public Class User
    Inherits BaseBusinessObject
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "User"
        TableAlias2 = "User_Meta"
        TableAlias3 = "UserRole"
        TableAlias4 = "UserRole_Meta"
        TableAliasSearch = "User"

        StoredProcInsert = "p_obj_User_insert"
        StoredProcUpdate = "p_obj_User_update"
        StoredProcDelete = "p_obj_User_delete"
        StoredProcSearch = "p_obj_User_search"
        StoredProcGetByID = "p_obj_User_getbyid"
        StoredProcImport = "p_obj_user_import"
        StoredProcExport = "p_obj_User_export"
    End Sub

    'LOGIN AND LOGOUT HAS NO BASECLASS!!!
    Public Function Login(ByVal tstrUserName As String, ByVal tstrPassword As String, ByVal pintMode As Integer, ByVal pMachineName As String) As DataSet
        ' Uses the supplied user name, password, mode and machine name rather than the object's
        ' UserName, and returns the procedure's DataSet as is.
        Dim tobjDatabase As New Database("p_obj_user_login", ConnectString, True)
        tobjDatabase.Add("@UserName", tstrUserName)
        tobjDatabase.Add("@Password", tstrPassword)
        tobjDatabase.Add("@Mode", pintMode)
        tobjDatabase.Add("@MachineName", pMachineName)

        Dim tobjReturn As DataSet = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        Return tobjReturn
    End Function

    ''' <summary>
    ''' The user ID travels as a string along with the session identifiers, and the scalar the
    ''' procedure returns is ignored.
    ''' </summary>
    Public Sub Logout(ByVal tstrUserName As String, ByVal tintUserID As String, ByVal pstrSession As String, WinSession As String, pSessionLogID As String)
        Dim tobjDatabase As New Database("p_obj_user_logout", ConnectString, True)
        tobjDatabase.Add("@UserName", tstrUserName)
        tobjDatabase.Add("@UserID", tintUserID)
        tobjDatabase.Add("@SessionID", pstrSession)
        tobjDatabase.Add("@WSession", WinSession)
        tobjDatabase.Add("@SessionLogID", pSessionLogID)

        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub


    ''' <summary>
    ''' Returns the procedure's scalar converted with CInt. When StoredProcInsert is empty, Exit
    ''' Function leaves the Int32 result at its default of 0.
    ''' </summary>
    Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
        Dim tintReturn As Int32

        If StoredProcInsert = "" Then Exit Function

        Dim tobjDatabase As New Database(StoredProcInsert, ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@XML", tobjDataSet.GetXml)
        ' Notes is read from row 0 of table 0 in addition to the full XML, and a DBNull value
        ' becomes an empty string. A DataSet with no table or no row throws here, before the
        ' procedure runs.
        tobjDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("Notes")), tobjDataSet.Tables(0).Rows(0)("Notes"), ""))
        tintReturn = CInt(tobjDatabase.Execute(Database.ResultType.Scalar, False, True))

        Return tintReturn

    End Function

    ''' <summary>
    ''' The argument is typed Object, so GetXml and Tables are resolved by late binding at run time.
    ''' It must expose the same Notes column that Insert reads, and an empty StoredProcUpdate makes
    ''' the call do nothing.
    ''' </summary>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)
        If StoredProcUpdate = "" Then Exit Sub

        Dim tobjDatabase As New Database(StoredProcUpdate, ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@XML", tobjDataSet.GetXml)
        tobjDatabase.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("Notes")), tobjDataSet.Tables(0).Rows(0)("Notes"), ""))
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Lists sessions for the object's UserName. Unlike the permission queries, a database error
    ''' propagates to the caller.
    ''' </summary>
    Public Function GetSessions() As DataSet
        Dim tobjDatabase As New Database("p_obj_user_get_sessions", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)

        Dim tobjReturn As DataSet = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        Return tobjReturn
    End Function

    ''' <summary>
    ''' Sends the new and old session IDs for tintUserID, together with the Windows session, the
    ''' session log ID and the computer name. The guard checks StoredProcUpdate, so clearing that
    ''' name disables this call as well.
    ''' </summary>
    Public Sub UpdateSession(ByVal tintUserID As Integer, ByVal tstrSessionID As String, ByVal poldSessionID As String, WinSession As String, pSessionLogID As String, pComputerName As String)
        If StoredProcUpdate = "" Then Exit Sub

        Dim tobjDatabase As New Database("p_obj_user_update_session", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@id", tintUserID)
        tobjDatabase.Add("@SessionID", tstrSessionID)
        tobjDatabase.Add("@OldSessionID", poldSessionID)
        tobjDatabase.Add("@WSession", WinSession)
        tobjDatabase.Add("@SessionLogID", pSessionLogID)
        tobjDatabase.Add("@ComputerName", pComputerName)
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)


    End Sub

    ''' <summary>
    ''' Callers must test for Nothing, because any failure returns Nothing instead of throwing.
    ''' </summary>
    Public Function GetAllSystemObjectPermissions() As DataSet
        Dim tobjDatabase As New Database("p_obj_user_get_systemobject_permissions", ConnectString, True)
        Dim tdstReturn As DataSet
        tobjDatabase.Add("@UserName", UserName)
        Try
            tdstReturn = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Catch ex As Exception
            tdstReturn = Nothing
        End Try
        Return tdstReturn
    End Function

    Public Overloads Function GetAllReportPermissions() As DataSet
        Dim tobjDatabase As New Database("p_obj_user_get_allowed_reports", ConnectString, True)
        Dim tdstReturn As DataSet
        tobjDatabase.Add("@UserName", UserName)
        Try
            tdstReturn = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Catch ex As Exception
            tdstReturn = Nothing
        End Try
        Return tdstReturn
    End Function

    Public Overloads Function VerifyUserPermissionsBySystemObjectID(ByVal intSystemObject As Integer, ByVal pAction As BaseBusinessObject.enuPermissionType) As Boolean
        Dim tblnReturn As Boolean = True
        Dim tobjDatabase As New Database("p_sup_get_user_object_permissions", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@SystemObjectID", intSystemObject)
        Select Case pAction
            Case enuPermissionType.Administrator
                tobjDatabase.Add("@action", "ADMIN")
            Case enuPermissionType.DELETE
                tobjDatabase.Add("@action", "DELETE")
            Case enuPermissionType.INSERT
                tobjDatabase.Add("@action", "INSERT")
            Case enuPermissionType.READ
                tobjDatabase.Add("@action", "READ")
            Case enuPermissionType.UPDATE
                tobjDatabase.Add("@action", "UPDATE")
        End Select

        ' The scalar is discarded, so the answer is True unless Execute throws. A denial therefore
        ' shows up as False only when the procedure raises an error, and any other failure reads
        ' as a denial too.
        Try
            tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        Catch ex As Exception
            tblnReturn = False
        End Try

        Return tblnReturn
    End Function

    Public Overloads Function VerifyUserPermissionsBySystemObjectID1(ByVal intSystemObject As Integer, ByVal pAction As BaseBusinessObject.enuSystemAction) As Boolean
        Dim tblnReturn As Boolean = True
        Dim tobjDatabase As New Database("p_sup_get_user_object_permissions", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@SystemObjectID", intSystemObject)
        tobjDatabase.Add("@action", pAction.ToString)
        Try
            tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        Catch ex As Exception
            tblnReturn = False
        End Try

        Return tblnReturn
    End Function

    ''' <summary>
    ''' IncludeRead defaults to False and is passed through unchanged. Any error returns Nothing.
    ''' </summary>
    Public Overloads Function GetUserFacilitiesBySystemObjectPermission(ByVal intSystemObject As Integer, ByVal pAction As BaseBusinessObject.enuSystemAction, Optional IncludeRead As Boolean = False) As DataSet
        Dim tobjDatabase As New Database("p_obj_user_get_facilities_by_object", ConnectString, True)
        Dim tdataReturn As DataSet

        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@SystemObjectID", intSystemObject)
        tobjDatabase.Add("@action", pAction.ToString)
        tobjDatabase.Add("@IncludeRead", IncludeRead)
        Try
            tdataReturn = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Catch ex As Exception
            tdataReturn = Nothing
        End Try

        Return tdataReturn
    End Function

    ''' <summary>
    ''' Reads the Return column of the first row of the first table as a Boolean. No tables, no
    ''' rows, a missing column or any other exception leaves the answer False.
    ''' </summary>
    Public Function GetUserCanResetLayoutsGlobally() As Boolean
        Dim tblnRet As Boolean = False
        Dim tobjDatabase As New Database("p_obj_user_get_reset_gridlayouts_enabled", ConnectString, True)
        Dim tdsRet As DataSet
        tobjDatabase.Add("@UserName", UserName)
        Try
            tdsRet = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            If tdsRet.Tables.Count > 0 Then
                If tdsRet.Tables(0).Rows.Count > 0 Then
                    tblnRet = CBool(tdsRet.Tables(0).Rows(0).Item("Return"))
                End If
            End If
        Catch ex As Exception

        End Try
        Return tblnRet
    End Function

End Class
End Namespace
