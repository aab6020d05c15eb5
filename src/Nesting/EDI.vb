' Wraps the stored procedures behind EDI file exchange with suppliers and fabricators. They cover
' listing suppliers and sent or received files, creating preliminary or detailed files, and
' recording a received file. They also read file contents back, send again, resend, cancel, mark
' files as sent, and feed received items into nesting, purchase orders and sales orders. Each
' method builds one Database call, adds the current user name first and then its own parameters,
' and runs it. For most DataSet results it then renames the returned tables by position, so
' callers and XML output can address them by name. The methods share no state beyond the user name
' and connection string held by the base object.
Imports System.Xml

Imports VelveTra.Base
Imports VelveTra.Support

Namespace Nesting

Public Class EDI
    Inherits BaseBusinessObject

#Region " Constructors "

    ''' <summary>
    ''' Leaves every alias and procedure name empty except delete-by-ID, so that is the only
    ''' standard base operation with a procedure here; all other EDI work goes through the named
    ''' methods below.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        Me.TableAlias1 = ""
        Me.TableAlias1 = ""
        Me.TableAlias2 = ""
        Me.TableAliasSearch = ""
        Me.StoredProcInsert = ""
        Me.StoredProcUpdate = ""
        Me.StoredProcDeleteByID = "p_obj_production_edifile_deletebyid"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = ""
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The whole SourceItems DataSet is serialized with GetXml and sent as one XML string
    ''' parameter, so passing Nothing throws before any database call. The result keeps its default
    ''' table names.
    ''' </summary>
    Public Function GetSuppliers(ByVal intContractID As Integer, ByVal intMode As Integer, ByVal SourceItems As DataSet) As DataSet

        Dim objDatabase As Database = New Database("p_obj_Production_EDI_Suppliers_Select", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@ContractID", intContractID)
        objDatabase.Add("@Mode", intMode)
        objDatabase.Add("@SourceItems", SourceItems.GetXml)

        Dim dsReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return (dsReturn)
    End Function
    ''' <summary>
    ''' Returns the procedure's result for the batch number, contract and nesting result unchanged,
    ''' without renaming any table.
    ''' </summary>
    Public Function GetSuppliersNotSentTo(ByVal strEDIBatchNo As String, ByVal intContractID As Integer, ByVal intNestingResultID As Integer) As DataSet

        Dim objDatabase As Database = New Database("p_obj_Production_EDI_Suppliers_Select_Not_Sent_To", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@EDIBatchNo", strEDIBatchNo)
        objDatabase.Add("@ContractID", intContractID)
        objDatabase.Add("@NestingResultID", intNestingResultID)

        Dim dsReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return (dsReturn)
    End Function
    ''' <summary>
    ''' The licence mode travels as a Byte, and the result comes back with its default table names.
    ''' </summary>
    Public Function GetSentEDIFiles(ByVal pintLicenceMode As Byte, ByVal pintContractListingID As Integer) As DataSet

        Dim objDatabase As Database = New Database("p_obj_production_edifiles_sent", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@LicenceMode", pintLicenceMode)
        objDatabase.Add("@ContractListingID", pintContractListingID)

        Dim dsReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return (dsReturn)
    End Function
    ''' <summary>
    ''' The optional interface type defaults to 0, and that 0 is always sent rather than left out.
    ''' By contrast, Nesting adds its CancelRecentlyUsed flag only when it is set.
    ''' </summary>
    Public Function GetReceivedEDIFiles(ByVal pintLicenceMode As Byte, Optional ByVal pintCadInterfaceTypeID As Byte = 0) As DataSet

        Dim objDatabase As Database = New Database("p_obj_production_edifiles_received", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@LicenceMode", pintLicenceMode)
        objDatabase.Add("@CadInterfaceTypeID", pintCadInterfaceTypeID)

        Dim dsReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return (dsReturn)
    End Function

    ''' <summary>
    ''' The type value chooses the procedure. Exactly EDIPrelimFabricator gives the preliminary one,
    ''' and any other value gives the detailed one. The result must hold at least two tables, which
    ''' are renamed EMail and Table on return.
    ''' </summary>
    Public Function EDIFileFabricatorInsert(ByVal intContractId As Integer, _
                                            ByVal intEDIFileType As Integer, _
                                            ByVal strXML As String, _
                                            ByVal intSupplierId As Integer, _
                                            ByVal intNestingResultId As Integer, _
                                            ByVal intPurchaseOrderID As Integer, _
                                            ByVal intBatchNo As Integer, _
                                            ByVal intWorkstationID As Integer, _
                                            ByVal blnCutToLength As Boolean) As DataSet

        Dim objReturn As DataSet = Nothing
        Dim objDatabase As Database = Nothing

        If intEDIFileType = VelveTra.CADInterfaceType.EDIPrelimFabricator Then
            objDatabase = New Database("p_obj_production_edifile_fabricator_createprelim", ConnectString, True)
        Else
            objDatabase = New Database("p_obj_production_edifile_fabricator_createdetailed", ConnectString, True)
        End If

        With objDatabase
            .Add("@UserName", UserName)
            .Add("@ContractID", intContractId)
            .Add("@XMLMarkItems", strXML)
            .Add("@SupplierId", intSupplierId)
            .Add("@NestingResultId", intNestingResultId)
            .Add("@PurchaseOrderID", intPurchaseOrderID)
            .Add("@BatchNo", intBatchNo)
            .Add("@WorkstationID", intWorkstationID)
            ' Only the detailed procedure receives @CutToLength, and a preliminary file ignores
            ' blnCutToLength. This test must therefore stay in step with the one that picked the
            ' procedure above.
            If intEDIFileType <> VelveTra.CADInterfaceType.EDIPrelimFabricator Then
                .Add("@CutToLength", blnCutToLength)
            End If

        End With

        objReturn = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Tables(0) is renamed first. If it still carried the name Table, giving that name to
        ' Tables(1) first would clash, because a DataSet rejects two tables with the same name. A
        ' result with fewer than two tables throws IndexOutOfRangeException here.
        objReturn.Tables(0).TableName = "EMail"
        objReturn.Tables(1).TableName = "Table"


        objDatabase = Nothing

        Return (objReturn)
    End Function

    ''' <summary>
    ''' Has the same shape as the fabricator insert but is keyed only by contract. EDIPrelimSupplier
    ''' picks the preliminary procedure and any other value the detailed one, and the same two-table
    ''' renaming applies.
    ''' </summary>
    Public Function EDIFileSupplierInsert(ByVal intContractID As Integer, ByVal intEDIFileType As Integer) As DataSet

        Dim objReturn As DataSet = Nothing
        Dim objDatabase As Database = Nothing

        If intEDIFileType = VelveTra.CADInterfaceType.EDIPrelimSupplier Then
            objDatabase = New Database("p_obj_production_edifile_supplier_createprelim", ConnectString, True)
        Else
            objDatabase = New Database("p_obj_production_edifile_supplier_createdetailed", ConnectString, True)
        End If

        With objDatabase
            .Add("@UserName", UserName)
            .Add("@ContractID", intContractID)
        End With

        objReturn = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objReturn.Tables(0).TableName = "EMail"
        objReturn.Tables(1).TableName = "Table"

        objDatabase = Nothing

        Return (objReturn)
    End Function


    ''' <summary>
    ''' Sends the file ID, XML body and e-mail address. The scalar the procedure returns becomes the
    ''' Integer function value.
    ''' </summary>
    Public Function EDIFileReceived(ByVal strID As String, ByVal strXML As String, ByVal strEMail As String) As Integer
        Dim objDatabase As New Database("p_obj_Production_EDIFile_Received", Me.ConnectString, True)
        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@ID", strID)
            .Add("@XML", strXML)
            .Add("@EMail", strEMail)
        End With

        Return (objDatabase.Execute(Database.ResultType.Scalar, False, True))
    End Function
    ''' <summary>
    ''' Naming the DataSet CADFile and its first table Item makes GetXml produce a CADFile root with
    ''' one Item element per row. For example, two rows give two Item elements under CADFile. Any
    ''' further tables keep their default names.
    ''' </summary>
    Public Function GetEDIFileData(ByVal intEDIFileID As Integer, ByVal pintEDIFileTypeID As Byte, ByVal pintEDISentReceived As Byte) As DataSet

        Dim objDatabase As Database = New Database("p_obj_production_edifile_getfromtable", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@EDIFileID", intEDIFileID)
        objDatabase.Add("@FileType", pintEDIFileTypeID)
        objDatabase.Add("@SentReceived", pintEDISentReceived)

        Dim dsReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        dsReturn.DataSetName = "CADFile"
        dsReturn.Tables(0).TableName = "Item"

        Return (dsReturn)
    End Function

    ''' <summary>
    ''' Runs the send-again procedure for one supplier, contract and nesting result. The result must
    ''' again hold at least two tables, renamed EMail and Table in the same order as in the insert
    ''' methods.
    ''' </summary>
    Public Function EDIFileSendAgain(ByVal intSupplierID As Integer, ByVal intContractID As Integer, ByVal intNestingResultID As Integer) As DataSet

        Dim objDatabase As New Database("p_obj_Production_EDIFile_Send_Again", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@SupplierID", intSupplierID)
            .Add("@ContractID", intContractID)
            .Add("@NestingResultID", intNestingResultID)
        End With

        Dim objReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objReturn.Tables(0).TableName = "EMail"
        objReturn.Tables(1).TableName = "Table"

        objDatabase = Nothing

        Return (objReturn)
    End Function

    ''' <summary>
    ''' Returns the cancel procedure's result without renaming any table.
    ''' </summary>
    Public Function EDIFileCancel(ByVal intEDIFileId As Integer) As DataSet

        Dim objDatabase As New Database("p_obj_Production_EDIFile_Cancel", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileId", intEDIFileId)
        End With

        Dim objReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDatabase = Nothing

        Return (objReturn)
    End Function

    Public Function EDIFileResend(ByVal intEDIFileId As Integer, _
                                  ByVal strEDIFileType As String, _
                                  ByVal pintLicenceMode As Byte) As DataSet

        Dim objDatabase As New Database("p_obj_production_edifile_resend", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileId", intEDIFileId)
            .Add("@FileType", strEDIFileType)
            .Add("@LicenceMode", pintLicenceMode)
        End With

        Dim objReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDatabase = Nothing

        objReturn.Tables(0).TableName = "EMail"
        objReturn.Tables(1).TableName = "Table"

        Return (objReturn)
    End Function

    ''' <summary>
    ''' Reads one EDI file's items as parent bars with their marks. EDIPrelimSupplier selects the
    ''' preliminary items procedure and any other value the detailed one. The first two result
    ''' tables must be ParentBar and Marks, and each must have BarNo and StatusID columns.
    ''' </summary>
    Public Function EDIFileSelectItems(ByVal intEDIFileID As Integer, ByVal intCADInterfaceType As Integer) As DataSet

        Dim objRelation As DataRelation
        Dim objReturn As DataSet
        Dim objParentColumns() As DataColumn
        Dim objChildColumns() As DataColumn

        Dim objDatabase As Database = Nothing

        If intCADInterfaceType = VelveTra.CADInterfaceType.EDIPrelimSupplier Then
            objDatabase = New Database("p_obj_production_edifiles_fabricator_select_prelim_items", Me.ConnectString, True)
        Else
            objDatabase = New Database("p_obj_production_edifiles_fabricator_select_detailed_items", Me.ConnectString, True)
        End If

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileId", intEDIFileID)
        End With

        objReturn = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objReturn.Tables(0).TableName = "ParentBar"
        objReturn.Tables(1).TableName = "Marks"

        ' The relation joins on the pair BarNo and StatusID, so a mark belongs to a bar only when
        ' both values match. For example, a mark with BarNo 3 and StatusID 2 falls under the bar
        ' row 3/2, not under 3/1.
        objParentColumns = New DataColumn() _
            {objReturn.Tables("ParentBar").Columns("BarNo"), objReturn.Tables("ParentBar").Columns("StatusID")}

        objChildColumns = New DataColumn() _
            {objReturn.Tables("Marks").Columns("BarNo"), objReturn.Tables("Marks").Columns("StatusID")}

        objRelation = New DataRelation("Marks", _
                                        objParentColumns, _
                                        objChildColumns)

        ' Adding the relation also creates a unique constraint on the parent pair and a foreign
        ' key on the child pair. Duplicate ParentBar pairs, or a Marks row with no matching bar,
        ' make this line throw. A missing column leaves Nothing in the column arrays and fails
        ' when the relation is built.
        objReturn.Relations.Add(objRelation)
        ' Nested makes GetXml write each Marks row inside its ParentBar element rather than as a
        ' separate list after the bars.
        objRelation.Nested = True

        objDatabase = Nothing

        Return (objReturn)
    End Function

    ''' <summary>
    ''' Sends the chosen items as one XML string for a given EDI file and supplier, and passes
    ''' AutoReleasePO through unchanged. The first returned table is renamed PurchaseOrders, so at
    ''' least one table must come back.
    ''' </summary>
    Public Function EDIFileNestingInsert(ByVal intEDIFileID As Integer, _
                                         ByVal intSupplierID As Integer, _
                                         ByVal dsItems As DataSet, _
                                         ByVal pintCadInterfaceTypeID As Byte, _
                                         ByVal AutoReleasePO As Boolean) As DataSet


        Dim objDatabase As Database = New Database("p_obj_production_edifiles_nesting_insert", Me.ConnectString, True)
        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileId", intEDIFileID)
            .Add("@SupplierID", intSupplierID)
            .Add("@XML", dsItems.GetXml)
            .Add("@CadInterfaceTypeID", pintCadInterfaceTypeID)
            .Add("@AutoReleasePO", AutoReleasePO)

        End With

        Dim objReturn As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objReturn.Tables(0).TableName = "PurchaseOrders"

        objDatabase = Nothing

        Return (objReturn)
    End Function

    ''' <summary>
    ''' Serializes the whole results DataSet with GetXml, and the scalar the procedure returns
    ''' becomes the Integer result.
    ''' </summary>
    Public Function EDIFileSalesOrderInsert(ByVal intContractID As Integer, ByVal dsResults As DataSet) As Integer


        Dim objDatabase As New Database("p_obj_contractnesting_salesorder_insert", Me.ConnectString, True)
        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@ContractID", intContractID)
            .Add("@XML", dsResults.GetXml)
        End With

        Return (objDatabase.Execute(Database.ResultType.Scalar, False, True))
    End Function

    Public Function ReceivedEDIFileCount(ByVal pintLicenceMode As Byte) As DataSet
        Dim objDatabase As New Database("p_obj_production_edifiles_received_count", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@LicenceMode", pintLicenceMode)
        End With

        Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
    End Function

    ''' <summary>
    ''' Passes PrelimDetail through as a Byte, and the scalar result becomes the Integer function
    ''' value.
    ''' </summary>
    Public Function PurchaseOrderInsert(ByVal intContractID As Integer, ByVal intPrelimDetail As Byte) As Integer


        Dim objDatabase As New Database("p_obj_production_edifiles_purchaseorder_insert", Me.ConnectString, True)
        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@ContractID", intContractID)
            .Add("@PrelimDetail", intPrelimDetail)
        End With

        Return (objDatabase.Execute(Database.ResultType.Scalar, False, True))
    End Function

    ''' <summary>
    ''' Discards the procedure's scalar result, so only a thrown error reaches the caller.
    ''' </summary>
    Public Sub UpdateEDIFileToSent(ByVal pEDIFileID As Integer, ByVal pLicenceMode As Integer)
        Dim objDatabase As New Database("p_obj_production_edifiles_updatetosent", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileID", pEDIFileID)
            .Add("@LicenceMode", pLicenceMode)
        End With

        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Also discards the scalar result; the caller learns nothing back unless the call throws.
    ''' </summary>
    Public Sub EDIFileCheckIfSent(ByVal pEDIFileID As Integer)
        Dim objDatabase As New Database("p_obj_production_edifiles_checkifsent", Me.ConnectString, True)

        With objDatabase
            .Add("@UserName", Me.UserName)
            .Add("@EDIFileID", pEDIFileID)
        End With

        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

#End Region

End Class


End Namespace
