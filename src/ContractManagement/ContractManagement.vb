' Defines three business objects over contract data: drawings, contract items and contract-item
' CAM records. Each derives from BaseBusinessObject and sets its table aliases and stored
' procedure names in its constructor. The extra methods name their procedures directly. Each
' builds a Database call, adds @username first and then its own parameters, and passes whole
' DataSets as XML from GetXml. DataSet results are named TableAlias1 & "Object" and then passed to
' the inherited RenameDataTables. Scalar results are either returned as an Integer or discarded.
Imports System.Data
Imports VelveTra.Support

Namespace ContractManagement

#Region "ContractDrawing"

    ''' <summary>
    ''' Business object for contract drawing rows; TableAlias3 and TableAlias4 add revision aliases,
    ''' and its one extra operation duplicates drawings.
    ''' </summary>
    Public Class ContractDrawing
        Inherits VelveTra.Base.BaseBusinessObject


        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractDrawing"
            TableAlias2 = "ContractDrawing_Meta"
            TableAlias3 = "ContractRevision"
            TableAlias4 = "ContractRevision_Meta"
            TableAliasSearch = "ContractDrawing"

            StoredProcInsert = "p_obj_contract_detailedlisting_drawing_insert"
            StoredProcUpdate = "p_obj_contract_detailedlisting_drawing_update"
            StoredProcDelete = "p_obj_contract_detailedlisting_drawing_delete"
            StoredProcDeleteByID = "p_obj_contract_detailedlisting_drawing_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_detailedlisting_drawing_getbyid"
        End Sub

        ''' <summary>
        ''' Sends the whole DataSet, serialized with GetXml, to the save-as-new procedure and
        ''' returns the procedure's scalar result converted with CInt; what that integer identifies
        ''' is decided by the procedure.
        ''' </summary>
        Public Function CopyDrawing(ByVal pobjDataSet As DataSet) As Integer
            Dim objDB As New Database("p_obj_contract_detailedlisting_drawing_save_as_new", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@XML", pobjDataSet.GetXml)
            Return CInt(objDB.Execute(Support.Database.ResultType.Scalar, , True))
        End Function

    End Class

#End Region

#Region "ContractItem"

    ''' <summary>
    ''' Only StoredProcGetByID names a procedure here; insert, update, delete, delete-by-id, search
    ''' and TableAliasSearch are all set to empty strings.
    ''' </summary>
    Public Class ContractItem
        Inherits VelveTra.Base.BaseBusinessObject


        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractItem"
            TableAlias2 = "ContractItem_Meta"
            TableAliasSearch = ""

            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcDeleteByID = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_detailedlisting_contractitem_getbyid"

        End Sub
    End Class

#End Region

#Region "ContractItemCAM"

    Public Class ContractItemCAM
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractItemCAM"
            TableAlias2 = "ContractItemCAM_Meta"
            TableAliasSearch = "ContractItemCAM"

            StoredProcInsert = "p_obj_contractitemcam_insert"
            StoredProcUpdate = "p_obj_contractitemcam_update"
            StoredProcDelete = "p_obj_contractitemcam_delete"
            StoredProcDeleteByID = "p_obj_contractitemcam_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contractitemcam_getbyid"
        End Sub

        Public Overridable Function GetLatest(ByVal ContractItemID As Integer, _
                                               ByVal ProductionProcessID As Integer, _
                                               ByVal WorkstationID As Integer, _
                                               Optional ByVal NestedCAM As Boolean = False, _
                                               Optional ByVal WorkOrderCAM As Boolean = False) As DataSet
            Dim objDB As New Database("p_obj_contractitemcam_getlatest", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", ContractItemID)
            objDB.Add("@ProductionProcessID", ProductionProcessID)
            objDB.Add("@WorkstationID", WorkstationID)
            objDB.Add("@NestedCAM", NestedCAM)
            objDB.Add("@WorkOrderCAM", WorkOrderCAM)
            Dim objDS As DataSet = CType(objDB.Execute(Support.Database.ResultType.DataSet, , True), DataSet)
            objDS.DataSetName = TableAlias1 & "Object"
            RenameDataTables(objDS)
            Return objDS
        End Function

        ''' <summary>
        ''' All three overloads call the same insert procedure with the DataSet as XML. This one
        ''' adds nothing else, the next adds process and workstation IDs, and the third adds the two
        ''' CAM flags. A parameter that an overload omits is not added to the call at all. The
        ''' scalar from Execute is discarded, and pobjDS, though passed ByRef, is only read.
        ''' </summary>
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet)
            Dim objDB As New Database("p_obj_contractitemcam_insert", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@XML", pobjDS.GetXml)

            objDB.Execute(Support.Database.ResultType.Scalar, , True)
        End Sub
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet, ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer)
            Dim objDB As New Database("p_obj_contractitemcam_insert", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@ProductionProcessID", ProductionProcessID)
            objDB.Add("@WorkstationID", ProductionWorkStationID)
            objDB.Add("@XML", pobjDS.GetXml)

            objDB.Execute(Support.Database.ResultType.Scalar, , True)
        End Sub
        Public Sub ContractItemCamInsert(ByRef pobjDS As DataSet, ByVal NestedCAM As Boolean, ByVal WorkOrderCAM As Boolean)
            Dim objDB As New Database("p_obj_contractitemcam_insert", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@NestedCAM", NestedCAM)
            objDB.Add("@WorkOrderCAM", WorkOrderCAM)
            objDB.Add("@XML", pobjDS.GetXml)

            objDB.Execute(Support.Database.ResultType.Scalar, , True)
        End Sub

        Public Function CheckForNonMasterCAM(ByVal ContractItemID As Integer) As DataSet
            Dim objDB As New Database("p_obj_contractitemcam_getbyid", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", ContractItemID)
            objDB.Add("@MasterCAMOnly", 0)
            Dim objDS As DataSet = CType(objDB.Execute(Support.Database.ResultType.DataSet, , True), DataSet)
            objDS.DataSetName = TableAlias1 & "Object"
            RenameDataTables(objDS)
            Return objDS
        End Function

        Public Function CheckForNonMasterCAMForContract(ByVal ContractID As Integer) As DataSet
            Dim objDB As New Database("p_obj_contract_detailedlisting_get_contractitemcam", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@ContractID", ContractID)
            objDB.Add("@NonMasterCAM", 1)
            Dim objDS As DataSet = CType(objDB.Execute(Support.Database.ResultType.DataSet, , True), DataSet)
            objDS.DataSetName = TableAlias1 & "Object"
            RenameDataTables(objDS)
            Return objDS
        End Function


    End Class

#End Region


End Namespace
