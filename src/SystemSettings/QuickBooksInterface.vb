' Exports the rows of a DataTable into a QuickBooks company file through the QODBC driver, as bill
' lines, invoice lines or time-tracking entries. All the work happens in the constructor. It opens
' the shared connection, checks AccountCode on every row for bills and invoices, writes the rows
' in CreateDocument, and closes the connection in Finally. While building each insert,
' CreateDocument calls a family of lookup functions. Each one turns a name from a row into a
' QuickBooks ListID with a parameterised SELECT on that same connection, and throws an exception
' naming the value it could not resolve. Bill and invoice rows pass FQSaveToCache as 1 on every
' row except the last, which passes 0.
Namespace SystemSettings
Public Class QuickBooksInterface
#Region "Class Level Variables"
    ''' <summary>
    ''' Shared by every lookup and insert. ConnectToQuickBooks opens it, and the constructor's
    ''' Finally closes it and sets it to Nothing, so all the work of an instance happens inside its
    ''' constructor.
    ''' </summary>
    Private m_cnQuickBooks As Odbc.OdbcConnection = Nothing
    ''' <summary>
    ''' Rows to export. CreateDocument reads different column names from it depending on the
    ''' interface type, so the table's columns must match the chosen type.
    ''' </summary>
    Private m_dtDataToExport As DataTable
#End Region

    ''' <summary>
    ''' pInterfaceType is compared with the enuInterfaceType values 1, 2 and 3. Any other value
    ''' still goes through the AccountCode check, but CreateDocument has no Case for it, so nothing
    ''' is written.
    ''' </summary>
    Public Sub New(ByVal pDataToExport As DataTable, ByVal pInterfaceType As Integer)
        Try
            m_dtDataToExport = pDataToExport

            ' The connection is opened before the check. A failing check therefore still leaves
            ' through Finally, which closes the connection.
            ConnectToQuickBooks()

            ' Timesheet rows skip the check because the TimeTracking insert never reads
            ' AccountCode.
            If Not pInterfaceType = enuInterfaceType.Timesheets Then
                ' A single null AccountCode stops the whole export before any row reaches
                ' QuickBooks.
                If Not CheckRecordsWillExport() Then
                    Throw New Exception("Not all the records have an account code")
                End If
            End If

            CreateDocument(pInterfaceType)
        Catch ex As Exception
            ' The exception reaches the caller only after Finally has closed the connection.
            Throw ex
        Finally
            ' Runs on success and on failure alike. Clearing the field afterwards leaves the
            ' instance with no usable connection.
            If Not IsNothing(m_cnQuickBooks) Then m_cnQuickBooks.Close()
            m_cnQuickBooks = Nothing
        End Try
    End Sub

