Namespace ContractManagement.Customer

    ''' <summary>
    ''' Customer listings and the CAD listing import path. Most methods call one stored procedure
    ''' with the user name and then return its result or discard it.
    ''' </summary>
    Public Class ContractListing
        Inherits VelveTra.Base.BaseBusinessObject

#Region "Constructors"

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            ' TableAlias1 is the value the four user-field overrides below switch to
            ' CustomerListing and then back, so between calls the rest of the class can expect it
            ' to hold ContractListing again.
            TableAlias1 = "ContractListing"
            TableAlias2 = "ContractListing_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""

            TableAliasSearch = "ContractListing"

            StoredProcInsert = "p_obj_customer_listing_insert"
            StoredProcUpdate = "p_obj_customer_listing_update"
            StoredProcDelete = "p_obj_customer_listing_delete"
            StoredProcSearch = "p_obj_customer_listing_search"
            StoredProcGetByID = "p_obj_customer_listing_getbyid"
            StoredProcDeleteByID = "p_obj_customer_listing_delete_byid"

        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Tables come back with their default names. Only the dataset is named.
        ''' </summary>
        Public Overridable Overloads Function GetListings(ByVal tintContractListingID As Integer) As DataSet

            ' Each method here builds its own Database object from a procedure name and the
            ' inherited connection string, then adds parameters starting with the user name. The
            ' StoredProc names set in the constructor are not used for this.
            Dim objDataset As DataSet
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_get_listings", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@id", tintContractListingID)

            ' Only DataSetName is set. Callers that need a particular table must pick it by index
            ' or by whatever name the result set already carries.
            objDataset = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            objDataset.DataSetName = "ContractListings"

            Return objDataset

        End Function

        ''' <summary>
        ''' Takes a contract ID, not a listing ID.
        ''' </summary>
        Public Overridable Overloads Function GetBatchListings(ByVal tintContractID As Integer) As DataSet

            Dim objDataset As DataSet
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_get_batch_listing", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            ' The @id parameter name is the same as in GetListings, but here it carries a contract
            ' ID. Passing a listing ID by mistake still runs, and simply finds other rows.
            objDatabase.Add("@id", tintContractID)

            objDataset = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            objDataset.DataSetName = "ContractBatchListing"

            Return objDataset
        End Function

        ''' <summary>
        ''' The result is assigned to the function name rather than returned with Return. That way
        ''' the line that restores the alias still runs before the method exits.
        ''' </summary>
        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
            ' User fields are keyed under CustomerListing, the same name GetBusinessObjectName
            ' returns. The alias is set back afterwards, as in the update methods below.
            TableAlias1 = "CustomerListing"
            GetUserFieldData = MyBase.GetUserFieldData(pIntID)
            TableAlias1 = "ContractListing"
        End Function

        ''' <summary>
        ''' This follows the same swap as GetUserFieldData. The base call sees CustomerListing, and
        ''' ContractListing is put back before the method returns.
        ''' </summary>
        Public Overrides Function GetUserFields() As DataSet
            TableAlias1 = "CustomerListing"
            GetUserFields = MyBase.GetUserFields()
            TableAlias1 = "ContractListing"
        End Function

        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
            ' Switched for the base call, then set back to ContractListing so that later calls on
            ' this object use the listing alias.
            TableAlias1 = "CustomerListing"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "ContractListing"
        End Sub

        ''' <summary>
        ''' Unlike UpdateUserFieldData, this takes no entity ID, only the dataset. The alias swap
        ''' around the base call is the same.
        ''' </summary>
        Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
            TableAlias1 = "CustomerListing"
            MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "ContractListing"
        End Sub

