' Manages a user's report list, where each entry is identified by an ID plus a ReportType that
' separates system reports from user reports. AddReport, ReportExists and Delete each send the
' object's UserName, the ID and the enum's numeric value to their own procedures.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class UserMyReport
    Inherits BaseBusinessObject

    Public Enum enuReportType
        System = 1
        User = 2
    End Enum

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "UserMyReport"

        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDeleteByID = "p_obj_usermyreport_deletebyid"
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_usermyreport_getbyid"
    End Sub

    ''' <summary>
    ''' Throws when no delete-by-id procedure is set, rather than returning quietly the way the
    ''' guards in User do.
    ''' </summary>
    Public Overloads Sub Delete(ByVal tintEntityID As Integer,
                Optional ByVal ReportType As enuReportType = enuReportType.System)

        If StoredProcDeleteByID = "" Then
            Throw New Exception("Sorry, this object does not support this functionality")
        End If

        Dim tobjDatabase As New Database(StoredProcDeleteByID, ConnectString, True)

        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@id", tintEntityID)
        tobjDatabase.Add("@ReportType", ReportType)

        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' intID is Int16, so an Integer ID must fit within -32768..32767 to be passed here.
    ''' </summary>
    Public Sub AddReport(ByVal intID As Int16, Optional ByVal ReportType As enuReportType = enuReportType.System)
        Dim tobjDatabase As New Database("p_obj_usermyreport_add", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@ID", intID)
        tobjDatabase.Add("@ReportType", ReportType)
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Function ReportExists(ByVal intID As Integer, Optional ByVal ReportType As enuReportType = enuReportType.System) As Boolean
        ' An ID of 0 returns False without a database call. Otherwise the first cell of the first
        ' row must read "1" after trimming, and a result with no row throws.
        If intID = 0 Then
            Return False
        Else
            Dim tobjDatabase As New Database("p_obj_usermyreport_existid", ConnectString, True)
            tobjDatabase.Add("@UserName", UserName)
            tobjDatabase.Add("@ID", intID)
            tobjDatabase.Add("@ReportType", ReportType)

            Dim tdstReport As DataSet = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

            If tdstReport.Tables(0).Rows(0)(0).ToString.Trim = "1" Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Class
End Namespace