#Region "Process Invoice"
    ''' <summary>
    ''' The numbers match the integer passed to the constructor by callers.
    ''' </summary>
    Private Enum enuInterfaceType
        PurchaseInvoice = 1
        SalesInvoice = 2
        Timesheets = 3
    End Enum

    ''' <summary>
    ''' Matches Customer on exact Name and takes the first row the reader returns. GetJobListID also
    ''' calls it to find the parent of a job. Any failure, including a driver error, reaches the
    ''' caller as the same invalid-customer message.
    ''' </summary>
    Private Function GetCustomerListID(ByVal pCustomer As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM Customer WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@Customer", pCustomer)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strCustomerListID As String = String.Empty

            ' An empty result is the not-found case. The Catch below replaces this exception with
            ' one carrying the same text.
            If Not odbReader.Read() Then Throw New Exception("Invalid Customer - " & pCustomer)
            strCustomerListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strCustomerListID
        Catch ex As Exception
            Throw New Exception("Invalid Customer - " & pCustomer)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other lookups, this one matches Item on FullName rather than Name.
    ''' </summary>
    Private Function GetLineItemListID(ByVal pLineType As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM Item WHERE FullName = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@LineItem", pLineType)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strLineItemListID As String = String.Empty

            ' This message has no value in it; the Catch below rethrows with the line type
            ' appended.
            If Not odbReader.Read() Then Throw New Exception("Invalid Line Item")
            strLineItemListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strLineItemListID
        Catch ex As Exception
            Throw New Exception("Invalid Line Item - " & pLineType)
        End Try
    End Function

    ''' <summary>
    ''' Tax codes are matched by exact Name. Both the bill and invoice inserts call this for each
    ''' row.
    ''' </summary>
    Private Function GetItemTaxCodeListID(ByVal pTaxCode As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM TaxCode WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@TaxCode", pTaxCode)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strTaxCodeListID As String = String.Empty

            ' Replaced by the Catch with a message that includes the tax code.
            If Not odbReader.Read() Then Throw New Exception("Invalid Item Tax Code")
            strTaxCodeListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strTaxCodeListID
        Catch ex As Exception
            Throw New Exception("Invalid Item Tax Code - " & pTaxCode)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the PaymentTerms column to a Terms ListID, by exact name.
    ''' </summary>
    Private Function GetPaymentTermsListID(ByVal pTerms As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM Terms WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@Terms", pTerms)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strTermsListID As String = String.Empty

            ' The Catch turns this into "Invalid Payment Terms - " plus the value, so this text
            ' never reaches the caller.
            If Not odbReader.Read() Then Throw New Exception("Invalid Terms")
            strTermsListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strTermsListID
        Catch ex As Exception
            Throw New Exception("Invalid Payment Terms - " & pTerms)
        End Try
    End Function

    ''' <summary>
    ''' Suppliers in the source table are looked up in the Vendor table by exact Name.
    ''' </summary>
    Private Function GetSupplierListID(ByVal pSupplier As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM Vendor WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@Supplier", pSupplier)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strVendorListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Supplier/Vendor - " & pSupplier)
            strVendorListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strVendorListID
        Catch ex As Exception
            Throw New Exception("Invalid Supplier/Vendor - " & pSupplier)
        End Try
    End Function

    ''' <summary>
    ''' The name searched is the first name, one space, then the last name. For example "X" and "Y"
    ''' searches for "X Y", so an employee stored in QuickBooks under any other spacing or order is
    ''' not found.
    ''' </summary>
    Private Function GetEmployeeListID(ByVal pFirstName As String, ByVal pLastName As String) As String
        Try
            Dim strEmployeeName As String = pFirstName & " " & pLastName

            Dim strSql As String = "SELECT ListID FROM Employee WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@Employee", strEmployeeName)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strEmployeeListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Employee - " & pFirstName & " " & pLastName)
            strEmployeeListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strEmployeeListID
        Catch ex As Exception
            Throw New Exception("Invalid Employee - " & pFirstName & " " & pLastName)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the Account table by Name. Bills pass its result as the AP account and invoices as
    ''' the AR account.
    ''' </summary>
    Private Function GetAccountCodesListID(ByVal pAccountCode As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM Account WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@AccountCode", pAccountCode)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strAccountCodeListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Account Code")
            strAccountCodeListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strAccountCodeListID
        Catch ex As Exception
            Throw New Exception("Invalid Account Code - " & pAccountCode)
        End Try
    End Function

    ''' <summary>
    ''' Only pServiceName takes part in the query; pServiceType appears in neither the SQL nor the
    ''' messages.
    ''' </summary>
    Private Function GetItemServiceListID(ByVal pServiceName As String, ByVal pServiceType As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM ItemService WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@ItemService", pServiceName)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strItemServiceListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Service - " & pServiceName)
            strItemServiceListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strItemServiceListID
        Catch ex As Exception
            Throw New Exception("Invalid Service - " & pServiceName)
        End Try
    End Function

    ''' <summary>
    ''' A job is a Customer row whose ParentRefListID is the customer's ListID. The customer is
    ''' resolved first, so the same contract name under two customers resolves to the right job. An
    ''' unknown customer is caught here too and reported as an invalid contract.
    ''' </summary>
    Private Function GetJobListID(ByVal pContractName As String, ByVal pCustomerName As String) As String
        Try
            Dim strCustomerListID As String = GetCustomerListID(pCustomerName)

            ' Both placeholders are positional: they bind in the order the parameters are added
            ' below, contract name first, then the customer ListID.
            Dim strSql As String = "SELECT ListID FROM Customer WHERE Name = ? AND ParentRefListID = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbContractParam As New Odbc.OdbcParameter("@Contract", pContractName)
            Dim odbCustomerParam As New Odbc.OdbcParameter("@Customer", strCustomerListID)
            odbCmd.Parameters.Add(odbContractParam)
            odbCmd.Parameters.Add(odbCustomerParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strJobListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Contract - " & pContractName)
            strJobListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strJobListID
        Catch ex As Exception
            Throw New Exception("Invalid Contract - " & pContractName)
        End Try
    End Function

    ''' <summary>
    ''' Reads PayrollItemWage. CreateDocument calls it with the fixed name "Hourly Pay" on every
    ''' timesheet row.
    ''' </summary>
    Private Function GetPayrollItemListID(ByVal pPayrollItem As String) As String
        Try
            Dim strSql As String = "SELECT ListID FROM PayrollItemWage WHERE Name = ?"
            Dim odbCmd As New Odbc.OdbcCommand(strSql, m_cnQuickBooks)

            Dim odbParam As New Odbc.OdbcParameter("@PayrollItem", pPayrollItem)
            odbCmd.Parameters.Add(odbParam)

            Dim odbReader As Odbc.OdbcDataReader = odbCmd.ExecuteReader

            Dim strPayrollItemListID As String = String.Empty

            If Not odbReader.Read() Then Throw New Exception("Invalid Payroll Item")
            strPayrollItemListID = odbReader.GetString(0)

            odbReader.Close()
            odbReader = Nothing

            Return strPayrollItemListID
        Catch ex As Exception
            Throw New Exception("Invalid Payroll Item - " & pPayrollItem)
        End Try
    End Function

    ''' <summary>
    ''' Opens the connection that every other member uses. The company file path is fixed in the
    ''' string, and any open failure goes up to the constructor, whose Finally still runs.
    ''' </summary>
    Private Sub ConnectToQuickBooks()
        Try
            Dim strConnectionString As String = "Driver={QODBC Driver for QuickBooks};DFQ=C:\Program Files\Intuit\QuickBooks Enterprise\Sample Company QB Enterprise.QBW;OLE DB Services=-2;"
            m_cnQuickBooks = New Odbc.OdbcConnection(strConnectionString)
            m_cnQuickBooks.Open()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when every row has a non-null AccountCode, so an empty table passes. A
    ''' table without an AccountCode column throws on the first row, which the Catch turns into
    ''' False.
    ''' </summary>
    Private Function CheckRecordsWillExport() As Boolean

        Try
            For Each dRow As DataRow In m_dtDataToExport.Rows
                If IsDBNull(dRow("AccountCode")) Then Return False
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes one insert per source row, for the chosen type. Each branch reuses a single command
    ''' object across rows, and the first failing row stops the export with earlier rows already
    ''' sent.
    ''' </summary>
    Private Sub CreateDocument(ByVal pInterfaceTypeID As enuInterfaceType)
        Dim strSql As String = String.Empty

        Dim odbSalesInsert As New Odbc.OdbcCommand
        Dim odbInsert As New Odbc.OdbcCommand
        Dim odbTimeSheets As New Odbc.OdbcCommand

        Dim odbCustomerParam As Odbc.OdbcParameter = Nothing
        Dim odbItmDescParam As Odbc.OdbcParameter = Nothing

        Dim odbExchangeRate As Odbc.OdbcParameter = Nothing

        Dim odbFQSaveToCache As Odbc.OdbcParameter = Nothing

        ' One-based position of the current row, compared with Rows.Count to find the last row.
        ' With 3 rows, rows 1 and 2 pass 1 and row 3 passes 0. The timesheet branch never reads
        ' it.
        Dim intRowCount As Integer = 1


        Try

            Select Case pInterfaceTypeID
                Case enuInterfaceType.PurchaseInvoice
                    For Each dRow As DataRow In m_dtDataToExport.Rows
                        ' The bill insert is built as literal SQL text, not with parameters.
                        ' Looked-up ListIDs are placed between quotes as returned, while free-text
                        ' columns have their quotes doubled.
                        strSql = "INSERT INTO BillItemLine(VendorRefListID,APAccountRefListID,TxnDate,DueDate,RefNumber,TermsRefListID,Memo,ItemLineItemRefListID,ItemLineDesc,ItemLineQuantity,ItemLineCost,ItemLineAmount,ItemLineCustomerRefListID,ItemLineTaxCodeRefListID,ExchangeRate,FQSaveToCache) VALUES ("
                        strSql &= "'" & GetSupplierListID(dRow("Supplier")) & "',"
                        strSql &= "'" & GetAccountCodesListID(dRow("AccountCode")) & "',"
                        ' The stored date text is parsed with Date.Parse under the current
                        ' culture, then written as yyyy-MM-dd inside the ODBC date escape.
                        strSql &= "{d'" & Format(Date.Parse(dRow("InvoiceDate")), "yyyy-MM-dd") & "'},"
                        strSql &= "{d'" & Format(Date.Parse(dRow("DueDate")), "yyyy-MM-dd") & "'},"
                        ' Appending "" turns a DBNull into an empty string before quotes are
                        ' doubled, so it's becomes it''s inside the literal.
                        strSql &= "'" & Replace(dRow("Name") & "", "'", "''") & "',"
                        strSql &= "'" & GetPaymentTermsListID(dRow("PaymentTerms")) & "',"
                        strSql &= "'" & Replace(dRow("Notes") & "", "'", "''") & "',"
                        strSql &= "'" & GetLineItemListID(dRow("LineType")) & "',"

                        ' Bills prefer ItemDescription and fall back to ItemName when it is null,
                        ' the reverse of the invoice branch.
                        If IsDBNull(dRow("ItemDescription")) Then
                            strSql &= "'" & Replace(dRow("ItemName") & "", "'", "''") & "',"
                        Else
                            strSql &= "'" & Replace(dRow("ItemDescription") & "", "'", "''") & "',"
                        End If

                        ' Invariant culture keeps a decimal point in the SQL text, where the
                        ' current culture might write a comma.
                        strSql &= Convert.ToString(dRow("Quantity"), Globalization.CultureInfo.InvariantCulture) & ","

                        ' Rate and value are rounded to two places, with a decimal point whatever
                        ' the culture. For example 12.5 becomes "12.50" and 3.456 becomes "3.46".
                        strSql &= CDbl(dRow("Rate")).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & ","
                        strSql &= CDbl(dRow("Value")).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & ","

                        ' When a Contract is set, the job id is sent. Otherwise, or with no Contract
                        ' column, the customer id is sent if Customer is set, and failing that an
                        ' empty quoted string.
                        If Not IsNothing(m_dtDataToExport.Columns("Contract")) AndAlso Not IsDBNull(dRow("Contract")) Then
                            strSql &= "'" & GetJobListID(dRow("Contract"), dRow("Customer")) & "',"
                        ElseIf Not IsDBNull(dRow("Customer")) Then
                            strSql &= "'" & GetCustomerListID(dRow("Customer")) & "',"
                        Else
                            strSql &= "'',"
                        End If

                        ' The tax code is always looked up, so a null or unknown TaxCode fails the
                        ' row.
                        strSql &= "'" & GetItemTaxCodeListID(dRow("TaxCode")) & "',"
                        ' Written unquoted as a number. A null ExchangeRate converts to an empty
                        ' string and leaves an empty slot in the VALUES list.
                        strSql &= Convert.ToString(dRow("ExchangeRate"), Globalization.CultureInfo.InvariantCulture) & ","

                        ' The last row passes 0 and every earlier row passes 1, as the inline
                        ' comments mark.
                        If m_dtDataToExport.Rows.Count = intRowCount Then
                            strSql &= "0)" 'Save
                        Else
                            strSql &= "1)" 'Do not Save
                        End If


                        ' Runs once per row. An exception here ends the loop, and the rows already
                        ' inserted stay in QuickBooks.
                        With odbInsert
                            .Connection = m_cnQuickBooks
                            .CommandText = strSql
                            .ExecuteNonQuery()
                        End With

                        intRowCount += 1

                    Next

                    odbInsert = Nothing

                Case enuInterfaceType.SalesInvoice
                    For Each dRow As DataRow In m_dtDataToExport.Rows
                        ' Unlike bills, invoices use positional ? placeholders, 26 in all. The
                        ' three AddRange calls below must supply the parameters in exactly the
                        ' order of this column list, 9, 9 and 8 at a time.
                        strSql = "INSERT INTO InvoiceLine (CustomerRefListID,ARAccountRefListID,TxnDate,RefNumber,BillAddressAddr1,BillAddressAddr2,BillAddressAddr3,BillAddressAddr4,BillAddressPostalCode,"
                        strSql &= "ShipAddressAddr1,ShipAddressAddr2,ShipAddressAddr3,ShipAddressAddr4,ShipAddressPostalCode,PONumber,TermsRefListID,ShipDate,Memo,"
                        strSql &= "InvoiceLineItemRefListID,InvoiceLineTaxCodeRefListID,InvoiceLineDesc,InvoiceLineQuantity,InvoiceLineRate,InvoiceLineAmount,ExchangeRate,FQSaveToCache) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

                        ' The line is billed to the job when Contract is set, and to the plain
                        ' customer otherwise or when there is no Contract column.
                        If Not IsNothing(m_dtDataToExport.Columns("Contract")) AndAlso Not IsDBNull(dRow("Contract")) Then
                            odbCustomerParam = New Odbc.OdbcParameter("@Customer", GetJobListID(dRow("Contract"), dRow("Customer")))
                        Else
                            odbCustomerParam = New Odbc.OdbcParameter("@Customer", GetCustomerListID(dRow("Customer")))
                        End If

                        Dim odbARAccountParam As New Odbc.OdbcParameter("@ARAccountRefListID", GetAccountCodesListID(dRow("AccountCode")))
                        ' Passed as a typed Date parameter rather than text, so no date format is
                        ' written into the SQL.
                        Dim odbDateParam As New Odbc.OdbcParameter("@TxnDate", Odbc.OdbcType.Date) With {.Value = Date.Parse(dRow("InvoiceDate"))}
                        Dim odbInvoiceNoParam As New Odbc.OdbcParameter("@RefNumber", dRow("Name"))
                        Dim odbAddr1Param As New Odbc.OdbcParameter("@BillAddressAddr1", dRow("CustomerBillingAddressLine1"))
                        Dim odbAddr2Param As New Odbc.OdbcParameter("@BillAddressAddr2", dRow("CustomerBillingAddressLine2"))
                        Dim odbAddr3Param As New Odbc.OdbcParameter("@BillAddressAddr3", dRow("CustomerBillingAddressLine3"))
                        Dim odbAddr4Param As New Odbc.OdbcParameter("@BillAddressAddr4", dRow("CustomerBillingAddressLine4"))
                        Dim odbBillAddrPostCodeParam As New Odbc.OdbcParameter("@BillAddressPostalCode", dRow("CustomerBillingAddressPostCode"))
                        Dim odbDelvAddr1Param As New Odbc.OdbcParameter("@ShipAddressAddr1", dRow("CustomerDeliveryAddressLine1"))
                        Dim odbDelvAddr2Param As New Odbc.OdbcParameter("@ShipAddressAddr2", dRow("CustomerDeliveryAddressLine2"))
                        Dim odbDelvAddr3Param As New Odbc.OdbcParameter("@ShipAddressAddr3", dRow("CustomerDeliveryAddressLine3"))
                        Dim odbDelvAddr4Param As New Odbc.OdbcParameter("@ShipAddressAddr4", dRow("CustomerDeliveryAddressLine4"))
                        Dim odbDelvAddrPostCodeParam As New Odbc.OdbcParameter("@ShipAddressPostalCode", dRow("CustomerDeliveryAddressPostCode"))
                        Dim odbCustomerPORefParam As New Odbc.OdbcParameter("@PONumber", dRow("PONumber"))
                        Dim odbTermsParam As New Odbc.OdbcParameter("@TermsRefListID", GetPaymentTermsListID(dRow("PaymentTerms")))
                        ' The PaymentDueBy column is what fills the invoice's ShipDate field.
                        Dim odbPaymentDueByParam As New Odbc.OdbcParameter("@ShipDate", Odbc.OdbcType.Date) With {.Value = Date.Parse(dRow("PaymentDueBy"))}
                        Dim odbMemoParam As New Odbc.OdbcParameter("@Memo", dRow("Notes"))
                        Dim odbInvoiceLineParam As New Odbc.OdbcParameter("@InvoiceLineItemRefListID", GetLineItemListID(dRow("LineType")))
                        Dim odbTaxCodeParam As New Odbc.OdbcParameter("@InvoiceLineTaxCodeRefListID", GetItemTaxCodeListID(dRow("TaxCode")))
                        ' Invoices prefer ItemName and use ItemDescription only when ItemName is
                        ' null.
                        If IsDBNull(dRow("ItemName")) Then
                            odbItmDescParam = New Odbc.OdbcParameter("@InvoiceLineDesc", dRow("ItemDescription"))
                        Else
                            odbItmDescParam = New Odbc.OdbcParameter("@InvoiceLineDesc", dRow("ItemName"))
                        End If
                        Dim odbItmQtyParam As New Odbc.OdbcParameter("@InvoiceLineQuantity", dRow("Quantity"))
                        ' Rate and amount go as two-decimal invariant strings, as in the bill
                        ' branch; for example 3.456 becomes "3.46".
                        Dim odbRateParam As New Odbc.OdbcParameter("@InvoiceLineRate", CDbl(dRow("Rate")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                        Dim odbAmountParam As New Odbc.OdbcParameter("@InvoiceLineAmount", CDbl(dRow("Value")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                        odbExchangeRate = New Odbc.OdbcParameter("@ExchangeRate", dRow("ExchangeRate"))


                        ' Same last-row rule as bills: 0 on the final row, 1 on every earlier row.
                        If m_dtDataToExport.Rows.Count = intRowCount Then
                            odbFQSaveToCache = New Odbc.OdbcParameter("@FQSaveToCache", 0)
                        Else
                            odbFQSaveToCache = New Odbc.OdbcParameter("@FQSaveToCache", 1) 'QB to Manually Save the transaction when clicked on the save button
                        End If

                        With odbSalesInsert
                            .Connection = m_cnQuickBooks
                            .CommandText = strSql
                            ' The command object is reused for every row, so without Clear the
                            ' previous row's 26 parameters would stay and the count would no
                            ' longer match the placeholders.
                            .Parameters.Clear()
                            .Parameters.AddRange(New Odbc.OdbcParameter() {odbCustomerParam, odbARAccountParam, odbDateParam, odbInvoiceNoParam, _
                                                                           odbAddr1Param, odbAddr2Param, odbAddr3Param, odbAddr4Param, odbBillAddrPostCodeParam})
                            .Parameters.AddRange(New Odbc.OdbcParameter() {odbDelvAddr1Param, odbDelvAddr2Param, odbDelvAddr3Param, odbDelvAddr4Param, odbDelvAddrPostCodeParam, _
                                                                           odbCustomerPORefParam, odbTermsParam, odbPaymentDueByParam, odbMemoParam})
                            .Parameters.AddRange(New Odbc.OdbcParameter() {odbInvoiceLineParam, odbTaxCodeParam, odbItmDescParam, odbItmQtyParam, odbRateParam, _
                                                                           odbAmountParam, odbExchangeRate, odbFQSaveToCache})
                            ' One InvoiceLine insert per source row. A failing row stops the loop
                            ' after earlier rows have been written.
                            .ExecuteNonQuery()
                        End With

                        intRowCount += 1

                    Next

                    odbSalesInsert = Nothing
                Case enuInterfaceType.Timesheets

                    For Each drRow As DataRow In m_dtDataToExport.Rows
                        ' Timesheet inserts have six positional placeholders and no FQSaveToCache,
                        ' so each row is sent the same way whatever its position.
                        strSql = "INSERT INTO TimeTracking (EntityRefListID,DurationMinutes,TxnDate,CustomerRefListID,ItemServiceRefListID,PayrollItemWageRefListID) VALUES (?,?,?,?,?,?)" 'In Standard Version Payroll Item not Exist

                        Dim odbEmployeeParam As New Odbc.OdbcParameter("@EntityRefListID", GetEmployeeListID(drRow("FirstName"), drRow("LastName")))
                        ' Format with "0" rounds minutes to a whole number before sending, so 90.6
                        ' becomes "91".
                        Dim odbMinutesParam As New Odbc.OdbcParameter("@Minutes", Format(drRow("Minutes"), "0"))
                        Dim odbTimeSheetDate As New Odbc.OdbcParameter("@Date", Odbc.OdbcType.Date) With {.Value = Date.Parse(drRow("TimesheetDate"))}

                        ' A row with no Contract goes to the customer. With one, the customer is
                        ' checked first, so an unknown one is reported as such, and the time goes to
                        ' the job.
                        If IsDBNull(drRow("Contract")) OrElse GetCustomerListID(drRow("Customer")) = String.Empty Then
                            ' When Contract is null, only the customer lookup runs in the
                            ' condition, and the lookup is repeated here.
                            odbCustomerParam = New Odbc.OdbcParameter("@CustomerRefListID", GetCustomerListID(drRow("Customer")))
                        Else
                            odbCustomerParam = New Odbc.OdbcParameter("@CustomerRefListID", GetJobListID(drRow("Contract"), drRow("Customer")))
                        End If

                        ' ServiceType is passed along, but only Service decides the match.
                        Dim odbServiceParam As New Odbc.OdbcParameter("@ItemServiceRefListID", GetItemServiceListID(drRow("Service"), drRow("ServiceType")))
                        ' Every entry is booked to the payroll item named "Hourly Pay", looked up
                        ' again on each row; if that item is absent, every timesheet row fails.
                        Dim odbPayrollItemParam As New Odbc.OdbcParameter("@PayrollItemWageRefListID", GetPayrollItemListID("Hourly Pay"))

                        With odbTimeSheets
                            .Connection = m_cnQuickBooks
                            .CommandText = strSql
                            ' Cleared for the same reason as the invoice command: it is reused,
                            ' and six fresh parameters must bind in the order of the column list.
                            .Parameters.Clear()
                            .Parameters.AddRange(New Odbc.OdbcParameter() {odbEmployeeParam, odbMinutesParam, odbTimeSheetDate, _
                                                                           odbCustomerParam, odbServiceParam, odbPayrollItemParam})
                            .ExecuteNonQuery()
                        End With

                    Next
                    odbTimeSheets = Nothing

            End Select


        Catch ex As Exception
            ' Any failure goes back to the constructor, which closes the connection in its Finally
            ' block before passing the exception on.
            Throw ex
        End Try
    End Sub
#End Region
End Class
End Namespace