#End Region

        ''' <summary>
        ''' This differs from TableAlias1, which is ContractListing.
        ''' </summary>
        Public Overrides ReadOnly Property GetBusinessObjectName() As String
            Get
                ' This is a constant, and it matches the alias the four user-field overrides set
                ' for the length of their base call.
                Return "CustomerListing"
            End Get
        End Property

        ''' <summary>
        ''' Takes a contract ID and returns the scalar the procedure yields, converted to Integer.
        ''' </summary>
        Public Overloads Function Insert(ByVal tintContractID As Integer) As Integer

            Dim intPrelimMarkID As Integer
            Dim objDatabase As Support.Database

            ' This runs its own procedure, not StoredProcInsert, and it is keyed by contract ID.
            ' The parameter names here are written @UserName and @ID.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_insert_alt", MyBase.ConnectString, True)
            objDatabase.Add("@UserName", MyBase.UserName)
            objDatabase.Add("@ID", tintContractID)
            ' CInt converts the Object scalar from Execute. A Decimal 42 becomes 42, a value of
            ' 2.5 rounds to the even 2, Nothing becomes 0, and DBNull or non-numeric text makes
            ' CInt throw an InvalidCastException.
            intPrelimMarkID = CInt(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

            Return intPrelimMarkID

        End Function

        ''' <summary>
        ''' Returns the procedure's scalar as an Integer.
        ''' </summary>
        Public Function ContractInsert(ByVal intCustomerID As Integer, ByVal intEDIFileID As Integer) As Integer

            Dim intPrelimMarkID As Integer
            Dim objDatabase As Support.Database

            ' The customer ID and EDI file ID are both sent as plain Integers. The scalar that
            ' comes back goes through the same CInt conversion as in Insert.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_contract_insert", MyBase.ConnectString, True)
            objDatabase.Add("@UserName", MyBase.UserName)
            objDatabase.Add("@CustomerID", intCustomerID)
            objDatabase.Add("@EDIFileID", intEDIFileID)
            intPrelimMarkID = CInt(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

            Return intPrelimMarkID

        End Function

        ''' <summary>
        ''' The procedure's result set is read but not used.
        ''' </summary>
        Public Sub CADListingParse(ByVal tobjDataSet As DataSet, ByVal tnContractID As Integer, ByVal tnCadInterfaceID As Integer, ByVal SessionGUID As String)

            Dim objDataset As DataSet
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_parse", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            ' GetXml turns the caller's whole dataset into one XML string. The procedure therefore
            ' receives every table and row as a single @XML value, not as separate rows.
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@ContractID", tnContractID)
            objDatabase.Add("@cadinterfaceid", tnCadInterfaceID)
            objDatabase.Add("@SessionGUID", SessionGUID)
            ' Execute is still called for its effect on the database. The DataSet it returns goes
            ' into a local and is dropped when the method ends.
            objDataset = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' The procedure must return three result sets, which are named here for callers.
        ''' </summary>
        Public Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGUID As String) As DataSet

            Dim objDataset As DataSet
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_get", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@ID", tnContractID)
            objDatabase.Add("@SessionGUID", SessionGUID)

            objDataset = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            ' Tables(0) to Tables(2) are read by index. If fewer than three tables come back, the
            ' DataTableCollection indexer throws an IndexOutOfRangeException before anything is
            ' returned.
            objDataset.Tables(0).TableName = "ContractPrelimCADListing"
            objDataset.Tables(1).TableName = "ContractPrelimCADListing_Meta"
            objDataset.Tables(2).TableName = "RecordTypeCounts"

            Return objDataset

        End Function

        Public Function CADListingGet(ByVal tnContractID As Integer, ByVal pblnCountOnly As Boolean, ByVal SessionGUID As String) As Integer

            Dim intRows As Integer
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_get", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@ID", tnContractID)
            objDatabase.Add("@CountOnly", pblnCountOnly)
            objDatabase.Add("@SessionGUID", SessionGUID)
            intRows = CInt(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

            Return intRows

        End Function

        Public Sub CADListingDelete(ByVal tnContractListingID As Integer, ByVal SessionGUID As String, Optional ByVal tblnNewRecord As Boolean = False, Optional ByVal pintContractID As Integer = 0)

            Dim objDataset As DataSet
            Dim objDatabase As Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_delete", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@ID", tnContractListingID)
            objDatabase.Add("@New", tblnNewRecord)
            objDatabase.Add("@ContractID", pintContractID)
            objDatabase.Add("@SessionGUID", SessionGUID)
            ' As in CADListingParse, the returned DataSet is stored in a local and not used again.
            objDataset = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' pobjDataSet is ByRef but is only read as XML. The caller's reference is never replaced.
        ''' </summary>
        Public Sub CADListingRevalidateMarks(ByVal pintContractID As Integer, ByRef pobjDataSet As DataSet, ByVal pblnUserRevalidate As Boolean, ByVal SessionGUID As String)

            Dim objDatabase As Support.Database

            ' This sends the dataset as XML together with the contract ID and the revalidate flag.
            ' Here the Execute result is not even assigned.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_revalidatemark", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Add("@contractid", pintContractID)
            objDatabase.Add("@UserRevalidate", pblnUserRevalidate)
            objDatabase.Add("@SessionGUID", SessionGUID)
            objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        End Sub

        Public Sub CADListingPerformPlateLogic(ByVal tnContractID As Integer)

            Dim objDatabase As Support.Database

            ' Unlike the other CAD listing calls, this one takes no SessionGUID.
            objDatabase = New VelveTra.Support.Database("p_obj_contract_prelimlisting_cadlisting_plate_logic", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@ID", tnContractID)
            ' Execute is asked for a DataSet, but the result is discarded, so only the procedure's
            ' effect on the database matters.
            objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' The dataset is only read as XML here too. tnInvalidMarksOnly defaults to 0.
        ''' </summary>
        Public Sub CADListingAutoMark(ByRef tobjDataSet As DataSet, ByVal tnAutoMarkingID As Integer, ByVal SessionGUID As String, Optional ByVal tnInvalidMarksOnly As Integer = 0)

            Dim objDatabase As Support.Database

            ' No contract ID is sent. Beyond the user and session, the procedure gets only the XML
            ' and the marking ID. CADListingAutoMark(ds, 3, guid) sends AutoMarking 3 and
            ' InvalidMarksOnly 0.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_automark", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@AutoMarking", tnAutoMarkingID)
            objDatabase.Add("@InvalidMarksOnly", tnInvalidMarksOnly)
            objDatabase.Add("@SessionGUID", SessionGUID)
            objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' By default this sends PersistCrossReferences 1, IgnoreInvalidMarks 0 and EDIFileID 0.
        ''' Returns the procedure's scalar as an Integer.
        ''' </summary>
        Public Function CADListingLoad(ByVal pintContractID As Integer, ByRef pobjDataSet As DataSet, ByVal SessionGUID As String, Optional ByVal pintPersistCrossReferences As Integer = 1, Optional ByVal pintIgnoreInvalidMarks As Integer = 0, Optional ByVal pintEDIFileID As Integer = 0) As Integer

            Dim objDatabase As Support.Database

            ' The three optional Integers are passed exactly as given. For example,
            ' CADListingLoad(7, ds, guid, 0, 1) sends PersistCrossReferences 0, IgnoreInvalidMarks
            ' 1 and EDIFileID 0.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_cadlisting_load", MyBase.ConnectString, True)

            objDatabase.Add("@username", MyBase.UserName)
            objDatabase.Add("@ContractID", pintContractID)
            objDatabase.Add("@PersistCrossReferences", pintPersistCrossReferences)
            objDatabase.Add("@IgnoreInvalidMarks", pintIgnoreInvalidMarks)
            objDatabase.Add("@EDIFileID", pintEDIFileID)
            objDatabase.Add("@SessionGUID", SessionGUID)
            ' The scalar is converted right in the Return statement, so the same CInt rules as in
            ' Insert apply, including the exception on DBNull.
            Return CInt(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))

        End Function

        Public Sub Calculate(ByVal tintContractListingID As Integer)

            Dim objDatabase As Support.Database

            ' This uses Me rather than MyBase for ConnectString and UserName. The class declares
            ' neither member, so both refer to the same inherited members the other methods use.
            objDatabase = New VelveTra.Support.Database("p_obj_customer_listing_calculate", Me.ConnectString, True)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@ID", tintContractListingID)
            ' The scalar is requested but not kept. Callers get nothing back and depend only on
            ' what the procedure changes.
            objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

    End Class
End Namespace
