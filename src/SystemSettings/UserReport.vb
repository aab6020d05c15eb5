' Defines the user-built report object. Eight table aliases cover the report, its detail columns,
' its grouped columns and its parameters, each paired with a _Meta table. Further methods check
' names, run a report, clear a preview and read the view catalogue. GetSecondaryViews takes a main
' view ID and GetViewColumns takes both a main and a secondary view ID, so the three view calls
' form a chain. Every call sends the object's UserName and lets database errors propagate.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class UserReport
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "UserReport"
        TableAlias2 = "UserReport_Meta"
        TableAlias3 = "UserReportColumnDetail"
        TableAlias4 = "UserReportColumnDetail_Meta"
        TableAlias5 = "UserReportColumnGrouped"
        TableAlias6 = "UserReportColumnGrouped_Meta"
        TableAlias7 = "UserReportParameter"
        TableAlias8 = "UserReportParameter_Meta"

        StoredProcInsert = "p_obj_userreport_insert"
        StoredProcUpdate = "p_obj_userreport_update"
        StoredProcGetByID = "p_obj_userreport_getbyid"
        StoredProcImport = "p_obj_userreport_import"
        StoredProcExport = "p_obj_userreport_export"
        StoredProcDeleteByID = "p_obj_userreport_delete"
    End Sub

    ''' <summary>
    ''' Sends the name together with pIntID and returns the procedure's scalar through CInt. A
    ''' DBNull result makes that conversion throw.
    ''' </summary>
    Public Function CheckName(pStrName As String, pIntID As Integer) As Integer
        Dim tobjDatabase As New Database("p_obj_userreport_checkname", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@Name", pStrName)
        tobjDatabase.Add("@ID", pIntID)
        Return CInt(tobjDatabase.Execute(Database.ResultType.Scalar, False, True))
    End Function

    Public Function ExecuteReport(pIntUserReportID As Integer, pParams As DataSet) As DataSet
        Dim tobjDatabase As New Database("p_obj_userreport_execute", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@id", pIntUserReportID)
        ' When pParams is Nothing, the @XML parameter is left off entirely rather than sent empty.
        If pParams IsNot Nothing Then
            tobjDatabase.Add("@XML", pParams.GetXml.ToString)
        End If
        Return CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetMainViews(pintModuleID As Integer) As DataSet
        Dim tobjDatabase As New Database("p_obj_userreport_getmainviews", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@ModuleID", pintModuleID)
        Return CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    ''' <summary>
    ''' Filters by both the main view and the module, whereas GetMainViews filters by module alone.
    ''' </summary>
    Public Function GetSecondaryViews(pintMainViewID As Integer, pintModuleID As Integer) As DataSet
        Dim tobjDatabase As New Database("p_obj_userreport_getsecondaryviews", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@MainViewID", pintMainViewID)
        tobjDatabase.Add("@ModuleID", pintModuleID)
        Return CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Function GetViewColumns(pintMainViewID As Integer, pintSecondaryViewID As Integer) As DataSet
        Dim tobjDatabase As New Database("p_obj_userreport_getviewcolumns", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@MainViewID", pintMainViewID)
        tobjDatabase.Add("@SecondaryViewID", pintSecondaryViewID)
        Return CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function
    ''' <summary>
    ''' Runs the preview clean-up procedure for this user and returns whatever DataSet it produces.
    ''' </summary>
    Public Function DeletePreview() As DataSet
        Dim tobj As New Database("p_obj_userreport_delete_preview", ConnectString, True)
        tobj.Add("@UserName", UserName)
        Return CType(tobj.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

End Class
End Namespace
