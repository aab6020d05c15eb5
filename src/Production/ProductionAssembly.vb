' Wraps production assembly transactions as a business object: the constructor configures the base
' class with table aliases and stored procedure names, and the extra methods call
' assembly-specific stored procedures directly. Each extra method builds a Support.Database
' command, adds the current UserName as @username, adds its own parameters and executes. The four
' user-field overrides briefly point TableAlias1 at "InventoryTransfer" around the base call, then
' put back the constructor's value.
Imports VelveTra.Base
Imports VelveTra.Support


Namespace Production

Public Class ProductionAssembly
    Inherits BaseBusinessObject
#Region "Class Variables"
    
#End Region

#Region "Properties"

#Region "Get-Set-Enumeration"

#End Region

#End Region

#Region "Constructors"
    'Constructor
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        ' Aliases come in pairs: production, out and in tables, each followed by its _Meta table.
        ' Searching uses the separate transfer alias set below.
        TableAlias1 = "ItemInventoryProduction"
        TableAlias2 = "ItemInventoryProduction_Meta"
        TableAlias3 = "ItemInventoryOut"
        TableAlias4 = "ItemInventoryOut_Meta"
        TableAlias5 = "ItemInventoryIn"
        TableAlias6 = "ItemInventoryIn_Meta"

        TableAliasSearch = "ItemInventoryTransfer"
        StoredProcInsert = "p_obj_Production_Assembly_insert"
        StoredProcUpdate = "p_obj_Production_Assembly_update"
        StoredProcDelete = "p_obj_Production_Assembly_delete"
        StoredProcSearch = "p_obj_Production_Assembly_search"
        StoredProcGetByID = "p_obj_Production_Assembly_getbyid"
        StoredProcDeleteByID = "p_obj_production_assembly_deletebyid"
    End Sub
#End Region

    ''' <summary>
    ''' The location, phase and lot filters default to -1 and are always sent, so the stored
    ''' procedure receives -1 for any filter the caller omits.
    ''' </summary>
    Public Function GetMarks(ByVal pintContractID As Integer, Optional ByVal pintLocationID As Integer = -1, Optional ByVal pintPhaseID As Integer = -1, Optional ByVal pintLotID As Integer = -1) As DataSet
        Dim lobjData As New Support.Database("p_obj_production_assembly_get_marks", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintContractID)
        lobjData.Add("@LocationID", pintLocationID)
        lobjData.Add("@phaseid", pintPhaseID)
        lobjData.Add("@lotid", pintLotID)
        ' Only the contract ID and optional filters shape the result. This class does no filtering
        ' or shaping of its own.
        Dim Result As DataSet = lobjData.Execute(Database.ResultType.DataSet, False, True)
        Return Result
    End Function

    Public Function GetLocations(ByVal pintContractID As Integer) As DataSet
        Dim lobjData As New Support.Database("p_obj_production_assembly_get_locations", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintContractID)
        Dim Result As DataSet = lobjData.Execute(Database.ResultType.DataSet, False, True)
        Return Result
    End Function

    Public Sub AddMarkToAssemble(ByVal pintTransactionID As Integer, ByVal pintMarkID As Integer, ByVal pdblQuantity As Double, ByVal pintSourceLocationID As Integer, ByVal pintTargetLocationID As Integer, ByVal pobjYardReference As Object, ByVal pobjTrackingNumber As Object, ByVal pintItemClassificationID As Integer, ByVal pintContractMarkPhaseLotID As Integer, ByVal pintCostCodeID As Integer)
        Dim lobjData As New Support.Database("p_obj_production_assembly_mark_add", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintTransactionID)
        lobjData.Add("@markid", pintMarkID)
        lobjData.Add("@Quantity", pdblQuantity)
        lobjData.Add("@Sourcelocationid", pintSourceLocationID)
        lobjData.Add("@ItemLocationID", pintTargetLocationID)
        lobjData.Add("@CostCodeID", pintCostCodeID)
        ' Yard reference and tracking number are typed Object so callers can pass DBNull.Value. In
        ' that case the parameter is left out entirely instead of being sent as null. Nothing is
        ' not DBNull, so a Nothing value is still added.
        If Not IsDBNull(pobjYardReference) Then lobjData.Add("@YardReference", pobjYardReference)
        If Not IsDBNull(pobjTrackingNumber) Then lobjData.Add("@TrackingNumber", pobjTrackingNumber)
        lobjData.Add("@ItemClassificationID", pintItemClassificationID)
        lobjData.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
        ' The returned DataSet is discarded. The call is made only for its effect on the database.
        lobjData.Execute(Database.ResultType.DataSet, False, True)
    End Sub

    ''' <summary>
    ''' Lists the lines of one transaction, whose line IDs are what DeleteMarkToAssemble expects.
    ''' </summary>
    Public Function GetAssemblyLines(ByVal pintTransactionID As Integer) As DataSet
        Dim lobjData As New Support.Database("p_obj_production_assembly_get_lines", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintTransactionID)
        Dim Result As DataSet = lobjData.Execute(Database.ResultType.DataSet, False, True)
        Return Result
    End Function

    Public Sub DeleteMarkToAssemble(ByVal pintTransactionLineID As Integer)
        Dim lobjData As New Support.Database("p_obj_production_assembly_mark_delete", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintTransactionLineID)
        lobjData.Execute(Database.ResultType.DataSet, False, True)
    End Sub

    Public Function GetCompletedContractListingInventory(ByVal pintContractListingID As Integer) As DataSet
        Dim lobjData As New Support.Database("p_obj_production_assembly_completed_contract_inventory", ConnectString, True)
        lobjData.Add("@username", UserName)
        lobjData.Add("@id", pintContractListingID)
        Dim Result As DataSet = lobjData.Execute(Database.ResultType.DataSet, False, True)
        Return Result
    End Function


#Region "Overrides"
    'Overriding BOName Property
    Public Overrides ReadOnly Property GetBusinessObjectName() As String
        Get
            ' Fixed name the base class can use to identify this object type.
            Return "ProductionAssembly"
        End Get
    End Property

    Public Overrides Function GetUserFieldData(ByVal pIntID As Int32) As System.Data.DataSet
        ' User-field definitions and values for this object are read under the transfer alias, not
        ' the production one.
        Me.TableAlias1 = "InventoryTransfer"
        Dim Result As DataSet = MyBase.GetUserFieldData(pIntID)
        ' Restores the constructor's alias so later calls on this instance see
        ' "ItemInventoryProduction" again.
        Me.TableAlias1 = "ItemInventoryProduction"
        Return Result
    End Function

    ''' <summary>
    ''' Uses the same swap-and-restore pattern as GetUserFieldData, for the field definitions.
    ''' </summary>
    Public Overrides Function GetUserFields() As System.Data.DataSet
        Me.TableAlias1 = "InventoryTransfer"
        Dim Result As DataSet = MyBase.GetUserFields()
        Me.TableAlias1 = "ItemInventoryProduction"
        Return Result
    End Function

    ''' <summary>
    ''' Saves values for one entity under the transfer alias, then restores the production alias.
    ''' </summary>
    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        Me.TableAlias1 = "ItemInventoryProduction"
    End Sub

    ''' <summary>
    ''' Saves field definitions under the transfer alias, matching where GetUserFields reads them.
    ''' </summary>
    Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
        Me.TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFields(objDataSet)
        Me.TableAlias1 = "ItemInventoryProduction"
    End Sub


#End Region

End Class

End Namespace
