Imports System.IO
Imports VelveTra.Base
Imports VelveTra.Item
Imports VelveTra.Support
Imports Xunit

' BASE-01, BASE-02 and BASE-06 to BASE-14: the database calls and the base class's jobs.
Public Class BaseTests
    Inherits StandInTest

    ''' <summary>
    ''' Builds the record set the Grade tests insert: one Grade row with the given name and a
    ''' density of 7.85, plus a Grade_Meta table whose Caption is "Grade".
    ''' </summary>
    Private Shared Function GradeData(ByVal name As String) As DataSet
        Return Data(T("Grade", "Name,Density", name, 7.85), T("Grade_Meta", "Caption", "Grade"))
    End Function

    ''' <summary>
    ''' Runs once with compression off and once with it on; the assertion on
    ''' Database.UseWebServiceCompression shows that the StandIn setting reaches the database layer
    ''' either way.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BASE06_07_RecordsAreInsertedReadUpdatedSearchedAndDeleted(ByVal compressed As Boolean)
        StandIn.UseCompression = compressed
        Dim grade As New Grade(User, Url)
        ' The two inserts return 1 and then 2, so each object's store numbers its records from 1
        ' in insert order.
        Dim first As Integer = grade.Insert(GradeData("S275"))
        Dim second As Integer = grade.Insert(GradeData("S355"))
        Assert.Equal(New Integer() {1, 2}, {first, second})
        Assert.Equal(compressed, Database.UseWebServiceCompression.Value)

        ' The record read back is named GradeObject and holds only the Grade table; the Grade_Meta
        ' table sent with the insert does not come back.
        Dim record As DataSet = grade.GetByID(second)
        Assert.Equal("GradeObject", record.DataSetName)
        Assert.Equal(1, record.Tables.Count)
        Assert.Equal("S355", record.Tables("Grade").Rows(0)("Name"))

        ' The name is edited inside the set that GetByID returned, and Update writes that same set
        ' back.
        record.Tables(0).Rows(0)("Name") = "S355JR"
        grade.Update(record)
        ' Search takes its criteria by position, and DBNull leaves the first two unfiltered. The
        ' pattern "s355*" is lower case with a trailing wildcard, yet it matches "S355JR".
        ' Single() then proves that S275 is not matched.
        Dim found As DataSet = grade.Search(New Object() {DBNull.Value, DBNull.Value, "s355*"})
        Assert.Equal("Grade", found.Tables(0).TableName)
        Assert.Equal("S355JR", found.Tables(0).Rows.Cast(Of DataRow)().Single()("Name"))

        ' The CType to Object picks the Delete overload that takes the whole record. The next line
        ' deletes by integer ID, and both together must leave the grade store empty.
        grade.Delete(CType(record, Object))
        grade.Delete(first)
        Assert.Empty(StandIn.Store.Records("grade"))
    End Sub

    <Fact>
    Public Sub BASE06_RefusesWhatTheObjectDoesNotName()
        ' SystemTools does not name insert, so Insert throws this exact message; the empty
        ' Store.Calls shows the refusal comes before any database call.
        Dim tools As New VelveTra.SystemSettings.SystemTools(User, Url)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() tools.Insert(GradeData("S275")))
        Assert.Equal("This object does not support insert functionality", ex.Message)
        Assert.Empty(StandIn.Store.Calls)
    End Sub

    <Fact>
    Public Sub BASE08_ImportStoresNewRecordsAndLogsDuplicates()
        ' The first insert takes ID 1. The import file then repeats it (GradeID 1, S275) and adds
        ' S460 without an ID, so one duplicate is expected.
        Dim grade As New Grade(User, Url)
        grade.Insert(GradeData("S275"))
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Grades><Grade><GradeID>1</GradeID><Name>S275</Name></Grade><Grade><Name>S460</Name></Grade></Grades>")
        Dim duplicates As New List(Of Integer)
        AddHandler grade.ImportXMLEventDuplicateNotification, Sub(n) duplicates.Add(n)

        ' The duplicates log sits at a fixed path under LocalApplicationData. It is removed first,
        ' so the Contains check further down sees only what this import wrote.
        Dim log As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3", "DataportLog", "Import_Grade_Duplicates.xml")
        If IO.File.Exists(log) Then IO.File.Delete(log)

        ' Opening the import file with FileShare.None straight after Import succeeds only if
        ' Import has released its handle on the file.
        Assert.True(grade.Import(file))
        Using IO.File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using

        ' The event reports only the duplicate's ID 1. The import procedure is still called once
        ' for each of the two Grade elements, and S460 is stored as record 2.
        Assert.Equal(New Integer() {1}, duplicates.ToArray())
        Assert.Equal(2, CallsTo("p_obj_grade_import").Count)
        Assert.Equal("S460", StandIn.Store.Records("grade")(2).Tables(0).Rows(0)("Name"))
        Assert.Contains("<Name>S275</Name>", IO.File.ReadAllText(log))
        ' Once the import procedure answers with Status 1 and a message, Import returns False for
        ' the same file.
        Given("p_obj_grade_import", T("R", "Status,Message", 1, "Unknown grade"))
        Assert.False(grade.Import(file))
    End Sub

    <Fact>
    Public Sub BASE09_ExportGivesOneOrAllRecords()
        Dim grade As New Grade(User, Url)
        grade.Insert(GradeData("S275"))
        grade.Insert(GradeData("S355"))
        ' Export with no argument holds every record; Export("2") takes the ID as a string and
        ' holds only S355.
        Dim all As String = grade.Export()
        Assert.Contains("S275", all)
        Assert.Contains("S355", all)
        Dim one As String = grade.Export("2")
        Assert.DoesNotContain("S275", one)
        Assert.Contains("<Name>S355</Name>", one)
    End Sub

    <Fact>
    Public Sub BASE10_PermissionIsRefusedWhenTheProcedureRaises()
        ' The permissions procedure raises an error row only for Grade/Delete. A Read check
        ' therefore passes and a Delete check fails, and the action reaches the call by its name,
        ' "Delete".
        Given("p_sup_get_user_object_permissions", T("Error", "object,action,Message", "Grade", "Delete", "No delete rights"))
        Dim grade As New Grade(User, Url)
        Assert.True(grade.VerifyUserPermissions1(BaseBusinessObject.enuSystemAction.Read))
        Assert.False(grade.VerifyUserPermissions1(BaseBusinessObject.enuSystemAction.Delete))
        Assert.Equal("Delete", LastCall("p_sup_get_user_object_permissions")("action"))
    End Sub

    <Fact>
    Public Sub BASE11_WhereUsedListsTheRecordsThatUseAnID()
        ' Two where-used rows are given, for IDs 4 and 5. Asking for ID 4 returns a set named
        ' "Tables" with only Hall A.
        Given("p_obj_systemobject_getwhereused", T("Contract", "fieldname,ID,Name", "GradeID", 4, "Hall A", "GradeID", 5, "Hall B"))
        Dim used As DataSet = New Grade(User, Url).GetWhereUsed("GradeID", 4)
        Assert.Equal("Tables", used.DataSetName)
        Assert.Equal("Hall A", used.Tables(0).Rows.Cast(Of DataRow)().Single()("Name"))
    End Sub

    <Fact>
    Public Sub BASE12_UserFieldDefinitionsAndValues()
        Dim grade As New Grade(User, Url)
        ' Only String2 and Float1 are described, yet GetUserFields lists 40 rows, so the result
        ' covers every user-field column, not just the described ones.
        Given("p_obj_userfield_get", UserFieldRow(False, "String2", "Float1"))
        Dim fields As DataSet = grade.GetUserFields()
        Assert.Equal(40, fields.Tables(0).Rows.Count)
        Dim float1 As DataRow = fields.Tables(0).Select("ColumnName = 'Float1'")(0)
        ' Float1's row carries its label, the data type "Numeric", and Active and Mandatory both
        ' True.
        Assert.Equal({"Float1 label", "Numeric", "True", "True"}, {float1("Label"), float1("DataType"), float1("Active").ToString(), float1("Mandatory").ToString()})
        ' UpdateUserFields sends the definitions as XML, with each label in an element named after
        ' the column plus "Label".
        grade.UpdateUserFields(fields)
        Assert.Contains("<String2Label>String2 label</String2Label>", LastCall("p_obj_userfield_update")("XML"))

        Given("p_obj_userfield_data_get", UserFieldRow(True, "String2", "Float1"))
        ' GetUserFieldData returns one row per described field, in the order String2 then Float1,
        ' with the stored value in Value.
        Dim values As DataSet = grade.GetUserFieldData(9)
        Assert.Equal({"String2", "Float1"}, values.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ColumnName").ToString()).ToArray())
        Assert.Equal("v-String2", values.Tables(0).Rows(0)("Value"))
        values.Tables(0).Rows(1)("Value") = "12.5"
        ' The update sends ID 9 and the object name Grade, with each field's value as an element
        ' named after it, so the edited 12.5 arrives as <Float1>12.5</Float1>.
        grade.UpdateUserFieldData(9, values)
        Dim saved = LastCall("p_obj_userfield_data_update")
        Assert.Equal({"9", "Grade"}, {saved("ID"), saved("SystemObjectName")})
        Assert.Contains("<String2>v-String2</String2>", saved("XML"))
        Assert.Contains("<Float1>12.5</Float1>", saved("XML"))

        Given("p_obj_userfield_data_get_batchupdate", UserFieldRow(True, "String2", "Float1"))
        ' The batch read asks for ID "0" and returns the two described fields.
        Dim batch As DataSet = grade.GetUserFieldBatchData()
        Assert.Equal(2, batch.Tables(0).Rows.Count)
        Assert.Equal("0", LastCall("p_obj_userfield_data_get_batchupdate")("ID"))
        ' The batch update sends the target rows (GradeID 3 and 4) as BatchUpdateRows XML,
        ' separately from the field values in XML.
        grade.BatchUpdateUserFieldData(Data(T("Rows", "GradeID", 3, 4)), batch)
        Dim batchCall = LastCall("p_obj_userfield_batch_data_update")
        Assert.Contains("<GradeID>4</GradeID>", batchCall("BatchUpdateRows"))
        Assert.Contains("<Float1>", batchCall("XML"))
    End Sub

    <Fact>
    Public Sub BASE13_UserRestrictions()
        ' The procedure returns two tables, R and U; GetUserRestrictionData renames them
        ' Restricted and Users and passes its second argument as FacilityID.
        Given("p_obj_userrestriction_data_get", T("R", "ID,UserName", 6, "admin"), T("U", "Login", "fred"))
        Dim grade As New Grade(User, Url)
        Dim restriction As DataSet = grade.GetUserRestrictionData(6, 2)
        Assert.Equal({"Restricted", "Users"}, restriction.Tables.Cast(Of DataTable)().Select(Function(t) t.TableName).ToArray())
        Assert.Equal("2", LastCall("p_obj_userrestriction_data_get")("FacilityID"))
        ' The update sends the whole set as XML, users included. The delete sends only the ID.
        grade.UpdateUserRestrictionData(6, restriction)
        Assert.Contains("<Login>fred</Login>", LastCall("p_obj_userrestriction_data_update")("XML"))
        grade.DeleteUserRestrictionData(6)
        Assert.Equal("6", LastCall("p_obj_userrestriction_data_delete")("ID"))
    End Sub

    ''' <summary>Additions is MustInherit: a calling program subclasses it.</summary>
    Private Class Addition
        Inherits Additions
        ''' <summary>
        ''' Passes user and URL straight to Additions; the subclass adds nothing else.
        ''' </summary>
        Public Sub New(ByVal user As String, ByVal url As String)
            MyBase.New(user, url)
        End Sub
    End Class

    <Fact>
    Public Sub BASE14_AdditionRecords()
        Dim addition As New Addition(User, Url)
        ' A full round trip on additions: insert, read back by the returned ID, and delete, after
        ' which the addition store is empty.
        Dim id As Integer = addition.Insert(Data(T("Addition", "Description,Value", "Galvanising", 120.0)))
        Assert.Equal("Galvanising", addition.GetByID(id).Tables("Addition").Rows(0)("Description"))
        addition.Delete(id)
        Assert.Empty(StandIn.Store.Records("addition"))
    End Sub

End Class
