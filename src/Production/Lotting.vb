' Moves contract marks through lotting and release. Three queries return the unlotted, lotted and
' released marks for a contract listing. The action methods lot a quantity of one mark into a lot,
' release marks, or undo a lot or a release. Lotting and release-all are addressed by mark or
' listing ID, while un-lotting, releasing and un-releasing are addressed by a transaction ID
' string. Every call sends the current user name first.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production

Public Class Lotting
    Inherits BaseBusinessObject

#Region " Constructors "

    Public Sub New( _
        ByVal tstrUserName As String, _
        ByVal tstrConnectString As String _
        )

        MyBase.New(tstrUserName, tstrConnectString)
        ' Names only the search and get-by-ID procedures. Insert, update, delete, export, import
        ' and delete-by-ID stay empty, and lotting changes go through the methods below instead.
        Me.TableAlias1 = "ProductionLotting"
        Me.TableAlias2 = "ProductionLotting_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAliasSearch = "ProductionLotting"
        Me.StoredProcInsert = ""
        Me.StoredProcUpdate = ""
        Me.StoredProcDelete = ""

        Me.StoredProcSearch = "p_obj_production_lotting_search"
        Me.StoredProcGetByID = "p_obj_production_lotting_getbyid"
        Me.StoredProcExport = ""
        Me.StoredProcImport = ""
        Me.StoredProcDeleteByID = ""

    End Sub

#End Region

    Public Overridable Function GetUnlottedMarks(ByVal tintContractListingID As Integer) As DataSet

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_get_unlotted_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tintContractListingID)

        Dim lobjReturn As DataSet
        lobjReturn = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

        lobjReturn.DataSetName = "ContractListing"
        Return lobjReturn

    End Function

    ''' <summary>
    ''' StatusID defaults to 0 and is always sent, so the procedure alone decides what 0 selects.
    ''' </summary>
    Public Overridable Function GetLottedMarks(ByVal tintContractListingID As Integer, Optional ByVal pintStatusID As Integer = 0) As DataSet

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_get_lotted_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tintContractListingID)
        lobjDatabase.Add("@StatusID", pintStatusID)

        Dim lobjReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

        lobjReturn.DataSetName = "ContractListing"
        Return lobjReturn

    End Function

    Public Overridable Function GetReleasedMarks(ByVal tintContractListingID As Integer) As DataSet

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_get_released_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tintContractListingID)

        Dim lobjReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

        lobjReturn.DataSetName = "ContractListing"
        Return lobjReturn

    End Function

    Public Overridable Sub LotMarks(ByVal tintContractMarkID As Integer, ByVal tintContractMarkPhaseID As Integer, ByVal tdblQuantityToLot As Double, ByVal pintLotID As Integer, Optional ByVal pblnAutoRelease As Boolean = False)

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_lot_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tintContractMarkID)
        lobjDatabase.Add("@ContractMarkPhaseID", tintContractMarkPhaseID)
        lobjDatabase.Add("@QuantityToLot", tdblQuantityToLot)
        lobjDatabase.Add("@lotid", pintLotID)

        If pblnAutoRelease Then
            lobjDatabase.Add("@AutoRelease", 1)
        End If

        lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Runs as a DataSet query but discards the result; the transaction ID string is passed exactly
    ''' as given.
    ''' </summary>
    Public Sub UnLotMarks(ByVal pstrTransactionID As String)

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_unlot_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@TransactionID", pstrTransactionID)

        lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

    End Sub
    Public Sub ReleaseMarks(ByVal pstrTransactionID As String)

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_release_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@TransactionID", pstrTransactionID)

        lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

    End Sub
    ''' <summary>
    ''' Takes a listing ID rather than a transaction ID, and discards the result.
    ''' </summary>
    Public Sub ReleaseAllMarks(ByVal tintContractListingID As Integer)

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_release_all_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@id", tintContractListingID)

        lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

    End Sub
    Public Sub UnReleaseMarks(ByVal pstrTransactionID As String)

        Dim lobjDatabase As Database = New Database("p_obj_production_lotting_unrelease_marks", Me.ConnectString, True)

        lobjDatabase.Add("@username", Me.UserName)
        lobjDatabase.Add("@TransactionID", pstrTransactionID)

        lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

    End Sub

End Class

End Namespace
