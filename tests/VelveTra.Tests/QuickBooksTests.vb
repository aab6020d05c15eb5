Imports System.Data.Odbc
Imports VelveTra.SystemSettings
Imports Xunit

' SYS-22: bills, invoices and timesheets are written into the accounts through ODBC, here the
' QuickBooks stand-in of stubs/QuickBooks (MariaDB behind MariaDB Connector/ODBC under the QuickBooks
' driver name).
Public Class QuickBooksTests
    Inherits StandInTest

    ''' <summary>
    ''' Tests that QuickBooksInterface, given a DataTable of bill, sales invoice or timesheet rows
    ''' and a mode number (1, 2 or 3 in these tests), writes lines through ODBC into the accounts
    ''' tables, with names resolved to list IDs. The instance constructor empties and reseeds those
    ''' tables before each test, so expected IDs such as V1, C1 and J1 stay fixed. Exec and Rows
    ''' each open their own connection, and assertions read the tables straight back. The connection
    ''' string names only the driver.
    ''' </summary>
    Private Const Company As String = "Driver={QODBC Driver for QuickBooks};"

    Shared Sub New()
        ' A shared constructor runs before the first instance, so this variable is set before any
        ' connection in this class opens; a value already in the environment is kept.
        If Environment.GetEnvironmentVariable("MYSQL_TCP_PORT") Is Nothing Then Environment.SetEnvironmentVariable("MYSQL_TCP_PORT", "3307")
    End Sub

    Public Sub New()
        ' xUnit builds a new instance per test, so each test starts from these tables alone; the
        ' invoice test's count of two C1 lines depends on it.
        Exec("DELETE FROM BillItemLine; DELETE FROM InvoiceLine; DELETE FROM TimeTracking; DELETE FROM Customer; DELETE FROM Item; DELETE FROM TaxCode; " &
             "DELETE FROM Terms; DELETE FROM Vendor; DELETE FROM Employee; DELETE FROM Account; DELETE FROM ItemService; DELETE FROM PayrollItemWage")
        ' Hall A is seeded as a job under Acme (full name Acme:Hall A, parent C1), so a row with a
        ' contract should resolve to J1 and a row without one to C1.
        Exec("INSERT INTO Vendor VALUES ('V1', 'Steel Supplies'); INSERT INTO Account VALUES ('A1', '4000'); INSERT INTO Terms VALUES ('T1', '30 Days'); " &
             "INSERT INTO Item VALUES ('I1', 'Steel', 'Materials:Steel'); INSERT INTO TaxCode VALUES ('X1', 'S'); " &
             "INSERT INTO Customer VALUES ('C1', 'Acme', 'Acme', NULL), ('J1', 'Hall A', 'Acme:Hall A', 'C1'); " &
             "INSERT INTO Employee VALUES ('E1', 'Ann Lee'); INSERT INTO ItemService VALUES ('S1', 'Welding'); INSERT INTO PayrollItemWage VALUES ('P1', 'Hourly Pay')")
    End Sub

    ''' <summary>Runs each statement of the text in its own command, as the driver takes one at a time.</summary>
    Private Shared Sub Exec(ByVal sql As String)
        Using connection As New OdbcConnection(Company)
            connection.Open()
            ' The split ignores quotes, so the text must hold no semicolon inside a value, and a
            ' trailing semicolon would send an empty statement.
            For Each statement As String In sql.Split(";"c)
                Call New OdbcCommand(statement, connection).ExecuteNonQuery()
            Next
        End Using
    End Sub

    Private Shared Function Rows(ByVal sql As String) As DataTable
        Dim table As New DataTable
        Using connection As New OdbcConnection(Company)
            ' Fill opens and closes the connection itself when it is closed, so no Open call is
            ' needed here.
            Call New OdbcDataAdapter(sql, connection).Fill(table)
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Both rows share the reference PI-1. The second row takes the given account code, so passing
    ''' DBNull leaves one row without one.
    ''' </summary>
    Private Shared Function Bills(ByVal accountCode As Object) As DataTable
        Return T("Bill", "Supplier,AccountCode,InvoiceDate,DueDate,Name,PaymentTerms,Notes,LineType,ItemDescription,ItemName,Quantity,Rate,Value,Contract,Customer,TaxCode,ExchangeRate",
                 "Steel Supplies", "4000", "2026-01-05", "2026-02-04", "PI-1", "30 Days", "O'Neil's order", "Materials:Steel", DBNull.Value, "IPE200", 2, 12.5, 25.0, "Hall A", "Acme", "S", 1.0,
                 "Steel Supplies", accountCode, "2026-01-05", "2026-02-04", "PI-1", "30 Days", "", "Materials:Steel", "Plate", "PL10", 1, 3.456, 3.456, DBNull.Value, DBNull.Value, "S", 1.0)
    End Function

    <Fact>
    Public Sub SYS22_PurchaseInvoiceLinesMakeOneBill()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma, yet the lines are expected back with a
        ' point, so the written amounts must not follow the thread culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.NotNull(New QuickBooksInterface(Bills("4000"), 1))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The first written line is expected to carry FQSaveToCache 1 and the last 0, so
        ' descending order lists them in the order written.
        Dim lines As DataRowCollection = Rows("SELECT VendorRefListID, TxnDate, RefNumber, Memo, ItemLineDesc, ItemLineCost, ItemLineCustomerRefListID, FQSaveToCache FROM BillItemLine ORDER BY FQSaveToCache DESC").Rows
        ' ItemLineDesc is IPE200 because the first row's description is null, and the cost 12.5
        ' comes back as 12.50.
        Assert.Equal({"V1", "2026-01-05", "PI-1", "O'Neil's order", "IPE200", "12.50", "J1", "1"}, lines(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
        ' A rate of 3.456 comes back as 3.46, and with no contract or customer the customer
        ' reference is left empty.
        Assert.Equal({"3.46", "", "0"}, {lines(1)("ItemLineCost").ToString(), lines(1)("ItemLineCustomerRefListID").ToString(), lines(1)("FQSaveToCache").ToString()})
        Exec("DELETE FROM BillItemLine")
        Dim noContract As DataTable = Bills("4000")
        noContract.Columns.Remove("Contract")
        ' Without a Contract column the customer name Acme alone resolves to C1.
        Assert.NotNull(New QuickBooksInterface(noContract, 1))
        Assert.Equal({"C1", ""}, Rows("SELECT ItemLineCustomerRefListID FROM BillItemLine ORDER BY FQSaveToCache DESC").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SYS22_SalesInvoiceLinesAreWritten()
        Dim invoice As DataTable = T("Invoice", "Customer,Contract,AccountCode,InvoiceDate,Name,CustomerBillingAddressLine1,CustomerBillingAddressLine2,CustomerBillingAddressLine3,CustomerBillingAddressLine4,CustomerBillingAddressPostCode," &
                                     "CustomerDeliveryAddressLine1,CustomerDeliveryAddressLine2,CustomerDeliveryAddressLine3,CustomerDeliveryAddressLine4,CustomerDeliveryAddressPostCode,PONumber,PaymentTerms,PaymentDueBy,Notes,LineType,TaxCode,ItemName,ItemDescription,Quantity,Rate,Value,ExchangeRate",
                                     "Acme", DBNull.Value, "4000", "2026-03-01", "SI-9", "1 Mill Rd", "", "", "", "AB1", "Site", "", "", "", "AB2", "PO-77", "30 Days", "2026-03-31", "", "Materials:Steel", "S", DBNull.Value, "Beams", 4, 100.0, 400.0, 1.0)
        Assert.NotNull(New QuickBooksInterface(invoice, 2))
        ' The PaymentDueBy value, 2026-03-31, is expected in ShipDate.
        Dim line As DataRow = Rows("SELECT CustomerRefListID, RefNumber, PONumber, InvoiceLineDesc, InvoiceLineRate, FQSaveToCache, TxnDate, ShipDate FROM InvoiceLine").Rows.Cast(Of DataRow)().Single()
        Assert.Equal({"C1", "SI-9", "PO-77", "Beams", "100.00", "0", "2026-03-01", "2026-03-31"}, line.ItemArray.Select(Function(v) v.ToString()).ToArray())
        invoice.Columns.Remove("Contract")
        Assert.NotNull(New QuickBooksInterface(invoice, 2))
        ' The first invoice had a null contract, so both writes land on C1 and give two lines.
        Assert.Equal(2, Rows("SELECT * FROM InvoiceLine WHERE CustomerRefListID = 'C1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SYS22_TimesheetsAreWrittenToTheJob()
        Assert.NotNull(New QuickBooksInterface(T("Time", "FirstName,LastName,Minutes,TimesheetDate,Customer,Contract,Service,ServiceType", "Ann", "Lee", 90.6, "2026-03-02", "Acme", "Hall A", "Welding", "Shop",
                                                 "Ann", "Lee", 30, "2026-03-03", "Acme", DBNull.Value, "Welding", "Shop"), 3))
        Dim entries As DataRowCollection = Rows("SELECT EntityRefListID, DurationMinutes, CustomerRefListID, ItemServiceRefListID, PayrollItemWageRefListID, TxnDate FROM TimeTracking ORDER BY TxnDate").Rows
        ' 90.6 minutes is expected as 91, a whole number rounded to the nearest minute.
        Assert.Equal({"E1", "91", "J1", "S1", "P1", "2026-03-02"}, entries(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
        Assert.Equal({"C1", "2026-03-03"}, {entries(1)("CustomerRefListID").ToString(), entries(1)("TxnDate").ToString()})
    End Sub

    <Fact>
    Public Sub SYS22_BatchIsRefusedWhenARowLacksItsAccountCode()
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New QuickBooksInterface(Bills(DBNull.Value), 1))
        Assert.Equal("Not all the records have an account code", ex.Message)
        ' No line is written at all, so the account-code check must run over the whole batch
        ' before the first write.
        Assert.Equal(0, Rows("SELECT * FROM BillItemLine").Rows.Count)
    End Sub

    <Fact>
    Public Sub SYS22_UnknownCustomerIsRefused()
        Dim time As DataTable = T("Time", "FirstName,LastName,Minutes,TimesheetDate,Customer,Contract,Service,ServiceType", "Ann", "Lee", 60, "2026-03-02", "Nobody", "Hall A", "Welding", "Shop")
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New QuickBooksInterface(time, 3))
        ' The customer check fails before the contract Hall A is looked at, and the message names
        ' the unknown customer.
        Assert.Equal("Invalid Customer - Nobody", ex.Message)
    End Sub

End Class
