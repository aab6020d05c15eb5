' Points the inherited business-object settings at the SystemTask tables and the
' p_obj_systemupdate procedures. Adds two lookups: one fetches the update file for a version, the
' other finds the latest update version. Both lookups pass the object's user name to their
' procedures.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class SystemUpdate
    Inherits BaseBusinessObject

#Region "Constructor"

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "SystemTask"
        TableAlias2 = "SystemTask_Meta"
        TableAliasSearch = "SystemTask"
        StoredProcInsert = "p_obj_systemupdate_insert"
        StoredProcUpdate = "p_obj_systemupdate_update"
        StoredProcDelete = "p_obj_systemupdate_delete"
        StoredProcSearch = "p_obj_systemupdate_search"
        StoredProcGetByID = "p_obj_systemupdate_getbyid"
    End Sub

#End Region

#Region "Methods"

    Public Function GetUpdateFile(ByVal pVersionnumber As String) As DataSet

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_obj_SystemUpdate_GetFile", Me.ConnectString, True)
        db.Add("@username", Me.UserName)
        db.Add("@VersionNo", pVersionnumber)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Sets the DataSet name to Update, which becomes the root element if the DataSet is
        ' written as XML.
        ds.DataSetName = "Update"
        Return ds

    End Function

    Public Function Getlatestversion(ByVal Pversion As String) As String

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_obj_SystemUpdate_GetUpdateVersion", Me.ConnectString, True)
        db.Add("@username", Me.UserName)
        ' @Version is added only for a non-empty string, so Getlatestversion("") runs the
        ' procedure without that parameter.
        If Not Pversion = "" Then
            db.Add("@Version", Pversion)
        End If

        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.DataSetName = "Updateversions"

        ' Returns the Version column of the first row, or "0" when no table or row comes back,
        ' since the numeric 0 is converted to the String return type.
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0)("Version")
        Else
            Return 0
        End If

    End Function

#End Region

End Class
End Namespace
