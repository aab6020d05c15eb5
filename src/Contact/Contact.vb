' Saves and queries contacts through stored procedures. Each call passes the current user name
' plus either the XML of a caller's DataSet or scalar IDs and flags. The constructor names four
' tables, pairing Contact and Address with their meta tables, along with the procedures for the
' standard insert, update, delete, search and lookup operations.
Option Strict On

Imports VelveTra.Support
Imports VelveTra.Base

Namespace Contact
    Public Class Contact
        Inherits BaseBusinessObject

#Region " Constructors "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Contact"
            Me.TableAlias2 = "Contact_Meta"
            Me.TableAlias3 = "Address"
            Me.TableAlias4 = "Address_Meta"
            Me.TableAliasSearch = "Contact"

            Me.StoredProcInsert = "p_obj_Contact_insert"
            Me.StoredProcUpdate = "p_obj_Contact_update"
            Me.StoredProcDelete = "p_obj_Contact_delete"
            Me.StoredProcSearch = "p_obj_Contact_search"
            Me.StoredProcGetByID = "p_obj_Contact_getbyid"
            Me.StoredProcDeleteByID = "p_obj_contact_deletebyid"
        End Sub
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Sends the whole contact DataSet as XML and returns the procedure's scalar result
        ''' converted with CDbl, so a result that cannot be converted raises an exception.
        ''' </summary>
        Public Function GetMaxEmailSize(ByVal tobjContactDataSet As DataSet) As Double

            Dim lobjDatabase As Database
            Dim lintMaxFileSize As Double = 0

            lobjDatabase = New Database("p_obj_contact_get_emailsize", Me.ConnectString, True)

            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@XML", tobjContactDataSet.GetXml)

            lintMaxFileSize = CDbl(lobjDatabase.Execute(Database.ResultType.Scalar, False, True))

            Return lintMaxFileSize

        End Function

        Public Function GetAddressContactPickList(ByVal CompanyID As Integer, ByVal AddressSourceTypeID As Integer, ByVal ContactsOnly As Boolean) As DataSet
            Dim lobjDatabase As New Database("p_obj_contact_address_picklist", Me.ConnectString, True)
            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@ID", CompanyID)
            lobjDatabase.Add("@TypeID", AddressSourceTypeID)
            lobjDatabase.Add("@Contact", ContactsOnly)
            Return CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), Global.System.Data.DataSet)
        End Function

        ''' <summary>
        ''' Sends the contacts as XML along with three option codes, one each for companies,
        ''' addresses and contacts. The codes are passed through without checks, and the scalar
        ''' result is discarded.
        ''' </summary>
        Public Sub OutlookImport(ByVal Contacts As DataSet, ByVal CompanyImportOption As Integer, ByVal AddressImportOption As Integer, ByVal ContactImportOption As Integer)
            Dim lobjDatabase As New Database("p_obj_contact_outlook_import", Me.ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", Contacts.GetXml)
            lobjDatabase.Add("@companyoption", CompanyImportOption)
            lobjDatabase.Add("@addressoption", AddressImportOption)
            lobjDatabase.Add("@contactoption", ContactImportOption)
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub
#End Region
    End Class
End Namespace
