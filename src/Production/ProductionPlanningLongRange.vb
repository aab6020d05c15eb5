' Loads and saves long-range production planning data by calling the update and get procedures
' named in the constructor directly, not through inherited methods. Updatedata sends a changed
' DataSet as XML. The two RetrieveData overloads fetch either a date and facility window or a call
' with only the user name, and both pass the result through RenameDataTables.
Namespace Production
Public Class ProductionPlanningLongRange
    Inherits VelveTra.Base.BaseBusinessObject

    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ProductionPlanningLongRange"
        TableAlias2 = "CapacityAvailable"
        TableAlias3 = "ProductionPlanningLongRangeEvent"

        StoredProcUpdate = "p_obj_production_planning_longrange_update"
        StoredProcDelete = "p_obj_production_planning_longrange_delete"
        StoredProcGetByID = "p_obj_production_planning_longrange_get"

    End Sub

    Public Sub Updatedata(tdsUpdates As DataSet)
        Dim objDB As New VelveTra.Support.Database(StoredProcUpdate, ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@xml", tdsUpdates.GetXml)

        objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Dates arrive as strings and go to the procedure unconverted; the facility defaults to -1 and
    ''' is always sent.
    ''' </summary>
    Public Function RetrieveData(dteStartDate As String, dteEndDate As String, Optional tintFacility As Integer = -1) As DataSet

        Dim objDB As New VelveTra.Support.Database(StoredProcGetByID, ConnectString, True)
        objDB.Add("@username", UserName)
        objDB.Add("@StartDate", dteStartDate)
        objDB.Add("@EndDate", dteEndDate)
        objDB.Add("@Facility", tintFacility)


        RetrieveData = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        RenameDataTables(RetrieveData)
        For Each dt As DataTable In RetrieveData.Tables
            For Each dc As DataColumn In dt.Columns
                ' In columns whose names start with WKCom_, every space is replaced with ~#~, so
                ' "WKCom_Shop A" becomes "WKCom_Shop~#~A"; other columns keep their names.
                If (dc.ColumnName.StartsWith("WKCom_")) Then
                    dc.ColumnName = dc.ColumnName.Replace(" ", "~#~")
                End If
            Next
        Next

        Return RetrieveData
    End Function

    ''' <summary>
    ''' This overload sends only the user name and leaves WKCom_ column names exactly as returned.
    ''' </summary>
    Public Function RetrieveData() As DataSet

        Dim objDB As New VelveTra.Support.Database(StoredProcGetByID, ConnectString, True)
        objDB.Add("@username", UserName)

        RetrieveData = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        RenameDataTables(RetrieveData)
        Return RetrieveData
    End Function

End Class
End Namespace
