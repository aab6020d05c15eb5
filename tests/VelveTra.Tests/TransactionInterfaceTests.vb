Imports VelveTra.SystemSettings
Imports Xunit

' SYS-23: transaction-interface scripts export, import, mark exported and log through the script object.
Public Class TransactionInterfaceTests
    Inherits StandInTest

    ''' <summary>What a script's progress window offers the script object.</summary>
    Public Class Progress
        ''' <summary>
        ''' The script object fills these fields and the assertions read them back; Show sets Shown
        ''' so a test can tell the window was opened.
        ''' </summary>
        Public Shown As Boolean
        Public Status As String
        Public MaxProgressValue As Integer
        Public ProgressValue As Integer
        Public Sub Show()
            Shown = True
        End Sub
    End Class

    ''' <summary>
    ''' Makes the log insert procedure return a Log table whose Name is TI-0007, which the log
    ''' assertions then expect to see.
    ''' </summary>
    Private Sub GivenLog()
        Given("p_obj_transactioninterfacelog_insert", T("Log", "Name", "TI-0007"))
    End Sub

    <Fact>
    Public Sub SYS23_ExportRunReadsLogsAndMarksExported()
        ' There are two timesheet rows, so UngroupedData should hold two rows and the status
        ' should read "2 records to process".
        Given("p_obj_transactioninterface_get_timesheets", T("Table", "ID,Hours", 11, 7.5, 12, 8.0))
        GivenLog()
        Dim progress As New Progress
        Dim script As New TransactionInterfaceScriptObject(User, Url, 3, TransactionInterfaceScriptObject.enuInterfaceType.EmployeeTimesheetExport, progress, "app", "/tmp", "exe", "u", "p")

        Dim data As DataSet = script.GetTransactionsToExport()
        Assert.Equal(2, data.Tables("UngroupedData").Rows.Count)
        Assert.True(progress.Shown)
        Assert.Equal("2 records to process", progress.Status)

        ' In the assertions below, the first insert passes no Name and the second passes TI-0007,
        ' so the name returned by one insert is sent with the next entry and also exposed as
        ' LogName.
        script.WriteToTransactionInterfaceLog(1, 1, "Row 11 exported")
        script.WriteToTransactionInterfaceLog(2, 3, "Row 12 exported")
        Dim logs = CallsTo("p_obj_transactioninterfacelog_insert")
        Assert.Equal({Nothing, "TI-0007"}, logs.Select(Function(c) c("Name")).ToArray())
        Assert.Equal({"3", "Row 12 exported"}, {logs(1)("TransactionInterfaceID"), logs(1)("LogEntry")})
        Assert.Equal("TI-0007", script.LogName)
        ' After the second entry, ProgressValue is 2, and entries with second arguments 1 and 3
        ' leave Failed false.
        Assert.Equal(2, progress.ProgressValue)
        Assert.False(script.Failed)

        ' Marking row 11 passes both its ID and the type ID 3 given to the constructor.
        script.SetTransactionToExported(11)
        Assert.Equal({"11", "3"}, {LastCall("p_obj_transactioninterface_set_exported")("ID"), LastCall("p_obj_transactioninterface_set_exported")("TransactionInterfaceTypeID")})
    End Sub

    <Fact>
    Public Sub SYS23_EdiPurchaseOrderIncrementsTheAmendment()
        ' This constructor takes no progress window.
        Given("p_obj_transactioninterface_get_purchaseorder_edi", T("Table", "ReferenceID,Line", 40, "IPE200"))
        Dim script As New TransactionInterfaceScriptObject(User, Url, 3, TransactionInterfaceScriptObject.enuInterfaceType.PurchaseOrderEDIExport, "app", "/tmp", "exe", "u", "p")
        script.ReferenceID = 40
        Assert.Equal("IPE200", script.GetTransactionsToExport().Tables("UngroupedData").Rows(0)("Line"))
        ' For this interface type, marking a row exported calls the amend procedure with the row
        ' ID and never calls set_exported.
        script.SetTransactionToExported(40)
        Assert.Equal("40", LastCall("p_obj_transactioninterface_purchaseorder_edi_amend")("ID"))
        Assert.Empty(CallsTo("p_obj_transactioninterface_set_exported"))
    End Sub

    <Fact>
    Public Sub SYS23_ImportRunSavesTheDataSet()
        ' The saved type ID below is 7, although 4 is passed here, so the saved value does not
        ' come from this argument.
        Dim script As New TransactionInterfaceScriptObject(User, Url, 4, TransactionInterfaceScriptObject.enuInterfaceType.RollReferenceEDIImport, "/in", "rolls.csv", "u", "p")
        script.ReferenceID = 9
        script.ReferenceName = "Supplier A"
        ' With no dataset set yet, saving makes no procedure calls at all.
        script.SaveImportedDataset()
        Assert.Empty(StandIn.Store.Calls)
        ' After SetDataset, the saved XML holds each column as an element, such as the Reference
        ' value R-1.
        script.SetDataset(Data(T("Roll", "Reference,Length", "R-1", 12000)))
        script.SaveImportedDataset()
        Dim saved = LastCall("p_obj_transactioninterface_import_save")
        Assert.Equal({"7", "9", "Supplier A", "rolls.csv"}, {saved("TransactionInterfaceTypeID"), saved("ReferenceID"), saved("ReferenceName"), saved("ImportFileName")})
        Assert.Contains("<Reference>R-1</Reference>", saved("XML"))
    End Sub

    <Fact>
    Public Sub SYS23_FailureEntrySetsFailed()
        GivenLog()
        Dim script As New TransactionInterfaceScriptObject(User, Url, 3, 1, "app", "/tmp", "exe", "u", "p")
        script.WriteToTransactionInterfaceLog(0, 3, "Starting")
        Assert.False(script.Failed)
        ' The earlier entry (0, 3) left Failed false, and this entry (5, 2) sets it.
        script.WriteToTransactionInterfaceLog(5, 2, "No account code")
        Assert.True(script.Failed)
    End Sub

End Class
