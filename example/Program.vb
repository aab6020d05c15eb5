' A calling program in small: creates business objects with a user name and a connect string (by
' default the database stand-in's address) and keeps a few contacts and a contract.
Imports VelveTra

Module Program

    ''' <summary>
    ''' Builds a one-row table for the sample data; the column list is split on commas, so a column
    ''' name cannot hold a comma, and each column is added by name only and so holds strings. The
    ''' values fill the columns in order: a ParamArray longer than the column list makes Rows.Add
    ''' throw, and a shorter one leaves the last columns empty.
    ''' </summary>
    Private Function Table(ByVal name As String, ByVal columns As String, ByVal ParamArray values() As Object) As DataTable
        Dim result As New DataTable(name)
        For Each column As String In columns.Split(","c)
            result.Columns.Add(column)
        Next
        result.Rows.Add(values)
        Return result
    End Function

    Private Sub Show(ByVal caption As String, ByVal table As DataTable)
        Console.WriteLine(caption)
        For Each row As DataRow In table.Rows
            Console.WriteLine("  " & String.Join(", ", table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & "=" & row(c).ToString())))
        Next
    End Sub

    Function Main(ByVal args() As String) As Integer
        ' A first command-line argument replaces the default connect string; any further arguments
        ' are ignored.
        Dim connect As String = If(args.Length > 0, args(0), "http://localhost:4755/StruMISRemoteConnection.asmx")
        Dim user As String = "admin"

        Dim contacts As New Contact.Contact(user, connect)
        For Each name As String In {"Ann Lee", "Bob Marsh"}
            Dim record As New DataSet
            record.Tables.Add(Table("Contact", "Name,Email", name, name.Split(" "c)(0).ToLower() & "@example.com"))
            Console.WriteLine("Added contact " & name & " with ID " & contacts.Insert(record))
        Next

        ' Contact 1 is read by a fixed ID, so the reads and the update below depend on the first
        ' Insert above having been given ID 1.
        Dim ann As DataSet = contacts.GetByID(1)
        Show("Contact 1 read back:", ann.Tables("Contact"))
        Show("Contacts named B*:", contacts.Search(New Object() {DBNull.Value, DBNull.Value, "B*"}).Tables("Contact"))
        ' The change is made in the DataSet that was read back, so the whole set, key included,
        ' goes to Update.
        ann.Tables("Contact").Rows(0)("Email") = "ann.lee@example.com"
        contacts.Update(ann)
        Show("Contact 1 after the update:", contacts.GetByID(1).Tables("Contact"))
        contacts.Delete(2)
        ' The search pattern "*" lets every name match, and the count is taken from the first
        ' table of the result.
        Console.WriteLine("Deleted contact 2; contacts left: " & contacts.Search(New Object() {DBNull.Value, DBNull.Value, "*"}).Tables(0).Rows.Count)

        ' A contract comes back with its phases, schedule, totals and addresses as related tables.
        Dim contracts As New ContractManagement.Contract(user, connect)
        contracts.DeleteMetadataOnSave = False
        Dim contract As New DataSet
        ' Each data table is paired with a _Meta table of the same name plus "_Meta". Address and
        ' Contact share the AddressID value "1", and so do OffSiteAddress and OffSiteContact,
        ' which gives the readback below rows it can link.
        For Each part As DataTable In {Table("Contract", "Name,Description", "C-1001", "Hall A"), Table("Contract_Meta", "Caption", "Contract"),
                                       Table("ContractPhase", "Name", "Phase 1"), Table("ContractPhase_Meta", "Caption", "Phase"),
                                       Table("ContractInvoiceSchedule", "Stage", "Deposit"), Table("ContractInvoiceSchedule_Meta", "Caption", "Schedule"),
                                       Table("ContractInvoiceTotals", "Total", "0"), Table("Address", "AddressID,Line1", "1", "1 Mill Road"), Table("Address_Meta", "Caption", "Address"),
                                       Table("Contact", "AddressID,Name", "1", "Ann Lee"), Table("Contact_Meta", "Caption", "Contact"),
                                       Table("OffSiteAddress", "OffSiteAddressID,Line1", "1", "Yard 2"), Table("OffSiteAddress_Meta", "Caption", "Address"),
                                       Table("OffSiteContact", "AddressID,Name", "1", "Bob Marsh"), Table("OffSiteContact_Meta", "Caption", "Contact")}
            contract.Tables.Add(part)
        Next
        ' The ID that Insert returns is the only link to the saved contract, and it is used at
        ' once to read the record back.
        Dim contractID As Integer = contracts.Insert(contract)
        Dim saved As DataSet = contracts.GetByID(contractID)
        Show("Contract " & contractID & " read back:", saved.Tables("Contract"))
        ' GetChildRows with a relation name throws when the read-back set has no relation called
        ' Contact. With the data above, the Address row with AddressID 1 leads to the Contact row
        ' "Ann Lee".
        Console.WriteLine("  site contact: " & saved.Tables("Address").Rows(0).GetChildRows("Contact")(0)("Name").ToString())

        ' SystemTools is given the same contract DataSet and is expected to refuse it. Any
        ' exception is caught here and only its message is printed.
        Try
            Dim tools As New SystemSettings.SystemTools(user, connect)
            tools.Insert(contract)
        Catch ex As Exception
            Console.WriteLine("Refused: " & ex.Message)
        End Try
        ' Reached only when no call above throws outside the Try block, so every exit through this
        ' line gives 0.
        Return 0
    End Function

End Module
