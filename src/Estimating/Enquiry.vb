' Binds enquiry records to their stored procedures. The constructor sets the table aliases and
' procedure names that the base class holds. Insert and Update override the base versions: they
' send the whole DataSet as XML, plus the Notes value from the first row as a separate parameter.
' GetNextName reads a default Name from the meta table of the record with ID 0.
' ChildEnquiriesWithAdjustedValues runs one dedicated query.
Option Explicit On

Imports System.Xml

Namespace Estimating
Public Class Enquiry
    Inherits VelveTra.Base.BaseBusinessObject


    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "Enquiry"
        TableAlias2 = "Enquiry_Meta"
        TableAlias3 = "EstimateEnquiry"
        TableAlias4 = "ChildEnquiries"

        TableAliasSearch = "Enquiry"

        ' standard procs
        StoredProcInsert = "p_obj_enquiry_insert"
        StoredProcUpdate = "p_obj_enquiry_update"
        StoredProcDelete = "p_obj_enquiry_delete"
        StoredProcSearch = "p_obj_enquiry_search"
        StoredProcGetByID = "p_obj_enquiry_getbyid"
        StoredProcDeleteByID = "p_obj_enquiry_deletebyid"

    End Sub

    ''' <summary>
    ''' Returns 0 without touching the database when no insert procedure is set. Otherwise it
    ''' returns the procedure's scalar result converted with CInt.
    ''' </summary>
    Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer

        Dim ID As Integer
        Dim objDB As VelveTra.Support.Database

        If StoredProcInsert = "" Then
            Return 0
        End If

        objDB = New VelveTra.Support.Database(StoredProcInsert, ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@XML", tobjDataSet.GetXml)

        ' Notes is taken from the first row of the first table, and DBNull becomes an empty
        ' string. IIf evaluates both branches, so a DataSet with no rows or no Notes column throws
        ' here.
        objDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))

        ID = CInt(objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

        Return ID

    End Function

    ''' <summary>
    ''' The parameter is typed Object, so GetXml and Tables are late-bound and are resolved only at
    ''' run time. The sub exits quietly when no update procedure is set.
    ''' </summary>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)

        Dim objDB As VelveTra.Support.Database

        If StoredProcUpdate = "" Then
            Exit Sub
        End If

        objDB = New VelveTra.Support.Database(StoredProcUpdate, ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@XML", tobjDataSet.GetXml)

        objDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Function GetNextName() As String

        Dim dr As DataRow
        Dim drrLookups() As DataRow
        Dim ds As DataSet

        ' Loads the record with ID 0 and searches the Enquiry_Meta table (TableAlias2) of the
        ' result.
        ds = MyBase.GetByID(0)

        ' Returns the Default of the first meta row whose ColumnName is Name and whose Default is
        ' not null. If no row matches, or all matches are null, it returns an empty string.
        drrLookups = ds.Tables(Me.TableAlias2).Select("[ColumnName] = 'Name'", "")
        If Not drrLookups Is Nothing Then
            For Each dr In drrLookups
                If Not IsDBNull(dr("Default")) Then
                    Return CType(dr("Default"), String)
                End If

            Next

        End If
        Return ""


    End Function

    ''' <summary>
    ''' The procedure's DataSet is returned with no table renaming, so callers see the default table
    ''' names.
    ''' </summary>
    Public Function ChildEnquiriesWithAdjustedValues(pID As Integer) As DataSet

        Dim objDB As VelveTra.Support.Database

        objDB = New VelveTra.Support.Database("p_obj_enquiry_childenquiries_withadjustedvalues", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@ID", pID)

        Return DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function

End Class
End Namespace
