' Stores file attachments tied to system objects. Insert and Update send the first row's FileImage
' as its own parameter next to the DataSet's XML, and the two-argument GetByID fetches attachments
' by system object ID and key. The constructor names all five procedures, so the empty-name guards
' in Insert and Update take effect only if those names are changed after construction.
Option Explicit On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
Public Class SystemObjectAttachment
    Inherits BaseBusinessObject

    Protected SystemObjectName As String = ""
    '-------------------------------------------------------------------------------------------------------
    '
    '   Purpose:    Metadata for XML   
    '
    '-----------------------------------------------------------------------------------------------------

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemObjectAttachment"
        TableAlias2 = ""

        ' -- Search Alias 
        TableAliasSearch = "SystemObjectAttachment"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_systemobjectattachment_insert"
        StoredProcUpdate = "p_obj_systemobjectattachment_update"
        StoredProcDelete = "p_obj_systemobjectattachment_delete"
        StoredProcSearch = "p_obj_systemobjectattachment_search"
        StoredProcGetByID = "p_obj_systemobjectattachment_getbyid"

    End Sub

    ''' <summary>
    ''' Expects table 0 to hold at least one row with a FileImage column, and only row 0's image is
    ''' sent. When StoredProcInsert is empty, Exit Function returns the Integer default of 0 without
    ''' touching the DataSet.
    ''' </summary>
    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer

        Dim tintReturn As Integer
        Dim tobjDatabase As Database

        ' -- Dont Insert in some Objects. i.e Diary, Appointmens , Notes 
        If StoredProcInsert = "" Then

            Exit Function
        End If
        tobjDatabase = New Database(StoredProcInsert, ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)

        tobjDatabase.Add("@FileImage", tobjDataSet.Tables(0).Rows(0).Item("FileImage"))


        ' Clearing the image before GetXml keeps the file content out of the XML. This changes the
        ' caller's DataSet, which is left with no FileImage.
        tobjDataSet.Tables(0).Rows(0).Item("FileImage") = DBNull.Value

        tobjDatabase.Add("@XML", tobjDataSet.GetXml)

        tintReturn = CInt(tobjDatabase.Execute(Database.ResultType.Scalar, False, True))
        Return tintReturn

    End Function
    Public Overrides Sub Update(ByVal tobjDataSet)

        Dim tobjDatabase As Database


        ' -- Dont update in some Objects. i.e Diary, Appointmens , Notes 
        If StoredProcUpdate = "" Then

            Exit Sub
        End If

        tobjDatabase = New Database(StoredProcUpdate, ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@XML", tobjDataSet.GetXml)


        tobjDatabase.Add("@FileImage", tobjDataSet.Tables(0).Rows(0).Item("FileImage"))
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Overloads the inherited GetByID with a two-part lookup. The DataSet is named
    ''' SystemObjectAttachmentObject before RenameDataTables runs on it.
    ''' </summary>
    Public Overloads Function GetByID(ByVal tintSystemObjectID As Integer, ByVal tintSystemObjectKey As Integer) As DataSet

        Dim tobjDatabase As Database
        Dim tdstResults As DataSet

        tobjDatabase = New Database("p_obj_systemobjectattachment_getbykey", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@SystemObjectID", tintSystemObjectID)
        tobjDatabase.Add("@SystemObjectKey", tintSystemObjectKey)
        tdstResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        tdstResults.DataSetName = TableAlias1 & "Object"
        RenameDataTables(tdstResults)
        Return tdstResults

    End Function

End Class
End Namespace
