' Business object for reports stored with their parameters and an optional file, each report able
' to name a stored procedure that produces its results. Execute loads the report through the
' inherited GetByID, reads the procedure name from the first report row, binds the caller's values
' as positional parameters, and returns the output renamed Results. Insert and Update override the
' inherited versions so they also send the File column as its own parameter. The other functions
' call fixed procedures for parameter pick lists and bulk report lists. Each returns one renamed
' table, or Nothing when the result is not exactly one table.
Namespace Report
    Public Class Report
		Inherits VelveTra.Base.BaseBusinessObject
		
        ''' <summary>
        ''' Holds the name of the last stored procedure Execute ran. It is assigned only when a
        ''' report names a procedure, so after a report with none it keeps the earlier name
        ''' (initially empty).
        ''' </summary>
        Public mStoreProcedureExecuteName As String = ""

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

			Me.TableAlias1 = "Report"
			Me.TableAlias2 = "Report_Meta"
            Me.TableAlias3 = "ReportParameter"
            Me.TableAlias4 = "ReportParameter_Meta"
			Me.TableAliasSearch = "Report"
			
			Me.StoredProcInsert = "p_obj_Report_insert"
			Me.StoredProcUpdate = "p_obj_Report_update"
			Me.StoredProcDelete = "p_obj_Report_delete"
			Me.StoredProcSearch = "p_obj_Report_search"
			Me.StoredProcGetByID = "p_obj_Report_getbyid"
            Me.StoredProcExport = "p_obj_Report_export"
            Me.StoredProcImport = "p_obj_Report_import"
		End Sub

        Public Shadows Function Execute(ByVal tintReportID As Integer, ByVal tarrParameters() As Object, Optional ByVal tReturnRecords As Boolean = True) As DataSet
            Dim oDS As DataSet = MyBase.GetByID(tintReportID, False, "")

            ' Reads the StoredProcedure column of the first row in the TableAlias1 (Report) table.
            ' The report must exist, and a DBNull value there would make CStr throw.
            Dim vcStoredProcedure As String = CStr(oDS.Tables(Me.TableAlias1).Rows(0).Item("StoredProcedure"))
            Dim vcParameterName As String
            Dim vvalParameter As Object
            ' With no procedure to run, the loaded report data set itself is returned, with all
            ' columns removed from its first table.
            If vcStoredProcedure = "" Then
                oDS.Tables(0).Columns.Clear()
            Else
                Me.mStoreProcedureExecuteName = vcStoredProcedure

                Dim oProc As Support.Database = New Support.Database(vcStoredProcedure, Me.ConnectString, True)
                oProc.Add("@username", Me.UserName)
                If Not tarrParameters Is Nothing Then
                    For intParam As Integer = 0 To tarrParameters.Length - 1
                        ' Names are positional from one: element 0 becomes @p1 and element 2
                        ' becomes @p3. Skipped DBNull elements leave gaps rather than shifting
                        ' later names, so {5, DBNull, ""} sends @p1 = 5 and @p3 = "*".
                        vcParameterName = "@p" & intParam + 1
                        vvalParameter = tarrParameters(intParam)

                        If Not IsDBNull(vvalParameter) Then
                            ' Len gives 0 for an empty string or Nothing, so those values are sent
                            ' as the literal "*" instead of blanks; a non-empty value or a number
                            ' is sent unchanged.
                            If Len(vvalParameter) = 0 Then
                                vvalParameter = "*"
                            End If
                            oProc.Add(vcParameterName, vvalParameter)
                        End If
                    Next
                End If

                ' The procedure's output replaces the loaded report data set, so the report
                ' definition itself is not returned.
                oDS = oProc.Execute(VelveTra.Support.Database.ResultType.DataSet, False, tReturnRecords)
            End If
            
            ' A procedure that returns no result set leaves the data set with no tables.
            oDS.DataSetName = "Results"
            If oDS.Tables.Count > 0 Then oDS.Tables(0).TableName = "Results"

            Return oDS
        End Function

        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            ' With no insert procedure configured, the function exits and returns the Integer
            ' default of 0.
            If Me.StoredProcInsert = "" Then
                Exit Function
            End If

            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database(Me.StoredProcInsert, Me.ConnectString, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@XML", tobjDataSet.GetXml())

            ' The first row of the first table must have a File column. It is sent as its own
            ' parameter only when it holds a value, alongside the full XML.
            If Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("File")) Then
                objDB.Add("@File", tobjDataSet.Tables(0).Rows(0).Item("File"))
            End If

            Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Function

        ''' <summary>
        ''' Works like Insert but for updates, and the result is discarded. The argument is typed
        ''' Object, so GetXml and Tables are resolved late-bound at run time.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)
            If Me.StoredProcUpdate = "" Then
                Exit Sub
            End If

            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database(Me.StoredProcUpdate, Me.ConnectString, True)
            objDB.Add("@UserName", Me.UserName)
            objDB.Add("@XML", tobjDataSet.GetXml())

            If Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("File")) Then
                objDB.Add("@File", tobjDataSet.Tables(0).Rows(0).Item("File"))
            End If
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
        End Sub


        ''' <summary>
        ''' Fetches values for a report parameter's pick list. The lookup type and SQL text are
        ''' passed through, and p1 and p2 are sent only when not Nothing (DBNull is still sent).
        ''' Returns the single result table renamed Report_Parameter_Results, or Nothing when the
        ''' procedure returns zero or several tables.
        ''' </summary>
        Public Function GetReportParameterQueryList(ByVal tnLookupType As Byte, ByVal tcSQL As String, ByVal p1 As Object, ByVal p2 As Object) As DataTable
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_report_parameter_get_list_values", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@LookupType", tnLookupType)
            objDB.Add("@Sql", tcSQL)
            If Not p1 Is Nothing Then
                objDB.Add("@p1", p1)
            End If
            If Not p2 Is Nothing Then
                objDB.Add("@p2", p2)
            End If

            Dim oDs As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            If oDs.Tables.Count = 1 Then
                Dim oDt As DataTable = oDs.Tables(0)
                oDt.TableName = "Report_Parameter_Results"
                Return oDt
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the bulk report list as a table named BulkReports, or Nothing unless exactly one
        ''' table comes back.
        ''' </summary>
        Public Function GetBulkReports() As DataTable
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_report_getbulk_id", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            
            Dim oDs As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            If oDs.Tables.Count = 1 Then
                Dim oDt As DataTable = oDs.Tables(0)
                oDt.TableName = "BulkReports"
                Return oDt
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' pReports is passed unchanged as the XML parameter, so the caller supplies ready-built
        ''' XML text; the result follows the same one-table rule as GetBulkReports.
        ''' </summary>
        Public Function GetBulkReportParameters(ByVal pReports As String) As DataTable
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_report_getbulk_parameters", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@XML", pReports)

            Dim oDs As DataSet = objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
            If oDs.Tables.Count = 1 Then
                Dim oDt As DataTable = oDs.Tables(0)
                oDt.TableName = "BulkReportParameters"
                Return oDt
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
