' Serves as an abstract base for data objects that move DataSets to and from stored procedures
' through Support.Database, sending rows as XML together with the caller's user name. A subclass
' configures it by filling the TableAlias and StoredProc fields. An empty procedure name makes the
' matching method throw, and TableAlias1 doubles as the object's name for dataset names,
' permission checks, import node selection, log file names and the user-field procedures. Save
' paths first drop metadata tables, read paths rename result tables by position, and Import feeds
' XML records in batches while raising progress events. A second group reshapes a fixed grid of 40
' custom field slots (22 String, 8 Float, 6 DateTime, 4 Bool) between one wide database row and
' one row per field.
Imports VelveTra.Base
Imports VelveTra.Support
Imports VelveTra.Support.Database
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO

Namespace Base
    ''' <summary>
    ''' Holds no abstract members, so a subclass only has to set the alias and procedure fields in
    ''' its constructor; any method whose procedure field stays empty throws when called.
    ''' </summary>
    Public MustInherit Class BaseBusinessObject
#Region " Declarations "
        ''' <summary>
        ''' VerifyUserPermissions1 sends these values by name, not by number, so renaming a member
        ''' changes the text the permission procedure receives: SpecifyReturnedOffcuts is sent as
        ''' "SpecifyReturnedOffcuts", not 17.
        ''' </summary>
        Public Enum enuSystemAction
            [Admin] = 0
            [Read] = 1
            [Insert] = 2
            [Update] = 3
            [Delete] = 4
            DefineCustomFields = 5
            StartStop = 6
            Move = 7
            ShowHideColumns = 8
            SetUserRestriction = 9
            Undo = 10
            UnRelease = 11
            Reopen = 12
            AlterCostCodes = 13
            UpdateCustomFieldValues = 14
            ChangeFilter = 15
            ChangeEmployee = 16
            SpecifyReturnedOffcuts = 17
        End Enum

        ''' <summary>
        ''' Its first five values share their numbers with Admin, Read, Insert, Update and Delete in
        ''' enuSystemAction.
        ''' </summary>
        Public Enum enuPermissionType
            Administrator = 0
            Read = 1
            Insert = 2
            Update = 3
            Delete = 4
        End Enum

        ''' <summary>
        ''' Table names assigned by position in RenameDataTables: alias N names result table N-1,
        ''' and an empty alias leaves that table's default name. TableAlias1 is also the object name
        ''' used by GetBusinessObjectName, Search, GetByID, Import and all the user-field and
        ''' restriction procedures.
        ''' </summary>
        Protected TableAlias1 As String = ""
        Protected TableAlias2 As String = ""
        Protected TableAlias3 As String = ""
        Protected TableAlias4 As String = ""
        Protected TableAlias5 As String = ""
        Protected TableAlias6 As String = ""
        Protected TableAlias7 As String = ""
        Protected TableAlias8 As String = ""
        Protected TableAlias9 As String = ""
        Protected TableAlias10 As String = ""
        Protected TableAlias11 As String = ""
        Protected TableAlias12 As String = ""
        Protected TableAlias13 As String = ""
        Protected TableAlias14 As String = ""
        Protected TableAlias15 As String = ""
        ''' <summary>
        ''' When not empty, Search renames its first result table to this instead of using
        ''' TableAlias1.
        ''' </summary>
        Protected TableAliasSearch As String = ""
        ''' <summary>
        ''' Procedure names for each operation. Each matching method checks its field first and
        ''' throws if it is empty, so a subclass turns a feature on just by naming its procedure
        ''' here.
        ''' </summary>
        Protected StoredProcInsert As String = ""
        Protected StoredProcUpdate As String = ""
        Protected StoredProcDelete As String = ""
        ''' <summary>
        ''' This one is Public, so code outside the class hierarchy can also read or replace the
        ''' search procedure.
        ''' </summary>
        Public StoredProcSearch As String = ""
        Protected StoredProcGetByID As String = ""
        Protected StoredProcDeleteByID As String = ""
        Protected StoredProcImport As String = ""
        Protected StoredProcExport As String = ""

        ''' <summary>
        ''' Set only by the two-argument constructor; after the parameterless one both stay Nothing
        ''' and every database call gets a Nothing connection string and user name.
        ''' </summary>
        Protected ReadOnly ConnectString As String
        Protected ReadOnly UserName As String
        ' Event related to Import Progression
        Public Event ImportXMLEventNotification(ByVal iTotalRecord As Integer, ByVal iRecordImported As Integer, ByVal iDuplicateRecords As Integer, ByVal iRecordFailed As Integer)
        ''' <summary>
        ''' Raised per import batch with the 1-based position reached in the record list and the
        ''' error text from the procedure's second result column.
        ''' </summary>
        Public Event ImportXMLEventErrorNotification(ByVal iRecordNumber As Integer, ByVal strErrorString As String)
        Public Event ImportXMLEventDuplicateNotification(ByVal iRecordNumber As Integer)

        Private mDisplayInstance As Boolean = False
        Public Overridable ReadOnly Property GetBusinessObjectName() As String
            Get
                Return TableAlias1
            End Get
        End Property

        Public Property DisplayInstance() As Boolean
            Get
                Return mDisplayInstance
            End Get
            Set(ByVal value As Boolean)
                mDisplayInstance = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True, so save calls strip metadata tables unless a caller turns it off
        ''' first.
        ''' </summary>
        Private mDeleteMetadataOnSave As Boolean = True

        Public Property DeleteMetadataOnSave() As Boolean
            Get
                Return mDeleteMetadataOnSave
            End Get
            Set(ByVal value As Boolean)
                mDeleteMetadataOnSave = value
            End Set
        End Property

        ''' <summary>
        ''' Removes metadata tables from the caller's own DataSet, so the XML later built by GetXml
        ''' carries only data tables; the removal persists after the save returns.
        ''' </summary>
        Protected Sub StripMetadata(ByRef Pdataset As DataSet)
            ' With the flag off the DataSet is sent whole, metadata tables included.
            If Not mDeleteMetadataOnSave Then Return

            Dim table As DataTable
            Dim list As New List(Of DataTable)

            ' Matching tables are collected first and removed in a second loop, because removing
            ' from Tables while For Each walks it would throw.
            For Each table In Pdataset.Tables
                ' IndexOf > 0 matches "_Meta" anywhere after the first character: "Order_Meta" is
                ' removed, but a table named "_Meta" itself (index 0) is kept.
                If table.TableName.IndexOf("_Meta") > 0 Then
                    list.Add(table)
                End If
            Next
            ' Removes the collected tables one by one; an empty list leaves the DataSet unchanged.
            For i As Integer = 0 To list.Count - 1
                Pdataset.Tables.Remove(list(i))
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Leaves ConnectString and UserName unset, so database calls on such an instance run
        ''' without them.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The only place the read-only user name and connection string are assigned; every
        ''' procedure call below passes this user name.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            UserName = tstrUserName
            ConnectString = tstrConnectString
        End Sub

