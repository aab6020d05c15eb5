' Manages scheduled system tasks. Besides the usual alias and procedure setup, it reads the user's
' to-do list, asks the database to reschedule a task, and logs an execution by packing the task
' ID, status and message into a one-row DataSet sent as XML.
Option Explicit On
Imports System.Data.SqlClient
Imports VelveTra.Base
Imports VelveTra.Support


Namespace SystemSettings
Public Class SystemTask
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "SystemTask"
        TableAlias2 = "SystemTask_Meta"
        TableAlias3 = "SystemTaskExecutions"
        TableAlias4 = "SystemTaskExecutions_Meta"

        ' -- Search Alias 
        TableAliasSearch = "SystemTask"

        ' -- Stored Procedures
        StoredProcInsert = "p_obj_systemtask_insert"
        StoredProcUpdate = "p_obj_systemtask_update"
        StoredProcDelete = "p_obj_systemtask_delete"
        StoredProcSearch = "p_obj_systemtask_search"
        StoredProcGetByID = "p_obj_systemtask_getbyid"
        StoredProcDeleteByID = "p_obj_systemtask_deletebyid"
    End Sub

    Public Function GetTodoList() As DataSet

        Dim tobjDatabase As Database
        Dim tdstResults As DataSet

        tobjDatabase = New Database("p_obj_systemtask_todolist", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tdstResults = CType(tobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Assumes the procedure returns at least one table, and renames the first one SystemTasks.
        tdstResults.Tables(0).TableName = "SystemTasks"

        Return tdstResults

    End Function
    Public Sub AutoReshedule(ByVal pTaskID As Integer)

        Dim tobjDatabase As Database

        tobjDatabase = New Database("p_obj_systemtask_reshedule", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@TaskID", pTaskID)
        tobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub
    Public Function Logexecution(ByVal pTaskID As Integer, ByVal PExecutionID As Integer, ByVal pStatus As Integer, ByVal pMessage As String) As Integer

        Dim tdstData As DataSet
        Dim tdtbTask As DataTable
        Dim tdtrTask As DataRow
        Dim tobjDatabase As Database

        tdstData = New DataSet
        tdtbTask = New DataTable("SystemTaskExecution")
        ' Columns added by name alone are typed String, so Status and the IDs are stored as text,
        ' converted when the row is filled.
        tdtbTask.Columns.Add("SystemTaskExecutionID")
        tdtbTask.Columns.Add("SystemTaskID")
        tdtbTask.Columns.Add("Status")
        tdtbTask.Columns.Add("Message")
        tdtrTask = tdtbTask.NewRow
        ' An execution ID of 0 leaves the column DBNull, and GetXml omits null columns. For task
        ' 7, status 1, message ok and ID 0, the XML is a NewDataSet holding one
        ' SystemTaskExecution element with only SystemTaskID 7, Status 1 and Message ok.
        If PExecutionID <> 0 Then tdtrTask.Item("SystemTaskExecutionID") = PExecutionID
        tdtrTask.Item("SystemTaskID") = pTaskID
        tdtrTask.Item("Status") = pStatus
        tdtrTask.Item("Message") = pMessage
        tdtbTask.Rows.Add(tdtrTask)
        tdstData.Tables.Add(tdtbTask)
        tobjDatabase = New Database("p_obj_systemtask_execute", ConnectString, True)
        tobjDatabase.Add("@username", UserName)
        tobjDatabase.Add("@XML", tdstData.GetXml)
        ' A DBNull scalar result would make CInt throw.
        Return CInt(tobjDatabase.Execute(Database.ResultType.Scalar, False, True))


    End Function
End Class
End Namespace
