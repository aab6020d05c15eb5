Imports VelveTra.Base
Imports VelveTra.Support


Namespace Production

    ''' <summary>
    ''' Wraps the stored procedures behind an employee's weekly timesheet and hourly rates. The
    ''' constructor hands the user and connection to the base object and records the table aliases
    ''' and procedure names it uses. Each method then builds its own Database command with the
    ''' caller's user name plus its own parameters and executes it, sharing only UserName and
    ''' ConnectString.
    ''' </summary>
    Public Class EmployeeTimesheet
        Inherits BaseBusinessObject

#Region " Constructors "
        ''' <summary>
        ''' Export, import, delete-by-ID and the third and fourth aliases are set to empty strings,
        ''' while update, search and get-by-ID get procedure names.
        ''' </summary>
        Public Sub New( _
             ByVal tstrUserName As String, _
             ByVal tstrConnectString As String _
             )

            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "EmployeeTimesheet"
            Me.TableAlias2 = "EmployeeTimesheet_Meta"
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""
            Me.TableAliasSearch = "EmployeeTimesheet"

            Me.StoredProcUpdate = "p_obj_production_employee_timesheet_update"
            Me.StoredProcSearch = "p_obj_production_employee_timesheet_search"
            Me.StoredProcGetByID = "p_obj_production_employee_timesheet_getbyid"
            Me.StoredProcExport = ""
            Me.StoredProcImport = ""
            Me.StoredProcDeleteByID = ""

        End Sub
#End Region

#Region " Public Functions "

        Public Function GetEmployeeTimeSheet(ByVal pintEmployeeID As Integer, ByVal pdteStartDate As Date) As DataSet

            ' The procedure is named directly here, so changing StoredProcGetByID in the
            ' constructor does not redirect this call.
            Dim objDatabase As New Database( _
                    "p_obj_production_employee_timesheet_getbyid", _
                    Me.ConnectString, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@StartDate", pdteStartDate)

            Dim objReturn As DataSet = _
                objDatabase.Execute( _
                Database.ResultType.DataSet, False, True)
            ' Weekly rows come first and totals second. Fewer than two result sets raises an index
            ' error.
            objReturn.Tables(0).TableName = "WeeklyTimesheet"
            ' GetXml uses table names as element names, so these names shape the XML if this data
            ' set is later passed to UpdateEmployeeTimeSheet.
            objReturn.Tables(1).TableName = "TotalTime"
            Return (objReturn)

        End Function

        ''' <summary>
        ''' The whole data set is sent as schemaless XML, with the employee and start date
        ''' identifying the week being saved.
        ''' </summary>
        Public Sub UpdateEmployeeTimeSheet(ByVal pobjDS As DataSet, ByVal pintEmployeeID As Integer, ByVal pdteStartDate As Date)

            Dim objDatabase As New Database( _
                    "p_obj_production_employee_timesheet_update", _
                    Me.ConnectString, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@StartDate", pdteStartDate)
            ' GetXml writes data only, so the procedure must already know the table layout.
            objDatabase.Add("@XML", pobjDS.GetXml)

            ' The scalar result is discarded, so nothing from the save reaches the caller.
            objDatabase.Execute( _
                Database.ResultType.Scalar, False, True)

        End Sub

        Public Function GetEmployeeHourlyRates(ByVal pintEmployeeID As Integer) As DataSet
            Dim lobjDatabase As Database = New Database("p_obj_lookup_get_extended", _
                Me.ConnectString, True)

            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@lookup_name", "EMPLOYEEHOURLYRATE")
            ' The employee ID travels as the generic first lookup parameter of the extended
            ' lookup.
            lobjDatabase.Add("@p1", pintEmployeeID)

            Dim lobjReturn As DataSet = _
               lobjDatabase.Execute( _
               Database.ResultType.DataSet, False, True)

            ' Unlike GetEmployeeTimeSheet, the tables keep their default names.
            Return lobjReturn
        End Function

#End Region

    End Class

End Namespace
