' Supports detailed production planning through direct stored procedure calls rather than the
' inherited standard operations; only TableAlias1 is set and no procedure names are configured.
' Each method sends the current UserName plus its arguments, passing any DataSet argument as its
' XML text. It then either renames the result's tables for the caller or runs an update and
' ignores what comes back.
Namespace Production
Public Class ProductionPlanningDetail
    Inherits VelveTra.Base.BaseBusinessObject

    'Constructor
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "DetailedPlanning"

    End Sub
#Region " Public Methods "

    Public Overloads Function GetUnplannedItems(ByVal FacilityID As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ByVal PlannedData As DataSet) As DataSet
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_detailedplanning_unplanned", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@FacilityID", FacilityID)
        objDB.Add("@FromDate", FromDate)
        objDB.Add("@ToDate", ToDate)
        ' The caller's planned work travels as XML alongside the facility and date range.
        objDB.Add("@xml", PlannedData.GetXml)

        GetUnplannedItems = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetUnplannedItems.DataSetName = "UnplannedWork"

        ' Renaming Tables(0) means a result with no tables throws IndexOutOfRangeException here.
        GetUnplannedItems.Tables(0).TableName = "UnplannedWork"
    End Function
    Public Function GetWorkOrders(ByVal SelectData As DataSet, ByVal StartDate As Date, ByVal EndDate As Date, ByVal ExcludeStarted As Boolean, ByVal IncludeClosed As Boolean, ByVal ExcludeNonWorkStation As Boolean) As DataSet
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_detailedplanning_workorders", ConnectString, True)
        objDB.Add("@UserName", UserName)
        ' The selection DataSet travels as XML in @PlanningDetail; the three Booleans go as
        ' separate flags.
        objDB.Add("@PlanningDetail", SelectData.GetXml)
        objDB.Add("@StartDate", StartDate)
        objDB.Add("@EndDate", EndDate)
        objDB.Add("@ExcludeStarted", ExcludeStarted)
        objDB.Add("@IncludeClosed", IncludeClosed)
        objDB.Add("@ExcludeNonWorkStation", ExcludeNonWorkStation)

        GetWorkOrders = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetWorkOrders.DataSetName = "WorkOrders"
        ' The procedure must return at least two tables, the first becoming WorkOrders and the
        ' second AlternateWorkStations; a missing second table throws.
        GetWorkOrders.Tables(0).TableName = "WorkOrders"
        GetWorkOrders.Tables(1).TableName = "AlternateWorkStations"
        Return GetWorkOrders

    End Function
    Public Sub CancelWorkOrder(ProductionWorkOrderID As Integer, LotID As Integer)
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_planning_detail_cancel_workorder", ConnectString, True)
        objDB.Add("@UserName", UserName)
        objDB.Add("@ProductionWorkOrderID", ProductionWorkOrderID)
        objDB.Add("@LotID", LotID)
        ' Runs with a scalar result type and ignores the value, so the only effect is in the
        ' database.
        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub
    Public Sub ReallocateProcess(ByVal LotID As Integer, ByVal WorkOrderTypeID As Integer,
                                 ByVal ProductionWorkOrderID As Integer, ByVal ProductionProcessID As Integer,
                                 ByVal ProductionWorkStationID As Integer, ByVal OldProductionWorkStationID As Integer,
                                 ByVal OldItemLocationID As Integer, ByVal FixedMinutes As Double, ByVal PerUnitMinutes As Double)
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_detailedplanning_update_process", ConnectString, True)
        ' Both the new and the old workstation are sent, together with the old item location, so
        ' the procedure receives the old and new placement in one call. Fixed and per-unit minutes
        ' go as Doubles.
        objDB.Add("@UserName", UserName)
        objDB.Add("@LotID", LotID)
        objDB.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDB.Add("@ProductionWorkOrderID", ProductionWorkOrderID)
        objDB.Add("@ProductionProcessID", ProductionProcessID)
        objDB.Add("@ProductionWorkStationID", ProductionWorkStationID)
        objDB.Add("@OldProductionWorkStationID", OldProductionWorkStationID)
        objDB.Add("@OldItemLocationID", OldItemLocationID)
        objDB.Add("@FixedMinutes", FixedMinutes)
        objDB.Add("@PerUnitMinutes", PerUnitMinutes)
        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Function GetWorkOrdersPriority(ByVal SelectData As DataSet, ByVal StartDate As Date, ByVal EndDate As Date) As DataSet
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_detailedplanning_workorderpriority", ConnectString, True)
        objDB.Add("@UserName", UserName)
        ' Uses the same XML selection as GetWorkOrders but without the flags, and only the first
        ' table is renamed.
        objDB.Add("@PlanningDetail", SelectData.GetXml)
        objDB.Add("@StartDate", StartDate)
        objDB.Add("@EndDate", EndDate)

        GetWorkOrdersPriority = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetWorkOrdersPriority.DataSetName = "WorkOrders"
        GetWorkOrdersPriority.Tables(0).TableName = "WorkOrders"

    End Function

    Public Sub SaveWorkOrdersPriority(ByVal PriorityData As DataSet, ByVal StartDate As Date)
        ' Executes a stored procedure

        Dim objDB As New VelveTra.Support.Database("p_obj_production_detailedplanning_workorderpriority_update", ConnectString, True)
        objDB.Add("@UserName", UserName)
        ' The edited priorities go back as XML with the start date; the value Execute returns is
        ' held in a local and never read.
        objDB.Add("@PriorityData", PriorityData.GetXml)
        objDB.Add("@StartDate", StartDate)

        Dim ds As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

#End Region

End Class
End Namespace
