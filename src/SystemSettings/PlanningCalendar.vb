' Handles planning calendars and their child records (work weeks with time periods and working
' times, base calendars and exceptions) over stored procedures through the Database helper. A
' calendar belongs to a facility, an employee or a production workstation. The entity-specific
' search, insert and working-time methods each pass through one private helper (CalendarSearch,
' InsertAlt or GetEffectiveCalendar), which sends only the owner IDs that are positive. The
' generic Search and Insert and the user-field, restriction and permission overrides throw
' NotSupportedException. Result tables are renamed with the TableAlias values so callers see fixed
' names. Every child insert and update, and InsertAlt, runs StripMetadata on the DataSet before
' sending its XML.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings

    Public Class PlanningCalendar
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "PlanningCalendar"
            TableAlias2 = "PlanningCalendarBase"
            TableAlias3 = "PlanningWorkWeek"
            TableAlias4 = "PlanningTimePeriod"
            TableAlias5 = "PlanningWorkingTime"
            ' TableAlias3 to TableAlias6 name the work-week, time-period, working-time and
            ' exception tables, which the child-record methods below use when renaming result
            ' sets.
            TableAlias6 = "PlanningException"

            TableAliasSearch = "PlanningCalendar"

            StoredProcSearch = "p_obj_planningcalendar_search"
            StoredProcGetByID = "p_obj_planningcalendar_getbyid"
            StoredProcInsert = "p_obj_planningcalendar_insert"
            StoredProcUpdate = "p_obj_planningcalendar_update"
            ' For deletion only StoredProcDeleteByID is set, and no export or import procedure is
            ' assigned.
            StoredProcDeleteByID = "p_obj_planningcalendar_deletebyid"

        End Sub

        ''' <summary>
        ''' Get the Facility Working time (planned time periods)
        ''' for the effective calendar dates and times
        ''' </summary>
        ''' <param name="FacilityID">Facility ID</param>
        ''' <param name="FromDate">From date to check</param>
        ''' <param name="ToDate">To date to check</param>
        ''' <param name="CalendarID">Optional. Default is -1 (no calendar).
        ''' Specific calendar ID to use. 
        ''' This is intended for testing a calendar,
        ''' when the calendar ID is being test-defined in the GUI before it is validly linked to the Facility.
        ''' </param>
        ''' <returns>List of PlanningWorkingTime</returns>
        Public Function GetFacilityWorkingTime(ByVal FacilityID As Integer,
                                               ByVal FromDate As DateTime, ByVal ToDate As DateTime, _
                                               Optional ByVal CalendarID As Integer = -1) As DataSet
            ' Only the facility path forwards CalendarID, and GetEffectiveCalendar sends it only
            ' together with a positive FacilityID.
            Return GetEffectiveCalendar(FromDate, ToDate, FacilityID, CalendarID)

        End Function

        Public Function FacilityCalendarSearch(ByVal FacilityID As Integer, ByVal Params() As Object) As DataSet
            ' Params holds rows, ID and name in that order; CalendarSearch pads it and decides
            ' which entries are sent.
            Return CalendarSearch(Params, FacilityID)
        End Function

        ''' <summary>
        ''' Create Facility Calendar
        ''' </summary>
        ''' <param name="FacilityID">The Facility ID to be linked to</param>
        ''' <param name="CalendarDataset">Calendar data to save</param>
        ''' <returns>Integer, the new Calendar ID</returns>
        Public Function FacilityCalendarInsert(ByVal FacilityID As Integer, ByVal CalendarDataset As DataSet) As Integer
            ' FacilityID goes in the second position, so @FacilityID is the only owner ID sent
            ' with the XML, and only when it is positive.
            Return InsertAlt(CalendarDataset, FacilityID)
        End Function


        ''' <summary>
        ''' Get the Employee Working time (planned time periods)
        ''' for the effective calendar dates and times
        ''' </summary>
        ''' <param name="EmployeeID">Employee ID</param>
        ''' <param name="FromDate">From date to check</param>
        ''' <param name="ToDate">To date to check</param>
        ''' <returns>List of PlanningWorkingTime</returns>
        Public Function GetEmployeeWorkingTime(ByVal EmployeeID As Integer,
                                               ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataSet
            ' The empty argument slots skip FacilityID and CalendarID, so EmployeeID lands in the
            ' fifth parameter and is the only owner ID sent.
            Return GetEffectiveCalendar(FromDate, ToDate, , , EmployeeID)

        End Function

        Public Function EmployeeCalendarSearch(ByVal EmployeeID As Integer, ByVal Params() As Object) As DataSet
            ' Skipping FacilityID places EmployeeID in the search helper's third parameter.
            Return CalendarSearch(Params, , EmployeeID)
        End Function

        ''' <summary>
        ''' Create Employee Calendar
        ''' </summary>
        ''' <param name="EmployeeID">The Employee ID to be linked to</param>
        ''' <param name="CalendarDataset">Calendar data to save</param>
        ''' <returns>Integer, the new Calendar ID</returns>
        Public Function EmployeeCalendarInsert(ByVal EmployeeID As Integer, ByVal CalendarDataset As DataSet) As Integer
            ' Skipping FacilityID places EmployeeID third, so only @EmployeeID goes with the XML,
            ' and only when it is positive.
            Return InsertAlt(CalendarDataset, , EmployeeID)
        End Function

        ''' <summary>
        ''' Get the ProductionWorkStation Working time (planned time periods)
        ''' for the effective calendar dates and times
        ''' </summary>
        ''' <param name="ProductionWorkStationID">ProductionWorkStation ID</param>
        ''' <param name="FromDate">From date to check</param>
        ''' <param name="ToDate">To date to check</param>
        ''' <returns>List of PlanningWorkingTime</returns>
        Public Function GetProductionWorkStationWorkingTime(ByVal ProductionWorkStationID As Integer, _
                                               ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataSet
            ' Three skipped slots put the workstation ID in the sixth parameter and leave
            ' facility, calendar and employee at -1, so they are not sent.
            Return GetEffectiveCalendar(FromDate, ToDate, , , , ProductionWorkStationID)

        End Function

        Public Function ProductionWorkStationCalendarSearch(ByVal ProductionWorkStationID As Integer, ByVal Params() As Object) As DataSet
            ' Two skipped slots put the workstation ID in the search helper's fourth parameter.
            Return CalendarSearch(Params, , , ProductionWorkStationID)
        End Function

        ''' <summary>
        ''' Create ProductionWorkStation Calendar
        ''' </summary>
        ''' <param name="ProductionWorkStationID">The ProductionWorkStation ID to be linked to</param>
        ''' <param name="CalendarDataset">Calendar data to save</param>
        ''' <returns>Integer, the new Calendar ID</returns>
        Public Function ProductionWorkStationCalendarInsert(ByVal ProductionWorkStationID As Integer, ByVal CalendarDataset As DataSet) As Integer
            ' Two skipped slots put the workstation ID in InsertAlt's fourth parameter, so only
            ' @ProductionWorkStationID goes with the XML.
            Return InsertAlt(CalendarDataset, , , ProductionWorkStationID)
        End Function


        ''' <summary>
        ''' This override and every override below it up to Search throw NotSupportedException. Any
        ''' caller, including inherited code, that reaches one of them on a PlanningCalendar gets
        ''' that exception.
        ''' </summary>
        Public Overrides Sub BatchUpdateUserFieldData(ByVal tdtUserField As System.Data.DataSet, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Function GetUserFieldBatchData() As System.Data.DataSet
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As System.Data.DataSet
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetUserFields() As System.Data.DataSet
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As System.Data.DataSet
            Throw New NotSupportedException()
        End Function

        Public Overrides Function GetWhereUsed(ByVal pFieldName As String, ByVal pFieldID As Object) As System.Data.DataSet
            Throw New NotSupportedException()
        End Function

        Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
            ' Direct inserts are refused. The three entity-specific insert methods reach the
            ' insert procedure through InsertAlt, which adds the owner ID.
            Throw New NotSupportedException("Use specific Facility, Employee or ProductionWorkStation Calendar Insert")
        End Function

        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Function VerifyUserPermissions1(ByVal pAction As VelveTra.Base.BaseBusinessObject.enuSystemAction) As Boolean
            Throw New NotSupportedException()
        End Function

        Public Overrides Function Search(ByVal tarrParameters() As Object) As System.Data.DataSet
            ' Searches are likewise refused here. The entity-specific search methods reach the
            ' search procedure through CalendarSearch.
            Throw New NotSupportedException("Use specific Facility, Employee or ProductionWorkStation Calendar Searches")
        End Function

        ''' <summary>
        ''' Sends only the user name and the ID. It expects at least two result sets, renamed
        ''' PlanningCalendar and PlanningCalendar_Meta inside a DataSet named
        ''' PlanningCalendarObject.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, _
                                          Optional ByVal tblnCancelRecentlyUsed As Boolean = False, _
                                          Optional ByVal strRunAsUser As String = "") As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database(StoredProcGetByID, ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias1 & "Object"
            ds.Tables(0).TableName = TableAlias1
            ds.Tables(1).TableName = TableAlias1 & "_Meta"
            Return ds
        End Function

        ''' <summary>
        ''' Passes the object unchanged to the inherited Update, which is where the calendar row
        ''' itself is saved.
        ''' </summary>
        Public Overloads Sub Update(tobjDataSet As Object)

            MyBase.Update(tobjDataSet)
        End Sub

        Public Overrides Sub Delete(ByVal tintEntityID As Integer)
            MyBase.Delete(tintEntityID)
        End Sub

#Region "Child Tables"

        ''' <summary>
        ''' Returns only the calendar's work-week rows, as one table renamed PlanningWorkWeek inside
        ''' a DataSet named PlanningCalendarObject.
        ''' </summary>
        Public Function GetCalendarWorkingWeeks(ByVal CalendarID As Integer) As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database("p_obj_planningcalendar_getworkweeks", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias1 & "Object"
            ds.Tables(0).TableName = TableAlias3
            Return ds
        End Function

        ''' <summary>
        ''' Expects six result sets, in data and metadata pairs for the work week, its time periods
        ''' and its working times. Example: Tables(2) becomes PlanningTimePeriod and Tables(5)
        ''' becomes PlanningWorkingTime_Meta.
        ''' </summary>
        Public Function CalendarWorkingWeekGetByID(ByVal tintEntityID As Integer) As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database("p_obj_planningworkweek_getbyid", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias3 & "Object"
            ds.Tables(0).TableName = TableAlias3
            ds.Tables(1).TableName = TableAlias3 & "_Meta"
            ds.Tables(2).TableName = TableAlias4
            ds.Tables(3).TableName = TableAlias4 & "_Meta"
            ds.Tables(4).TableName = TableAlias5
            ds.Tables(5).TableName = TableAlias5 & "_Meta"
            Return ds
        End Function

        ''' <summary>
        ''' StripMetadata runs on the caller's own DataSet object before its XML is taken. The
        ''' procedure's scalar result is converted to Integer and returned.
        ''' </summary>
        Public Function CalendarWorkingWeekInsert(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet) As Integer
            'Using a PlanningCalendar instance to update this Child object of the Calendar, 
            'so cannot call Update() method as that saves the Calendar row,
            'so this function is to save a Calendar's WorkingWeek

            'Custom update method to save a PlanningWorkWeek and also update the parent PlanningCalendar
            StripMetadata(tobjDataset)

            Dim objDB As Database
            objDB = New Database("p_obj_planningworkweek_insert", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            ' GetXml serialises the DataSet as XML without a schema, and the procedure receives it
            ' as @xml alongside the parent calendar's ID.
            objDB.Add("@xml", tobjDataset.GetXml)
            Return objDB.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Unlike the insert, no calendar ID is sent; the procedure receives only the user name and
        ''' the XML of the stripped DataSet.
        ''' </summary>
        Public Sub CalendarWorkingWeekUpdate(ByVal tobjDataset As DataSet)
            Dim objDB As Database

            StripMetadata(tobjDataset)

            objDB = New Database("p_obj_planningworkweek_update", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@xml", tobjDataset.GetXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Deletes a single work week by its own ID, not by the calendar's ID.
        ''' </summary>
        Public Sub CalendarWorkingWeekDeleteByID(ByVal tintEntityID As Integer)
            Dim objDB As Database

            objDB = New Database("p_obj_planningworkweek_deletebyid", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            objDB.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Base-calendar links come back as PlanningCalendarBase plus its _Meta table, in a DataSet
        ''' named PlanningCalendarBaseObject. At least two result sets are expected.
        ''' </summary>
        Public Function GetCalendarBaseInstances(ByVal CalendarID As Integer) As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database("p_obj_planningcalendar_getbasecalendars", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias2 & "Object"
            ds.Tables(0).TableName = TableAlias2
            ds.Tables(1).TableName = TableAlias2 & "_Meta"
            Return ds
        End Function
        ''' <summary>
        ''' Sends all of the calendar's base-calendar rows as one XML document, after StripMetadata,
        ''' together with the calendar ID.
        ''' </summary>
        Public Sub UpdateCalendarBaseInstances(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet)
            Dim objDB As Database

            StripMetadata(tobjDataset)

            objDB = New Database("p_obj_planningcalendar_updatebasecalendars", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            objDB.Add("@xml", tobjDataset.GetXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Same shape as GetCalendarWorkingWeeks, with the single table renamed PlanningException.
        ''' </summary>
        Public Function GetCalendarExceptions(ByVal CalendarID As Integer) As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database("p_obj_planningcalendar_getexceptions", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias1 & "Object"
            ds.Tables(0).TableName = TableAlias6
            Return ds
        End Function

        ''' <summary>
        ''' Expects four result sets: the exception and its metadata, followed by its working times
        ''' and their metadata.
        ''' </summary>
        Public Function CalendarExceptionGetByID(ByVal tintEntityID As Integer) As DataSet
            Dim objDB As Database
            Dim ds As DataSet

            objDB = New Database("p_obj_planningexception_getbyid", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias6 & "Object"
            ds.Tables(0).TableName = TableAlias6
            ds.Tables(1).TableName = TableAlias6 & "_Meta"
            ds.Tables(2).TableName = TableAlias5
            ds.Tables(3).TableName = TableAlias5 & "_Meta"
            Return ds
        End Function

        Public Function CalendarExceptionInsert(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet) As Integer
            'for PlanningCalendar, using a PlanningCalendar instance to update this Child object of the PlanningCalendar, 
            'so cannot call Update() method as that saves the PlanningCalendar row,
            'so this function is to save a PlanningException

            'Also possible user may only want to update the PlanningException and not other child tables

            'Custom update method to save a PlanningException (and User Fields) and also update the PlanningCalendar header (runs a trigger on PlanningException)
            StripMetadata(tobjDataset)

            Dim objDB As Database
            objDB = New Database("p_obj_planningexception_insert", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", CalendarID)
            objDB.Add("@xml", tobjDataset.GetXml)
            Return objDB.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' As with the work-week update, no calendar ID is passed, only the user name and the XML.
        ''' </summary>
        Public Sub CalendarExceptionUpdate(ByVal tobjDataset As DataSet)
            'Custom update method to save a PlanningException (and User Fields) and also update the PlanningCalendar header (runs a trigger on PlanningException)
            Dim objDB As Database

            StripMetadata(tobjDataset)

            objDB = New Database("p_obj_planningexception_update", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@xml", tobjDataset.GetXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Removes a single exception by its own ID.
        ''' </summary>
        Public Sub CalendarExceptionDeleteByID(ByVal tintEntityID As Integer)
            Dim objDB As Database

            objDB = New Database("p_obj_planningexception_deletebyid", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub


#End Region

#Region "Private Functions"

        Private Function GetEffectiveCalendar(ByVal FromDate As DateTime, ByVal ToDate As DateTime, _
                                              Optional ByVal FacilityID As Integer = -1, _
                                              Optional ByVal CalendarID As Integer = -1, _
                                              Optional ByVal EmployeeID As Integer = -1, _
                                              Optional ByVal ProductionWorkStationID As Integer = -1) As DataSet
            'Base function to retrieve the effective calendar details for
            'a Facility, Employee ProductionWorkStation, or none.
            Dim objDB As New Database("p_obj_planningcalendar_get_effective", ConnectString, True)
            Dim ds As DataSet

            objDB.Add("@username", UserName)
            objDB.Add("@FromDate", FromDate)
            objDB.Add("@ToDate", ToDate)
            If FacilityID > 0 Then
                objDB.Add("@FacilityID", FacilityID)
                ' A calendar ID without a positive facility ID is dropped, so a calendar can be
                ' tried out only in a facility context.
                If CalendarID > 0 Then
                    objDB.Add("@CalendarID", CalendarID)
                End If
            End If
            If EmployeeID > 0 Then
                objDB.Add("@EmployeeID", EmployeeID)
            End If
            If ProductionWorkStationID > 0 Then
                objDB.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If
            ds = objDB.Execute(Database.ResultType.DataSet, False, True)

            'Set names for DB tables
            ds.DataSetName = TableAlias1
            ' The first result table gets the literal name PlanningWorkingTime, the same value as
            ' TableAlias5, and the DataSet is named PlanningCalendar.
            ds.Tables(0).TableName = "PlanningWorkingTime"

            Return ds
        End Function


        ''' <summary>
        ''' Params must be an array and not Nothing, because UBound is called on it straight away.
        ''' Each owner ID is sent only when positive.
        ''' </summary>
        Private Function CalendarSearch(ByVal Params() As Object, Optional ByVal FacilityID As Integer = -1, _
                                                                Optional ByVal EmployeeID As Integer = -1, _
                                                                Optional ByVal ProductionWorkStationID As Integer = -1) As DataSet
            'Base function to search for the selected Facility's, Employee's or ProductionWorkStation's calendars

            Dim ds As DataSet
            Dim objDb As New Database(StoredProcSearch, ConnectString, True)
            objDb.Add("@username", UserName)

            ' Pads the array to three entries (rows, ID, name). Params is ByVal, so the new array
            ' does not change the caller's. Example: {50} becomes {50, Nothing, Nothing}, and only
            ' @rows = 50 is sent, plus any positive owner ID.
            If UBound(Params) < 2 Then ReDim Preserve Params(2)

            ' Rows and ID are sent only when present and greater than zero, and the name only when
            ' it is neither Nothing nor empty.
            If Params(0) IsNot Nothing AndAlso Params(0) > 0 Then objDb.Add("@rows", Params(0))
            If Params(1) IsNot Nothing AndAlso Params(1) > 0 Then objDb.Add("@id", Params(1))
            If Not String.IsNullOrEmpty(Params(2)) Then objDb.Add("@name", Params(2))

            If FacilityID > 0 Then
                objDb.Add("@FacilityID", FacilityID)
            End If
            If EmployeeID > 0 Then
                objDb.Add("@EmployeeID", EmployeeID)
            End If
            If ProductionWorkStationID > 0 Then
                objDb.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If

            ds = objDb.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = TableAlias1
            ' The result table is renamed PlanningCalendar through TableAliasSearch.
            ds.Tables(0).TableName = TableAliasSearch

            Return ds
        End Function

        ''' <summary>
        ''' Shared by the three entity-specific inserts. It strips metadata from the caller's
        ''' DataSet, sends each positive owner ID and the XML, and returns the procedure's scalar
        ''' result as an Integer. A caller that passed several positive IDs would have all of them
        ''' sent in the same call.
        ''' </summary>
        Private Function InsertAlt(ByVal tobjDataSet As DataSet, Optional ByVal FacilityID As Integer = -1, _
                                                                 Optional ByVal EmployeeID As Integer = -1, _
                                                                 Optional ByVal ProductionWorkStationID As Integer = -1) As Integer

            StripMetadata(tobjDataSet)
            Dim objDB As Database

            objDB = New Database(StoredProcInsert, ConnectString, True)
            objDB.Add("@username", UserName)

            If FacilityID > 0 Then
                objDB.Add("@FacilityID", FacilityID)
            End If
            If EmployeeID > 0 Then
                objDB.Add("@EmployeeID", EmployeeID)
            End If
            If ProductionWorkStationID > 0 Then
                objDB.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If

            objDB.Add("@XML", tobjDataSet.GetXml)
            Return objDB.Execute(Database.ResultType.Scalar, False, True)

        End Function

#End Region

    End Class

End Namespace
