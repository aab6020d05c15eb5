' Treats suppliers as a business object with address and contact child tables, import and export
' procedures, and a set of lookups. The three uniqueness checks each run a procedure and report
' True only when its first result table has no rows, so any returned row counts as a clash. The
' EDI e-mail lookups return raw DataSets and GetByEDIReference returns one name. The GetByID
' override links each address to its contacts after the base load.
Option Strict Off
Option Explicit On

Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Data.SqlClient

Namespace Suppliers
Public Class Supplier
	Inherits BaseBusinessObject

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
		MyBase.New(tstrUserName, tstrConnectString)

		Me.TableAlias1 = "Supplier"
		Me.TableAlias2 = "Supplier_Meta"

		Me.TableAlias3 = "Address"
		Me.TableAlias4 = "Address_Meta"

		Me.TableAlias5 = "Contact"
		Me.TableAlias6 = "Contact_Meta"

        Me.TableAliasSearch = "Supplier"

		Me.StoredProcInsert = "p_obj_Supplier_insert"
		Me.StoredProcUpdate = "p_obj_Supplier_update"
		Me.StoredProcDelete = "p_obj_Supplier_delete"
		Me.StoredProcSearch = "p_obj_Supplier_search"
		Me.StoredProcGetByID = "p_obj_Supplier_getbyid"
		' Supplier is the only object in these files that sets non-empty export and import
		' procedures.
		Me.StoredProcExport = "p_obj_Supplier_export"
		Me.StoredProcImport = "p_obj_Supplier_import"
        Me.StoredProcDeleteByID = "p_obj_supplier_deletebyid"
	End Sub
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' List of suppliers that can be assigned to fleets
	''' </summary>
	''' <history>
	''' 	20/03/2008	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Function GetSuppliersList() As DataSet

		' The generic lookup search is reused, with @name SUPPLIER picking the lookup and @rows
		' fixed at 0.
		Dim objDatabase As Database
		Dim objDataSet As DataSet

		objDatabase = New Database("p_obj_lookup_search", Me.ConnectString, True)

		objDatabase.Add("@username", Me.UserName)
		objDatabase.Add("@rows", 0)
		objDatabase.Add("@name", "SUPPLIER")

		objDataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

		' The table is renamed only if one came back, so an empty result is returned as a DataSet
		' with no tables.
		If objDataSet.Tables.Count <> 0 Then
			objDataSet.Tables(0).TableName = "SUPPLIERS"
		End If


		Return objDataSet

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Check if an EDI Reference is unique to the supplier
	''' </summary>
	''' <history>
	''' 	5/11/2007	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Function UniqueEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String) As Boolean
		' Any result row counts as a clash: zero rows gives True and one or more gives False.
		' Tables(0) must exist, so the procedure has to return a result set even when nothing
		' matches.
		Dim objDatabase As Database
		Dim objdataset As DataSet

		objDatabase = New Database("p_obj_supplier_unique_edireference", Me.ConnectString, True)

		objDatabase.Add("@UserName", Me.UserName)
		objDatabase.Add("@SupplierID", SupplierID)
		objDatabase.Add("@EDIReference", strEDIReference)

		objdataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)

		If objdataset.Tables(0).Rows.Count = 0 Then
			Return True
		Else
			Return False
		End If

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Check if an EDI Reference is unique to the supplier
	''' </summary>
	''' <history>
	''' 	5/11/2007	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Function UniqueRollRefEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String) As Boolean
		' Same check as UniqueEDIReference but against roll reference EDI references, through its
		' own procedure; the rule on row count is identical.
		Dim objDatabase As Database
		Dim objdataset As DataSet

		objDatabase = New Database("p_obj_supplier_unique_rollrefedireference", Me.ConnectString, True)

		objDatabase.Add("@UserName", Me.UserName)
		objDatabase.Add("@SupplierID", SupplierID)
		objDatabase.Add("@EDIReference", strEDIReference)

		objdataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)

		If objdataset.Tables(0).Rows.Count = 0 Then
			Return True
		Else
			Return False
		End If

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
    ''' Check if an EDI Reference is unique to the supplier
	''' </summary>
	''' <history>
	''' 	5/11/2007	Created
	''' </history>
	''' -----------------------------------------------------------------------------
    Public Function UniquePOEDIReference(ByVal SupplierID As Integer, ByVal strEDIReference As String, ByVal bImport As Boolean) As Boolean
		' Works like the other two checks; bImport is sent as @Return, and True still means no
		' rows came back.
		Dim objDatabase As Database
		Dim objdataset As DataSet

        objDatabase = New Database("p_obj_supplier_unique_purchaseorderedireference", Me.ConnectString, True)

		objDatabase.Add("@UserName", Me.UserName)
		objDatabase.Add("@SupplierID", SupplierID)
		objDatabase.Add("@EDIReference", strEDIReference)
        objDatabase.Add("@Return", bImport)

		objdataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)

		If objdataset.Tables(0).Rows.Count = 0 Then
			Return True
		Else
			Return False
		End If

	End Function

    Public Function GetByRollReferenceEDIEmail(ByVal strEmail As String) As DataSet
        Dim objDatabase As Database
        Dim objDataset As DataSet
        ' The result is returned untouched, keeping the table names the execution produced, with
        ' no renaming.
        objDatabase = New Database("p_obj_supplier_getbyrollreference_ediemail", Me.ConnectString, True)

        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@Email", strEmail)

        objDataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return objDataset
    End Function

	Public Function GetByPurchaseOrderEDIEmail(ByVal strEmail As String) As DataSet
		Dim objDatabase As Database
		Dim objDataset As DataSet
		' Mirrors GetByRollReferenceEDIEmail but goes through the purchase order EDI e-mail
		' procedure instead.
		objDatabase = New Database("p_obj_supplier_getbypurchaseorder_ediemail", Me.ConnectString, True)

		objDatabase.Add("@UserName", Me.UserName)
		objDatabase.Add("@Email", strEmail)

		objDataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)

		Return objDataset
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Returns the supplier name from the EDI Ref
	''' </summary>
	''' <history>
	''' 	5/11/2007	Created
	''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetByEDIReference(ByVal strEDIReference As String) As String

        ' Reads Name from the first row of the first table; with Option Strict Off the Object is
        ' converted to String on return. If no supplier matches, Rows(0) throws rather than
        ' returning an empty name.
        Dim objDatabase As Database
        Dim objDataset As DataSet

        objDatabase = New Database("p_obj_supplier_getbyedireference", Me.ConnectString, True)

        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@EDIReference", strEDIReference)
        objDataset = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        Return objDataset.Tables(0).Rows(0).Item("Name")

    End Function

    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objDataset As DataSet
        objDataset = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

        ' Address is the parent and Contact the child on AddressID. The default constraints this
        ' creates require AddressID to be unique among addresses and every non-null contact
        ' AddressID to exist among them, otherwise Add throws.
        objDataset.Relations.Add("Contact", objDataset.Tables("Address").Columns("AddressID"), objDataset.Tables("Contact").Columns("AddressID"))

        Return objDataset
    End Function
End Class
End Namespace
