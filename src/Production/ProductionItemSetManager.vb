' Loads a production item set for a list of IDs in one procedure call and gives each of its 31
' result tables a fixed name. The names run from contract mark items through tasks, strategies,
' templates, workstations, rules and locations to the contract and its CAM data. The constructor
' sets no aliases or procedure names, so in this class only GetByIds names a procedure.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production

    Public Class ProductionItemSetManager
        Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

        End Sub

#End Region

        ''' <summary>
        ''' The IDs travel as one string and productionItemType as a Boolean, both unchanged. Names
        ''' are assigned by position, so the procedure must return at least 31 tables in exactly
        ''' this order. A missing table throws IndexOutOfRangeException, and a reordered one
        ''' silently receives the wrong name.
        ''' </summary>
        Public Function GetByIds(ByVal ids As String, ByVal productionItemType As Boolean) As DataSet
            Dim lobjDatabase As Database = New Database("p_obj_productionitemset_getbyids", Me.ConnectString, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ids", ids)
            lobjDatabase.Add("@productionItemType", productionItemType)

            Dim ds As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = "ProductionItemSet"
            ds.Tables(0).TableName = "ContractMarkItem"
            ds.Tables(1).TableName = "ContractMark"
            ds.Tables(2).TableName = "ContractItem"
            ds.Tables(3).TableName = "Item"
            ds.Tables(4).TableName = "SectionType"
            ds.Tables(5).TableName = "ProductionRequiredTaskInstance"
            ds.Tables(6).TableName = "ProductionRequiredTask"
            ds.Tables(7).TableName = "ProductionRequiredTaskInstanceProperty"
            ds.Tables(8).TableName = "ProductionRequiredTaskProperty"
            ds.Tables(9).TableName = "ProductionRuleParameterRequiredTaskProperty"
            ds.Tables(10).TableName = "ProductionRequiredTaskStrategy"
            ds.Tables(11).TableName = "ProductionRequiredTaskStrategyProcess"
            ds.Tables(12).TableName = "ProductionProcess"
            ds.Tables(13).TableName = "ProductionTemplateProcess"
            ds.Tables(14).TableName = "ProductionTemplate"
            ds.Tables(15).TableName = "ProductionTemplateRule"
            ds.Tables(16).TableName = "ProductionTemplateRuleParameter"
            ds.Tables(17).TableName = "ProductionTemplateProcessTiming"
            ds.Tables(18).TableName = "ProductionWorkstation"
            ds.Tables(19).TableName = "ProductionWorkstationRule"
            ds.Tables(20).TableName = "ProductionWorkstationRuleParameter"
            ds.Tables(21).TableName = "ProductionRule"
            ds.Tables(22).TableName = "ProductionRuleParameter"
            ds.Tables(23).TableName = "ProductionRuleProcessor"
            ds.Tables(24).TableName = "ItemLocation"
            ds.Tables(25).TableName = "ContractDrawing"
            ds.Tables(26).TableName = "Facility"
            ds.Tables(27).TableName = "ContractListing"
            ds.Tables(28).TableName = "Contract"
            ds.Tables(29).TableName = "ContractType"
            ds.Tables(30).TableName = "ContractItemCAM"
            Return ds
        End Function

    End Class

End Namespace