#Region " CRUD Functions "

        ''' <summary>
        ''' Sends the whole DataSet as one XML string with the user name and returns the scalar the
        ''' insert procedure yields, converted with CInt; a non-numeric result makes CInt throw.
        ''' </summary>
        Public Overridable Function Insert(ByVal tobjDataSet As DataSet) As Integer
            Dim objConnection As Support.Database
            ' Checked before anything touches the DataSet, so an object without insert support
            ' leaves the data unchanged.
            If StoredProcInsert = "" Then
                Throw New Exception("This object does not support insert functionality")
            End If

            ' Handling Notes field in Crystal Report
            If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                ' Only the first row's Notes value is wrapped in "|~" markers, e.g. "abc" becomes
                ' "|~abc|~". The change is made in the caller's DataSet and stays there after the
                ' call, whether it succeeds or fails.
                If (tobjDataSet.Tables(0).Rows.Count > 0) Then
                    tobjDataSet.Tables(0).Rows(0)("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0)("Notes") & "|~"
                End If
            End If

            ' Runs after the Notes wrapping and before GetXml, so the XML holds the wrapped notes
            ' but no metadata tables.
            StripMetadata(tobjDataSet)

            objConnection = New Support.Database(StoredProcInsert, ConnectString, True)
            objConnection.Add("@UserName", UserName)
            objConnection.Add("@XML", tobjDataSet.GetXml())
            ' The Scalar result type is what yields the single value passed to CInt here.
            Return CInt(objConnection.Execute(Support.Database.ResultType.Scalar, , True))
        End Function

        ''' <summary>
        ''' Takes Object rather than DataSet, so Tables, Columns and GetXml are resolved by late
        ''' binding at run time; anything without them fails only when called.
        ''' </summary>
        Public Overridable Sub Update(ByVal tobjDataSet As Object)
            If StoredProcUpdate = "" Then
                Throw New Exception("This object does not support update functionality")
            End If

            ' Wraps the first row's Notes in "|~" markers the same way Insert does before the XML
            ' is built.
            If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                If (tobjDataSet.Tables(0).Rows.Count > 0) Then
                    tobjDataSet.Tables(0).Rows(0)("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0)("Notes") & "|~"
                End If
            End If

            ' StripMetadata is inside the Try, so a failure there also reaches the Catch that
            ' unwraps Notes.
            Try
                StripMetadata(tobjDataSet)
                Dim DBase As New Support.Database(StoredProcUpdate, ConnectString, True)
                DBase.Add("@UserName", UserName)
                DBase.Add("@XML", tobjDataSet.GetXml())
                DBase.Execute(Support.Database.ResultType.Scalar, , True)
            Catch ex As Exception
                ' On failure the "|~" markers are stripped back out of the first row's Notes
                ' before rethrowing, so a retry does not wrap them twice; Replace removes every
                ' "|~" in the value, including any the user typed.
                If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                    If (tobjDataSet.Tables(0).Rows.Count > 0) Then
                        tobjDataSet.Tables(0).Rows(0)("Notes") = tobjDataSet.Tables(0).Rows(0)("Notes").ToString().Replace("|~", "")
                    End If
                End If
                ' Rethrows the caught exception to the caller after the Notes cleanup.
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Like Update it takes Object, so the calls on it are late bound; the rows to delete
        ''' travel as the DataSet's XML with metadata tables removed.
        ''' </summary>
        Public Overridable Sub Delete(ByVal tobjDataSet As Object)
            Dim DBase As Support.Database

            If StoredProcDelete = "" Then
                Throw New Exception("This object does not support delete functionality")
            End If

            ' Removes metadata tables from the caller's DataSet just as Insert and Update do.
            StripMetadata(tobjDataSet)

            DBase = New Support.Database(StoredProcDelete, ConnectString, True)
            DBase.Add("@UserName", UserName)
            DBase.Add("@XML", tobjDataSet.GetXml())
            DBase.Execute(Support.Database.ResultType.Scalar, , True)
        End Sub

        ''' <summary>
        ''' Deletes by a single key through its own procedure field, so an object can support this
        ''' form without the XML form and the other way round.
        ''' </summary>
        Public Overridable Sub Delete(ByVal tintEntityID As Integer)
            Dim DBase As Support.Database

            If StoredProcDeleteByID = "" Then
                Throw New Exception("Sorry, this object does not support this functionality")
            End If

            DBase = New Support.Database(StoredProcDeleteByID, ConnectString, True)
            DBase.Add("@username", UserName)
            DBase.Add("@id", tintEntityID)
            DBase.Execute(Support.Database.ResultType.Scalar, , True)
        End Sub

        Public Overridable Function Search(ByVal tarrParameters() As Object) As DataSet
            Dim DBase As Support.Database
            Dim DSet As DataSet
            Dim objValue As Object

            If StoredProcSearch = "" Then
                Throw New Exception("This object does not support Search functionality")
            End If

            DBase = New Support.Database(StoredProcSearch, ConnectString, True)
            DBase.Add("@username", UserName)
            ' DBNull, not Nothing, is the marker for "omit this parameter"; a Nothing slot is not
            ' DBNull and is still added.
            If Not IsDBNull(tarrParameters(0)) Then DBase.Add("@rows", tarrParameters(0))
            If Not IsDBNull(tarrParameters(1)) Then DBase.Add("@id", tarrParameters(1))
            ' An empty name becomes "*", so passing "" sends the wildcard while DBNull sends no
            ' @name at all.
            If Not IsDBNull(tarrParameters(2)) Then
                objValue = tarrParameters(2)
                ' Len of Nothing or "" is 0, so both are replaced by the wildcard.
                If Len(objValue) = 0 Then
                    objValue = "*"
                End If
                DBase.Add("@name", objValue)
            End If

            ' Extra filters are numbered from the array position: for a five-element array, index
            ' 3 goes to @p1 and index 4 to @p2.
            For i As Integer = 3 To tarrParameters.Length - 1
                Dim key As String
                Dim value As Object = Nothing
                ' i - 2 is computed first and then joined to "@p", giving "@p1" when i is 3.
                key = "@p" & i - 2
                value = tarrParameters(i)

                If Not (IsDBNull(value)) Then
                    If Len(value) = 0 Then
                        value = "*"
                    End If
                    DBase.Add(key, value)
                End If
            Next

            ' Only a true flag is sent; false is never passed explicitly.
            If DisplayInstance Then
                DBase.Add("@DisplayInstance", DisplayInstance)
            End If

            ' The result's DataSetName is set to TableAlias1 so its XML root carries the object's
            ' name.
            DSet = DBase.Execute(Support.Database.ResultType.DataSet, , True)
            DSet.DataSetName = TableAlias1

            ' Only the first table is renamed here; unlike GetByID, Search does not apply the
            ' other aliases. And does not short-circuit, but both sides are safe to evaluate.
            If (DSet.Tables.Count >= 1) And (TableAliasSearch <> "") Then DSet.Tables(0).TableName = TableAliasSearch
            Return DSet
        End Function

#End Region
#Region " Import Xml "
        ''' <summary>
        ''' Imports the records of an XML file, picking every element named TableAlias1 at any depth
        ''' and sending them to the import procedure pBatchSize at a time. Each batch's result code
        ''' drives events and counters, failed and duplicate batches are written to log files, and
        ''' the return is True only when no batch reported an error. Duplicates do not make it
        ''' False.
        ''' </summary>
        Public Overridable Function Import(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean
            Dim lblnReturnValue As Boolean = False
            Dim IIndex As Integer = 0
            Dim IBatchingIndex As Integer
            Dim ITotalRecord As Integer
            Dim IRecordImported As Integer
            Dim IDuplicateRecords As Integer
            Dim IErrorRecords As Integer

            Dim lsdbObject As Database
            Dim lstrKey As String
            Dim lobjValue As Object

            Dim childList As XmlNodeList
            Dim lDataSet As DataSet
            Dim lXMLWriter As StreamWriter
            'Reading the XML file to String
            Dim lReader As StreamReader
            Dim lXMLDoc As XmlDocument


            Dim strXMLData As String
            Dim lstrLogFolderPath As String
            Dim lstrDuplicateFileName As String
            Dim lstrErrorFileName As String

            Dim ErrorsXML As String = String.Empty
            Dim DuplicateXML As String = String.Empty

            If StoredProcImport = "" Then
                Throw New Exception("This object does not support Import functionality")
            End If

            Try
                ' The file is read as UTF-8 and loaded whole into memory before any record is
                ' sent.
                lReader = New StreamReader(pXMLFileName, System.Text.Encoding.UTF8)

                lXMLDoc = New XmlDocument
                ' With no resolver, external DTDs and entities referenced by the file are not
                ' fetched during Load.
                lXMLDoc.XmlResolver = Nothing
                lXMLDoc.Load(lReader)
            Catch ex As Exception
                ' Any read or parse failure, including a missing file, surfaces as this one
                ' message; the original exception is not kept.
                Throw New Exception("Invalid file format")
            Finally
                If lReader IsNot Nothing Then lReader.Close()
            End Try


            ITotalRecord = 0
            IErrorRecords = 0
            IDuplicateRecords = 0
            IRecordImported = 0

            ' Log files go under the current user's local application data folder; the folder is
            ' created on first use so the StreamWriters in the Finally block can open files there.
            If Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\") = False Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\")
            End If

            lstrLogFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"

            ' Names depend on TableAlias1, e.g. "Import_Customer_Errors.xml" for an alias of
            ' Customer, so each object type keeps its own pair of logs and each run overwrites
            ' that pair.
            lstrErrorFileName = lstrLogFolderPath & "Import_" & TableAlias1 & "_Errors.xml"
            lstrDuplicateFileName = lstrLogFolderPath & "Import_" & TableAlias1 & "_Duplicates.xml"

            Try
                ' "//" selects matching elements at any depth, so nested elements with the same
                ' name as the record are also counted and sent.
                childList = lXMLDoc.SelectNodes("//" & TableAlias1)
                ITotalRecord = childList.Count()
                While (IIndex < ITotalRecord)
                    strXMLData = String.Empty
                    ' Concatenates up to pBatchSize records into one string; IIndex counts
                    ' records, not batches. With 5 records and a batch size of 2 the batches hold
                    ' 2, 2 and 1 records and IIndex reads 2, 4 and 5 after each.
                    For IBatchingIndex = 1 To pBatchSize
                        strXMLData = strXMLData & childList(IIndex).OuterXml
                        IIndex = IIndex + 1
                        If IIndex = ITotalRecord Then
                            Exit For
                        End If
                    Next

                    ' Skips sending a batch when no record text was gathered.
                    If strXMLData = String.Empty Then
                        Continue While
                    End If

                    ' A new Database object is built for every batch, so parameters from one batch
                    ' never carry over to the next.
                    lsdbObject = New Database(StoredProcImport, ConnectString, True)
                    lsdbObject.Add("@UserName", UserName)
                    lsdbObject.Add("@XML", "<Import>" & strXMLData & "</Import>")

                    ' Optional extra parameters map from index 0, so tarrParameters(0) becomes
                    ' @p1; Search instead starts its @p numbering at index 3. DBNull omits the
                    ' parameter and an empty value is sent as "*".
                    If Not tarrParameters Is Nothing Then
                        For i As Integer = 0 To tarrParameters.Length - 1
                            lstrKey = "@p" & i + 1
                            lobjValue = tarrParameters(i)

                            If Not (IsDBNull(lobjValue)) Then
                                If Len(lobjValue) = 0 Then
                                    lobjValue = "*"
                                End If
                                lsdbObject.Add(lstrKey, lobjValue)
                            End If
                        Next
                    End If

                    ' The procedure is expected to return a first row whose column 0 is a result
                    ' code and, for errors, column 1 is the message; an empty result raises an
                    ' exception that ends the whole import in the Catch below.
                    lDataSet = lsdbObject.Execute(Database.ResultType.DataSet, , True)

                    If lDataSet IsNot Nothing Then
                        ' 0 is success, 1 and 3 are errors, 2 is a duplicate; any other code
                        ' changes no counter but still raises the progress event below.
                        Select Case CType(lDataSet.Tables(0).Rows(0)(0), Integer)

                            ' A success raises the progress event here and again after the Select,
                            ' so listeners see it twice per successful batch.
                            Case 0
                                RaiseEvent ImportXMLEventNotification(ITotalRecord, IIndex, IDuplicateRecords, IErrorRecords)
                            Case 1
                                RaiseEvent ImportXMLEventErrorNotification(IIndex, CType(lDataSet.Tables(0).Rows(0)(1), String))
                                ' Counters grow by one per batch, not per record, so with batches
                                ' of 10 a single failed batch adds 1 error while IIndex advances
                                ' by 10.
                                IErrorRecords = IErrorRecords + 1
                                ErrorsXML = ErrorsXML & strXMLData
                            Case 2
                                RaiseEvent ImportXMLEventDuplicateNotification(IIndex)
                                IDuplicateRecords = IDuplicateRecords + 1
                                DuplicateXML = DuplicateXML & strXMLData

                            ' Treated exactly like code 1: an error event with the message, one
                            ' more error, and the batch's XML kept for the error log.
                            Case 3 'When Iracle Update Statement fails
                                RaiseEvent ImportXMLEventErrorNotification(IIndex, CType(lDataSet.Tables(0).Rows(0)(1), String))
                                IErrorRecords = IErrorRecords + 1
                                ErrorsXML = ErrorsXML & strXMLData
                        End Select
                        ' Raised after every batch that returned a DataSet, with the running
                        ' totals, so listeners can drive a progress bar from IIndex against
                        ' ITotalRecord.
                        RaiseEvent ImportXMLEventNotification(ITotalRecord, IIndex, IDuplicateRecords, IErrorRecords)
                    End If
                    lDataSet = Nothing
                End While
                ' Set only when the loop finishes; if an exception stops it, the return keeps its
                ' initial False.
                lblnReturnValue = (IErrorRecords = 0)


            Catch ex As Exception
                ' Errors raised while sending batches are shown in a message box and not rethrown,
                ' so callers learn of them only through the False return.
                MsgBox(ex.Message)
            Finally
                childList = Nothing

                ' Runs whether or not the loop completed, so batches already flagged before an
                ' exception are still logged. The concatenated batches are wrapped in one root
                ' element so the file is well-formed XML.
                If (Not ErrorsXML = String.Empty) Then
                    lXMLWriter = New StreamWriter(lstrErrorFileName)
                    lXMLWriter.Write("<" & "Errors>" & ErrorsXML & "</Errors>")
                    lXMLWriter.Close()
                End If

                ' Writes the duplicate batches the same way, under a Duplicates root; nothing is
                ' written, and an old file is left as it is, when there were none.
                If (Not DuplicateXML = String.Empty) Then
                    lXMLWriter = New StreamWriter(lstrDuplicateFileName)
                    lXMLWriter.Write("<" & "Duplicates>" & DuplicateXML & "</Duplicates>")
                    lXMLWriter.Close()
                End If
                lXMLWriter = Nothing
            End Try
            Return lblnReturnValue
        End Function

#End Region

        Public Overridable Function Export(Optional ByVal pstrID As String = "") As String
            Dim lXMLText As String
            Dim lsdbObject As Database
            Dim lXMLDoc As XmlDocument
            Dim lReader As IO.StreamReader
            Dim lMemoryStream As IO.MemoryStream


            Dim lXMLWriter As XmlTextWriter

            If StoredProcExport = "" Then
                Throw New Exception("This object does not support export functionality")
            End If
            lXMLText = ""
            lsdbObject = New Database(StoredProcExport, ConnectString, True)
            lsdbObject.Add("@username", UserName)

            ' Only a non-empty ID is sent; "" means no @ID parameter at all.
            If (pstrID <> "") Then
                lsdbObject.Add("@ID", pstrID)
            End If

            ' The Xml result type yields the procedure's output as text, which LoadXml below must
            ' be able to parse as one document.
            lXMLText = lsdbObject.Execute(Database.ResultType.Xml, , True)
            lXMLDoc = New XmlDocument
            lXMLDoc.XmlResolver = Nothing
            lMemoryStream = New MemoryStream
            ' The writer encodes as UTF-16 with a byte order mark, which StreamReader below
            ' detects when reading the stream back, so the text round-trips correctly.
            lXMLWriter = New XmlTextWriter(lMemoryStream, Text.Encoding.Unicode)

            lXMLDoc.LoadXml(lXMLText)
            lXMLWriter.Formatting = Formatting.Indented
            lXMLDoc.WriteContentTo(lXMLWriter)
            lXMLWriter.Flush()
            ' The stream is rewound after Flush, otherwise ReadToEnd would start at the end and
            ' return an empty string.
            lMemoryStream.Seek(0, SeekOrigin.Begin)
            lReader = New StreamReader(lMemoryStream)
            lXMLText = lReader.ReadToEnd()
            Return lXMLText
        End Function

        ''' <summary>
        ''' Its parameters match the schema ValidationEventHandler signature, so it can be attached
        ''' to schema validation; it only writes each message to the console.
        ''' </summary>
        Public Sub ValidationEvent(ByVal errorid As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
            Console.Write(vbTab & "Validation error: " & args.Message)
        End Sub

        ''' <summary>
        ''' Loads one entity by ID through the GetByID procedure and names the result tables from
        ''' the aliases. strRunAsUser lets the call run under another user name; an empty value
        ''' falls back to UserName.
        ''' </summary>
        Public Overridable Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            Dim DBase As Database
            Dim DSet As DataSet
            If StoredProcGetByID = "" Then
                Throw New Exception("This object does not support GetByID functionality")
            End If
            ' An empty string, the default, means "use this object's user".
            If strRunAsUser = "" Then strRunAsUser = UserName
            DBase = New Database(StoredProcGetByID, ConnectString, True)
            DBase.Add("@username", strRunAsUser)
            DBase.Add("@id", tintEntityID)
            If Me.DisplayInstance Then
                DBase.Add("@DisplayInstance", DisplayInstance)
            End If
            ' @CancelRecentlyUsed is sent as 1 only when asked for; otherwise it is left out.
            If tblnCancelRecentlyUsed Then
                DBase.Add("@CancelRecentlyUsed", 1)
            End If
            DSet = DBase.Execute(Database.ResultType.DataSet, , True)
            ' With TableAlias1 "Customer" the DataSet is named "CustomerObject", unlike Search,
            ' which uses the bare alias.
            DSet.DataSetName = TableAlias1 & "Object"
            ' Called after DataSetName is set, so both the DataSet and its tables carry the
            ' configured names.
            RenameDataTables(DSet)
            Return DSet
        End Function

        ''' <summary>
        ''' Names up to fifteen tables by position from TableAlias1 to TableAlias15. Tables beyond
        ''' the fifteenth, and those whose alias is empty, keep the names they came with.
        ''' </summary>
        Protected Sub RenameDataTables(ByRef tobjDataSet As DataSet)
            ' The count test guards the index: with two tables only the first two lines rename,
            ' and the rest are skipped.
            If (tobjDataSet.Tables.Count >= 1) And (TableAlias1 <> "") Then tobjDataSet.Tables(0).TableName = TableAlias1
            If (tobjDataSet.Tables.Count >= 2) And (TableAlias2 <> "") Then tobjDataSet.Tables(1).TableName = TableAlias2
            If (tobjDataSet.Tables.Count >= 3) And (TableAlias3 <> "") Then tobjDataSet.Tables(2).TableName = TableAlias3
            If (tobjDataSet.Tables.Count >= 4) And (TableAlias4 <> "") Then tobjDataSet.Tables(3).TableName = TableAlias4
            If (tobjDataSet.Tables.Count >= 5) And (TableAlias5 <> "") Then tobjDataSet.Tables(4).TableName = TableAlias5
            If (tobjDataSet.Tables.Count >= 6) And (TableAlias6 <> "") Then tobjDataSet.Tables(5).TableName = TableAlias6
            If (tobjDataSet.Tables.Count >= 7) And (TableAlias7 <> "") Then tobjDataSet.Tables(6).TableName = TableAlias7
            If (tobjDataSet.Tables.Count >= 8) And (TableAlias8 <> "") Then tobjDataSet.Tables(7).TableName = TableAlias8
            If (tobjDataSet.Tables.Count >= 9) And (TableAlias9 <> "") Then tobjDataSet.Tables(8).TableName = TableAlias9
            If (tobjDataSet.Tables.Count >= 10) And (TableAlias10 <> "") Then tobjDataSet.Tables(9).TableName = TableAlias10
            If (tobjDataSet.Tables.Count >= 11) And (TableAlias11 <> "") Then tobjDataSet.Tables(10).TableName = TableAlias11
            If (tobjDataSet.Tables.Count >= 12) And (TableAlias12 <> "") Then tobjDataSet.Tables(11).TableName = TableAlias12
            If (tobjDataSet.Tables.Count >= 13) And (TableAlias13 <> "") Then tobjDataSet.Tables(12).TableName = TableAlias13
            If (tobjDataSet.Tables.Count >= 14) And (TableAlias14 <> "") Then tobjDataSet.Tables(13).TableName = TableAlias14
            If (tobjDataSet.Tables.Count >= 15) And (TableAlias15 <> "") Then tobjDataSet.Tables(14).TableName = TableAlias15
        End Sub

        ''' <summary>
        ''' Treats the permission procedure's failure as a denial: any exception, including a
        ''' connection fault, returns False, and any completed call returns True. The scalar the
        ''' procedure returns is ignored.
        ''' </summary>
        Public Overridable Function VerifyUserPermissions1(ByVal pAction As enuSystemAction) As Boolean
            Dim blnSuccess As Boolean = True

            ' The procedure name is fixed, so every subclass is checked through the same
            ' permission procedure.
            Dim DBase As New Database("p_sup_get_user_object_permissions", ConnectString, True)
            DBase.Add("@UserName", UserName)
            DBase.Add("@object", GetBusinessObjectName)
            ' Sends the enum member's name, e.g. "Update", rather than its number 3.
            DBase.Add("@action", pAction.ToString)
            Try
                DBase.Execute(Database.ResultType.Scalar, , True)
            Catch ex As Exception
                blnSuccess = False
            End Try

            Return blnSuccess
        End Function


        ''' <summary>
        ''' Asks a shared procedure which records refer to the given field value and returns the
        ''' result under the DataSet name "Tables"; unlike GetByID, the result tables keep their
        ''' default names.
        ''' </summary>
        Public Overridable Function GetWhereUsed(ByVal pFieldName As String, ByVal pFieldID As Object) As DataSet
            Dim DBase As Database
            Dim DSet As DataSet
            DBase = New Database("p_obj_systemobject_getwhereused", ConnectString, True)
            DBase.Add("@username", UserName)
            DBase.Add("@fieldname", pFieldName)
            DBase.Add("@ID", pFieldID)
            DSet = DBase.Execute(Database.ResultType.DataSet, , True)
            DSet.DataSetName = "Tables"
            Return DSet
        End Function

        ''' <summary>
        ''' Returns one row per custom field slot, 40 rows in the order String1-22, Float1-8,
        ''' DateTime1-6 and Bool1-4, each with its label, active flag, type word and column name.
        ''' The procedure supplies one wide row whose columns are named slot plus "Label", "Active"
        ''' or "Mandatory"; with no row a blank, inactive grid is built instead.
        ''' </summary>
        Public Overridable Function GetUserFields() As DataSet
            Dim lintColumnLoop As Integer = 1
            Dim lDBObject As Database
            Dim lDSet As New DataSet
            Dim lDSetFinal As New DataSet
            Dim lDRow, lDExistingRow As DataRow
            Dim lDTable As DataTable

            lDBObject = New Database("p_obj_userfield_get", ConnectString, True)
            lDBObject.Add("@UserName", UserName)
            lDBObject.Add("@SystemObjectName", TableAlias1)

            ' Only the first table is read, and only its first row is used when rows exist.
            lDSet = lDBObject.Execute(Database.ResultType.DataSet, , True)

            ' Type words here are text ("Text", "Numeric", "Date", "Checkbox"), unlike the data
            ' methods, which store numeric DataTypeEnum values.
            lDTable = New DataTable("UserFieldInfo")
            lDTable.Columns.Add("Label", GetType(String))
            lDTable.Columns.Add("Active", GetType(Boolean))
            lDTable.Columns.Add("DataType", GetType(String))
            lDTable.Columns.Add("ColumnName", GetType(String))
            lDTable.Columns.Add("Mandatory", GetType(Boolean))


            ' No UserField exists
            If lDSet.Tables(0).Rows.Count = 0 Then
                ' The default grid has the same 40 slots and order as the configured one, so
                ' callers see the same layout whether or not anything was set up yet.
                For lintColumnLoop = 1 To 22
                    lDRow = lDTable.NewRow

                    lDRow("Label") = ""
                    lDRow("Active") = False
                    lDRow("DataType") = "Text"
                    lDRow("ColumnName") = "String" & lintColumnLoop
                    lDRow("Mandatory") = False
                    lDTable.Rows.Add(lDRow)
                Next

                'Loop for Numeric datatype Columns
                For lintColumnLoop = 1 To 8
                    lDRow = lDTable.NewRow

                    lDRow("Label") = ""
                    lDRow("Active") = False
                    lDRow("DataType") = "Numeric"
                    lDRow("ColumnName") = "Float" & lintColumnLoop
                    lDRow("Mandatory") = False

                    lDTable.Rows.Add(lDRow)
                Next

                'Loop for Date datatype Columns
                For lintColumnLoop = 1 To 6
                    lDRow = lDTable.NewRow

                    lDRow("Label") = ""
                    lDRow("Active") = False
                    lDRow("DataType") = "Date"
                    lDRow("ColumnName") = "DateTime" & lintColumnLoop
                    lDRow("Mandatory") = False
                    lDTable.Rows.Add(lDRow)
                Next

                'Loop for Boolean datatype Columns
                For lintColumnLoop = 1 To 4
                    lDRow = lDTable.NewRow

                    lDRow("Label") = ""
                    lDRow("Active") = False
                    lDRow("DataType") = "Checkbox"

                    lDRow("ColumnName") = "Bool" & lintColumnLoop
                    lDRow("Mandatory") = False
                    lDTable.Rows.Add(lDRow)
                Next


                lDSetFinal.Tables.Add(lDTable)

                Return lDSetFinal

            Else
                ' Every slot's three columns must exist in this row, e.g. "String1Label",
                ' "String1Active" and "String1Mandatory"; a missing column throws an
                ' ArgumentException.
                lDExistingRow = lDSet.Tables(0).Rows(0)

                For lintColumnLoop = 1 To 22
                    lDRow = lDTable.NewRow

                    ' Values are copied as they come, so a DBNull in the source stays DBNull in
                    ' the result row.
                    lDRow("Label") = lDExistingRow("String" & lintColumnLoop & "Label")
                    lDRow("Active") = lDExistingRow("String" & lintColumnLoop & "Active")
                    lDRow("DataType") = "Text"
                    lDRow("ColumnName") = "String" & lintColumnLoop
                    lDRow("Mandatory") = lDExistingRow("String" & lintColumnLoop & "Mandatory")
                    lDTable.Rows.Add(lDRow)
                Next

                'Loop for Numeric datatype Columns
                For lintColumnLoop = 1 To 8
                    lDRow = lDTable.NewRow

                    lDRow("Label") = lDExistingRow("Float" & lintColumnLoop & "Label")
                    lDRow("Active") = lDExistingRow("Float" & lintColumnLoop & "Active")
                    lDRow("DataType") = "Numeric"
                    lDRow("ColumnName") = "Float" & lintColumnLoop
                    lDRow("Mandatory") = lDExistingRow("Float" & lintColumnLoop & "Mandatory")
                    lDTable.Rows.Add(lDRow)
                Next
                'Loop for Date datatype Columns
                For lintColumnLoop = 1 To 6
                    lDRow = lDTable.NewRow

                    lDRow("Label") = lDExistingRow("DateTime" & lintColumnLoop & "Label")
                    lDRow("Active") = lDExistingRow("DateTime" & lintColumnLoop & "Active")
                    lDRow("DataType") = "Date"
                    lDRow("ColumnName") = "DateTime" & lintColumnLoop
                    lDRow("Mandatory") = lDExistingRow("DateTime" & lintColumnLoop & "Mandatory")
                    lDTable.Rows.Add(lDRow)
                Next
                'Loop for Boolean datatype Columns
                For lintColumnLoop = 1 To 4
                    lDRow = lDTable.NewRow

                    lDRow("Label") = lDExistingRow("Bool" & lintColumnLoop & "Label")
                    lDRow("Active") = lDExistingRow("Bool" & lintColumnLoop & "Active")
                    lDRow("DataType") = "Checkbox"
                    lDRow("ColumnName") = "Bool" & lintColumnLoop
                    lDRow("Mandatory") = lDExistingRow("Bool" & lintColumnLoop & "Mandatory")
                    lDTable.Rows.Add(lDRow)
                Next

                ' Both branches return a new DataSet holding only the UserFieldInfo table.
                lDSetFinal.Tables.Add(lDTable)
                Return lDSetFinal
            End If
        End Function
        ''' <summary>
        ''' The inverse of GetUserFields: folds the one-row-per-field table back into a single wide
        ''' row with &lt;ColumnName&gt;Label, Active and Mandatory columns and sends it as XML. A
        ''' repeated ColumnName makes Columns.Add throw DuplicateNameException before anything is
        ''' sent.
        ''' </summary>
        Public Overridable Sub UpdateUserFields(ByVal objDataSet As DataSet)
            Dim DBObject As Database
            Dim i_Dataset As New DataSet
            Dim i_DataRow As DataRow
            Dim i_DTable As New DataTable("UserFieldInfo")
            ' The columns are added without a type, so they default to String and every value is
            ' sent as text.
            For Each dRow As DataRow In objDataSet.Tables(0).Rows
                i_DTable.Columns.Add(dRow("ColumnName").ToString & "Label")
                i_DTable.Columns.Add(dRow("ColumnName").ToString & "Active")
                i_DTable.Columns.Add(dRow("ColumnName").ToString & "Mandatory")
            Next
            ' One pass creates all columns, the next fills the single row, because a row created
            ' before its columns existed would not have them.
            i_DataRow = i_DTable.NewRow
            For Each dRow As DataRow In objDataSet.Tables(0).Rows
                i_DataRow(dRow("ColumnName").ToString & "Label") = dRow("Label")
                i_DataRow(dRow("ColumnName").ToString & "Active") = dRow("Active")
                i_DataRow(dRow("ColumnName").ToString & "Mandatory") = dRow("Mandatory")
            Next
            i_DTable.Rows.Add(i_DataRow)
            i_Dataset.Tables.Add(i_DTable)
            ' Sends only the fields present in the input table, so a caller that passes fewer than
            ' 40 rows sends fewer columns.
            DBObject = New Database("p_obj_userfield_update", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            DBObject.Add("@XML", i_Dataset.GetXml)
            DBObject.Execute(Database.ResultType.Scalar, , True)

        End Sub
        Public Overridable Function GetUserFieldBatchData() As DataSet
            Dim lintColumnLoop As Integer = 1
            Dim lDBObject As Database
            Dim lDSet As New DataSet
            Dim lDSetFinal As New DataSet
            Dim lDRow, lDExistingRow As DataRow
            Dim lDTable As DataTable

            lDBObject = New Database("[p_obj_userfield_data_get_batchupdate]", ConnectString, True)
            lDBObject.Add("@UserName", UserName)
            lDBObject.Add("@SystemObjectName", TableAlias1)
            ' The fixed 0 is what separates this from GetUserFieldData, which passes a real entity
            ' ID to a different procedure.
            lDBObject.Add("@ID", 0)
            lDSet = lDBObject.Execute(Database.ResultType.DataSet, , True)

            lDTable = New DataTable("UserFieldData")
            lDTable.Columns.Add("Label", GetType(String))
            lDTable.Columns.Add("Value", GetType(String))
            lDTable.Columns.Add("ColumnName", GetType(String))
            lDTable.Columns.Add("DataType", GetType(Integer))
            lDTable.Columns.Add("Mandatory", GetType(Boolean))
            ' No UserField exists
            If lDSet.Tables(0).Rows.Count = 0 Then
                ' Returns the empty UserFieldData table so callers can still bind to its columns.
                lDSetFinal.Tables.Add(lDTable)
                Return lDSetFinal

            Else
                ' The source row holds both the settings columns (Label, Active, Mandatory) and
                ' the value column named by the slot itself, e.g. "String1".
                lDExistingRow = lDSet.Tables(0).Rows(0)

                For lintColumnLoop = 1 To 22
                    ' IsNullOrFalse skips slots whose Active flag is DBNull or false, so only
                    ' switched-on fields appear.
                    If Not IsNullOrFalse(lDExistingRow("String" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow
                        lDRow("Label") = lDExistingRow("String" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("String" & lintColumnLoop)
                        lDRow("ColumnName") = "String" & lintColumnLoop
                        ' The type is stored as the integer value of Helpers.DataTypeEnum,
                        ' matching the Integer column declared for DataType.
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.String, Integer)
                        lDRow("Mandatory") = lDExistingRow("String" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Numeric datatype Columns
                For lintColumnLoop = 1 To 8
                    If Not IsNullOrFalse(lDExistingRow("Float" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("Float" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("Float" & lintColumnLoop)
                        lDRow("ColumnName") = "Float" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Numeric, Integer)
                        lDRow("Mandatory") = lDExistingRow("Float" & lintColumnLoop & "Mandatory")

                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Date datatype Columns
                For lintColumnLoop = 1 To 6
                    If Not IsNullOrFalse(lDExistingRow("DateTime" & lintColumnLoop & "Active")) Then

                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("DateTime" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("DateTime" & lintColumnLoop)
                        lDRow("ColumnName") = "DateTime" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Date, Integer)
                        lDRow("Mandatory") = lDExistingRow("DateTime" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Boolean datatype Columns
                For lintColumnLoop = 1 To 4
                    If Not IsNullOrFalse(lDExistingRow("Bool" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("Bool" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("Bool" & lintColumnLoop)
                        lDRow("ColumnName") = "Bool" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Boolean, Integer)
                        lDRow("Mandatory") = lDExistingRow("Bool" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                lDSetFinal.Tables.Add(lDTable)
                Return lDSetFinal
            End If
        End Function
        ''' <summary>
        ''' Same shaping as GetUserFieldBatchData but for one entity: the procedure is asked for
        ''' that ID's stored values, and only active fields are returned, each with its value
        ''' converted into the String Value column.
        ''' </summary>
        Public Overridable Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
            Dim lintColumnLoop As Integer = 1
            Dim lDBObject As Database
            Dim lDSet As New DataSet
            Dim lDSetFinal As New DataSet
            Dim lDRow, lDExistingRow As DataRow
            Dim lDTable As DataTable


            ' Uses the per-entity procedure; the batch variant uses a different one with ID 0.
            lDBObject = New Database("p_obj_userfield_data_get", ConnectString, True)
            lDBObject.Add("@UserName", UserName)
            lDBObject.Add("@SystemObjectName", TableAlias1)
            lDBObject.Add("@ID", pIntID)

            lDSet = lDBObject.Execute(Database.ResultType.DataSet, , True)

            lDTable = New DataTable("UserFieldData")
            lDTable.Columns.Add("Label", GetType(String))
            lDTable.Columns.Add("Value", GetType(String))
            lDTable.Columns.Add("ColumnName", GetType(String))
            lDTable.Columns.Add("DataType", GetType(Integer))
            lDTable.Columns.Add("Mandatory", GetType(Boolean))
            ' No UserField exists
            If lDSet.Tables(0).Rows.Count = 0 Then
                ' An entity with no row yields an empty table rather than a grid of blank fields.
                lDSetFinal.Tables.Add(lDTable)
                Return lDSetFinal

            Else
                ' Only the first row is read, even if the procedure returns more.
                lDExistingRow = lDSet.Tables(0).Rows(0)

                For lintColumnLoop = 1 To 22
                    ' Inactive or unset slots are left out entirely, so the result can have
                    ' anywhere from 0 to 40 rows.
                    If Not IsNullOrFalse(lDExistingRow("String" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow
                        lDRow("Label") = lDExistingRow("String" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("String" & lintColumnLoop)
                        lDRow("ColumnName") = "String" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.String, Integer)
                        lDRow("Mandatory") = lDExistingRow("String" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Numeric datatype Columns
                For lintColumnLoop = 1 To 8
                    If Not IsNullOrFalse(lDExistingRow("Float" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("Float" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("Float" & lintColumnLoop)
                        lDRow("ColumnName") = "Float" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Numeric, Integer)
                        lDRow("Mandatory") = lDExistingRow("Float" & lintColumnLoop & "Mandatory")

                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Date datatype Columns
                For lintColumnLoop = 1 To 6
                    If Not IsNullOrFalse(lDExistingRow("DateTime" & lintColumnLoop & "Active")) Then

                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("DateTime" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("DateTime" & lintColumnLoop)
                        lDRow("ColumnName") = "DateTime" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Date, Integer)
                        lDRow("Mandatory") = lDExistingRow("DateTime" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                'Loop for Boolean datatype Columns
                For lintColumnLoop = 1 To 4
                    If Not IsNullOrFalse(lDExistingRow("Bool" & lintColumnLoop & "Active")) Then
                        lDRow = lDTable.NewRow

                        lDRow("Label") = lDExistingRow("Bool" & lintColumnLoop & "Label")
                        lDRow("Value") = lDExistingRow("Bool" & lintColumnLoop)
                        lDRow("ColumnName") = "Bool" & lintColumnLoop
                        lDRow("DataType") = CType(Helpers.DataTypeEnum.Boolean, Integer)
                        lDRow("Mandatory") = lDExistingRow("Bool" & lintColumnLoop & "Mandatory")
                        lDTable.Rows.Add(lDRow)
                    End If
                Next

                lDSetFinal.Tables.Add(lDTable)

                Return lDSetFinal
            End If
        End Function


        ''' <summary>
        ''' Returns True for DBNull or any value CBool reads as false, such as 0 or "False"; a value
        ''' CBool cannot convert throws InvalidCastException.
        ''' </summary>
        Private Function IsNullOrFalse(ByVal pVal As Object) As Boolean
            If (IsDBNull(pVal)) Then
                Return True
            ElseIf CBool(pVal) = False Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Builds one wide row with all 40 slot columns from a table of ColumnName/Value pairs and
        ''' sends it as XML for one entity. Slots absent from the input are set to DBNull, so they
        ''' are omitted from the XML GetXml builds.
        ''' </summary>
        Public Overridable Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
            Dim intColumnLoop As Integer = 0
            ' The arrays are indexed by slot number from 1, so index 0 is never used; sizes 23, 9,
            ' 7 and 5 in VB are upper bounds, giving 24, 10, 8 and 6 elements.
            Dim dStringValue As Object() = New Object(23) {}
            Dim dFloatValue() As Object = New Object(9) {}
            Dim dDateTimeValue() As Object = New Object(7) {}
            Dim dBoolValue() As Object = New Object(5) {}
            Dim DBObject As Database
            Dim lDRow, dDatRow As DataRow
            Dim lDSet As New DataSet
            Dim lDTable As DataTable

            ' Initializing Datatable 
            lDTable = New DataTable("UserFieldData")

            ' Adding String Columns 
            For intColumnLoop = 1 To 22
                ' Column types drive conversion on assignment: Float values must convert to Double
                ' and Bool values to Boolean, or the row assignment throws, while DateTime columns
                ' are typed String to hold formatted text.
                lDTable.Columns.Add("String" & intColumnLoop.ToString, GetType(String))
            Next

            ' Adding Float Columns 
            For intColumnLoop = 1 To 8
                ' A non-numeric Value for a Float slot fails when it is copied into this Double
                ' column.
                lDTable.Columns.Add("Float" & intColumnLoop.ToString, GetType(Double))
            Next

            ' Adding DateTime Columns 
            For intColumnLoop = 1 To 6
                ' The DateTime slots hold the formatted text made below rather than DateTime
                ' values.
                lDTable.Columns.Add("DateTime" & intColumnLoop.ToString, GetType(String))
            Next

            ' Adding Boolean Columns 
            For intColumnLoop = 1 To 4
                lDTable.Columns.Add("Bool" & intColumnLoop.ToString, GetType(Boolean))
            Next

            ' String Values 
            For intColumnLoop = 1 To 22
                ' Each slot starts as DBNull and takes the first input row whose ColumnName
                ' matches; later rows with the same name are ignored.
                dStringValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    ' The comparison is against the slot name built from the loop number, e.g.
                    ' "String7", and is case-sensitive under the default Option Compare Binary.
                    If lDRow("ColumnName") = "String" & intColumnLoop Then
                        dStringValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dStringValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            ' Float Values 
            For intColumnLoop = 1 To 8
                dFloatValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "Float" & intColumnLoop Then
                        dFloatValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dFloatValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            ' DateTime Values 
            For intColumnLoop = 1 To 6
                dDateTimeValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "DateTime" & intColumnLoop Then
                        If IsDBNull(lDRow("Value")) Then
                            dDateTimeValue(intColumnLoop) = DBNull.Value
                        Else
                            ' Dates are sent as "yyyy-MM-dd HH:mm" text, so seconds are dropped; a
                            ' Value that Convert.ToDateTime cannot read throws here.
                            dDateTimeValue(intColumnLoop) = Format(Convert.ToDateTime(lDRow("Value")), "yyyy-MM-dd HH:mm")
                        End If
                        Exit For
                    Else
                        dDateTimeValue(intColumnLoop) = DBNull.Value

                    End If
                Next
            Next

            'Boolean Values
            For intColumnLoop = 1 To 4
                dBoolValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "Bool" & intColumnLoop Then
                        dBoolValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dBoolValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            'Adding UserField Data Values 
            dDatRow = lDTable.NewRow

            ' Adding String Values 
            For intColumnLoop = 1 To 22
                ' Copies every slot, so unset ones go in as DBNull and each of the 40 columns gets
                ' an entry.
                dDatRow("String" & intColumnLoop) = dStringValue(intColumnLoop)
            Next

            ' Adding Float Values 
            For intColumnLoop = 1 To 8
                dDatRow("Float" & intColumnLoop) = dFloatValue(intColumnLoop)
            Next

            ' Adding Date Values 
            For intColumnLoop = 1 To 6
                dDatRow("DateTime" & intColumnLoop) = dDateTimeValue(intColumnLoop)
            Next

            ' Adding Boolean Values 
            For intColumnLoop = 1 To 4
                dDatRow("Bool" & intColumnLoop) = dBoolValue(intColumnLoop)
            Next


            ' The single row is the only content of the table, so the XML carries one record for
            ' this entity.
            lDTable.Rows.Add(dDatRow)
            lDSet.Tables.Add(lDTable)

            ' The entity is identified by @ID and the object by TableAlias1, so the same procedure
            ' serves every subclass.
            DBObject = New Database("p_obj_userfield_data_update", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            DBObject.Add("@ID", tintEntityID)
            DBObject.Add("@XML", lDSet.GetXml)
            ' The DataSet result of this call is discarded.
            DBObject.Execute(Database.ResultType.DataSet, , True)
        End Sub
        ''' <summary>
        ''' Builds the same 40-slot value row as UpdateUserFieldData, then sends it with a second
        ''' DataSet listing the rows to update. One set of values is applied to all the batch rows
        ''' given in tdtUserField instead of to a single ID.
        ''' </summary>
        Public Overridable Sub BatchUpdateUserFieldData(ByVal tdtUserField As DataSet, ByVal objDataSet As DataSet)
            Dim intColumnLoop As Integer = 0
            Dim dStringValue As Object() = New Object(23) {}
            Dim dFloatValue() As Object = New Object(9) {}
            Dim dDateTimeValue() As Object = New Object(7) {}
            Dim dBoolValue() As Object = New Object(5) {}
            Dim DBObject As Database
            Dim lDRow, dDatRow As DataRow
            Dim lDSet As New DataSet
            Dim lDTable As DataTable

            ' Initializing Datatable 
            lDTable = New DataTable("UserFieldData")

            ' Adding String Columns 
            For intColumnLoop = 1 To 22
                ' Columns are declared exactly as in UpdateUserFieldData, so both procedures
                ' receive the same XML layout.
                lDTable.Columns.Add("String" & intColumnLoop.ToString, GetType(String))
            Next

            ' Adding Float Columns 
            For intColumnLoop = 1 To 8
                lDTable.Columns.Add("Float" & intColumnLoop.ToString, GetType(Double))
            Next

            ' Adding DateTime Columns 
            For intColumnLoop = 1 To 6
                lDTable.Columns.Add("DateTime" & intColumnLoop.ToString, GetType(String))
            Next

            ' Adding Boolean Columns 
            For intColumnLoop = 1 To 4
                lDTable.Columns.Add("Bool" & intColumnLoop.ToString, GetType(Boolean))
            Next

            ' String Values 
            For intColumnLoop = 1 To 22
                dStringValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "String" & intColumnLoop Then
                        dStringValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dStringValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            ' Float Values 
            For intColumnLoop = 1 To 8
                dFloatValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "Float" & intColumnLoop Then
                        dFloatValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dFloatValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            ' DateTime Values 
            For intColumnLoop = 1 To 6
                dDateTimeValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "DateTime" & intColumnLoop Then
                        If IsDBNull(lDRow("Value")) Then
                            dDateTimeValue(intColumnLoop) = DBNull.Value
                        Else
                            ' Same date rule as the single-entity path: minute precision, and a
                            ' Value that cannot be converted throws.
                            dDateTimeValue(intColumnLoop) = Format(Convert.ToDateTime(lDRow("Value")), "yyyy-MM-dd HH:mm")
                        End If
                        Exit For
                    Else
                        dDateTimeValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            'Boolean Values
            For intColumnLoop = 1 To 4
                dBoolValue(intColumnLoop) = DBNull.Value
                For Each lDRow In objDataSet.Tables(0).Rows
                    If lDRow("ColumnName") = "Bool" & intColumnLoop Then
                        dBoolValue(intColumnLoop) = lDRow("Value")
                        Exit For
                    Else
                        dBoolValue(intColumnLoop) = DBNull.Value
                    End If
                Next
            Next

            'Adding UserField Data Values 
            dDatRow = lDTable.NewRow

            ' Adding String Values 
            For intColumnLoop = 1 To 22
                dDatRow("String" & intColumnLoop) = dStringValue(intColumnLoop)
            Next

            ' Adding Float Values 
            For intColumnLoop = 1 To 8
                dDatRow("Float" & intColumnLoop) = dFloatValue(intColumnLoop)
            Next

            ' Adding Date Values 
            For intColumnLoop = 1 To 6
                dDatRow("DateTime" & intColumnLoop) = dDateTimeValue(intColumnLoop)
            Next

            ' Adding Boolean Values 
            For intColumnLoop = 1 To 4
                dDatRow("Bool" & intColumnLoop) = dBoolValue(intColumnLoop)
            Next


            lDTable.Rows.Add(dDatRow)
            lDSet.Tables.Add(lDTable)


            ' This procedure differs from the single-entity one and takes the target rows as XML
            ' instead of an @ID.
            DBObject = New Database("p_obj_userfield_batch_data_update", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            ' tdtUserField is serialized whole, so every table it holds is sent, not only the
            ' first.
            DBObject.Add("@BatchUpdateRows", tdtUserField.GetXml)
            DBObject.Add("@XML", lDSet.GetXml)
            ' As in the single-entity path, the returned DataSet is not used.
            DBObject.Execute(Database.ResultType.DataSet, , True)
        End Sub

#Region "UserRestrictionData"
        Public Overridable Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet
            Dim DBObject As Database
            Dim lDSet As New DataSet

            DBObject = New Database("p_obj_userrestriction_data_get", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            DBObject.Add("@ID", PIntID)
            ' 0, the default, means no facility filter is passed.
            If FacilityID > 0 Then DBObject.Add("@FacilityID", FacilityID)
            lDSet = DBObject.Execute(Database.ResultType.DataSet, , True)

            ' Renamed by position, so the procedure must return the restricted entries first and
            ' the users second.
            lDSet.Tables(0).TableName = "Restricted"
            lDSet.Tables(1).TableName = "Users"
            Return lDSet
        End Function

        ''' <summary>
        ''' Sends the whole DataSet as XML for the given entity; unlike the save methods, metadata
        ''' tables are not stripped.
        ''' </summary>
        Public Overridable Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
            Dim DBObject As Database
            DBObject = New Database("p_obj_userrestriction_data_update", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            DBObject.Add("@ID", tintEntityID)
            ' Every table in objDataSet, including the "Restricted" and "Users" pair
            ' GetUserRestrictionData names, goes into this one XML string.
            DBObject.Add("@XML", objDataSet.GetXml)
            DBObject.Execute(Database.ResultType.Scalar, , True)
        End Sub

        ''' <summary>
        ''' Deletes by entity ID and object name alone; no table content is sent.
        ''' </summary>
        Public Overridable Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
            Dim DBObject As Database
            DBObject = New Database("p_obj_userrestriction_data_delete", ConnectString, True)
            DBObject.Add("@UserName", UserName)
            DBObject.Add("@SystemObjectName", TableAlias1)
            DBObject.Add("@ID", tintEntityID)
            DBObject.Execute(Database.ResultType.Scalar, , True)
        End Sub

#End Region

    End Class
End Namespace
