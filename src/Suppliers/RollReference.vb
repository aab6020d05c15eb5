' Handles roll references with three alias pairs, for the reference, its items and its lines, and
' two extra searches. GetSupplierItems runs an item-supplier search with positional filters.
' GetForNesting sends a set of roll references as XML and gets back their nesting data. Both
' rename the first result table only when the procedure returned any tables, so an empty result
' comes back as a DataSet with no tables rather than an error.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base

Imports System.Data.SqlClient

Namespace Suppliers
Public Class RollReference
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "RollReference"  'RollReference
        Me.TableAlias2 = "RollReference_Meta"

        Me.TableAlias3 = "RollReferenceItem"  'RollingReferenceItem
        Me.TableAlias4 = "RollReferenceItem_Meta"

        'ADDITIONAL FOR ACE044
        Me.TableAlias5 = "RollReferenceLine"
        Me.TableAlias6 = "RollReferenceLine_Meta"

        Me.TableAliasSearch = "RollReferenceSearch"


        Me.StoredProcInsert = "p_obj_rollreference_insert"
        Me.StoredProcUpdate = "p_obj_rollreference_update"
        Me.StoredProcDelete = "p_obj_rollreference_delete"
        Me.StoredProcSearch = "p_obj_rollreference_search"
        Me.StoredProcGetByID = "p_obj_rollreference_getbyid"
        Me.StoredProcDeleteByID = "p_obj_rollreference_deletebyid"
    End Sub


    Public Function GetSupplierItems(ByVal rows As Integer, ByVal SupplierID As Integer, ByVal ItemName As String, ByVal sectiontype As Integer, ByVal SectionSize As String, ByVal itemid As Integer) As DataSet

        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_ItemSupplier_Search", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        ' rows is passed as given, with no default applied here; the filters map to @P1 for
        ' section type, @P2 for section size and @P3 for item id.
        objDatabase.Add("@rows", rows)
        objDatabase.Add("@id", SupplierID)
        objDatabase.Add("@name", ItemName)
        objDatabase.Add("@P1", sectiontype)
        objDatabase.Add("@P2", SectionSize)
        objDatabase.Add("@P3", itemid)

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        If objDataSet.Tables.Count <> 0 Then
            objDataSet.Tables(0).TableName = "SUPPLIERITEMS"
        End If

        Return objDataSet

    End Function

    'added from ACE044
    Public Function GetForNesting(ByVal RollReferences As DataSet, Optional ByVal GetRollRef As Byte = 0) As DataSet
        Dim objDatabase As Database
        Dim objDataSet As DataSet

        objDatabase = New Database("p_obj_rollreference_get_for_nesting", Me.ConnectString, True)

        objDatabase.Add("@username", Me.UserName)
        ' The caller's whole DataSet is serialised, so its DataSetName, table names and column
        ' names become the XML element names that are sent.
        objDatabase.Add("@xml", RollReferences.GetXml)
        ' A GetRollRef of 0 leaves the parameter out; any other value from 1 to 255 is widened
        ' with CInt, so a Byte 1 is sent as Integer 1.
        If GetRollRef > 0 Then
            objDatabase.Add("@GetRollRef", CInt(GetRollRef))
        End If

        objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        If Not objDataSet.Tables.Count = 0 Then

            objDataSet.Tables(0).TableName = "RollingReferences"

        End If

        Return objDataSet

    End Function

End Class
End Namespace
