' Stores and loads CAD interface records through named stored procedures, keeping their custom
' fields as a separate XML payload beside the record's own XML. The constructor sets the table
' aliases and procedure names that Insert, Update and the inherited GetByID use. On save, the
' CustomFields table is split off the caller's DataSet and sent as its own XML parameter, together
' with the Script value from the first row. On load, that XML is parsed back into a third table
' named CustomFields, or an empty table with the expected columns is added in its place.
' GetUserFieldData separately turns one row of user-field settings into a list of field
' descriptors for a given system object. Option Strict Off lets Update work on a late-bound Object
' and lets the Active and Mandatory values convert implicitly.
Option Strict Off
Imports System
Imports System.IO
Imports VelveTra.Helpers
Imports VelveTra.Support
Imports VelveTra.Base

Namespace CadInterfaces
    Public Class CadInterface
        Inherits BaseBusinessObject

#Region " Constructors "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            ' TableAlias3 has the same name as the custom fields table that Insert and Update
            ' split off and that GetByID rebuilds.
            Me.TableAlias1 = "CADInterface"
            Me.TableAlias2 = "CADInterface_Meta"
            Me.TableAlias3 = "CustomFields"
            Me.TableAliasSearch = "CADInterface"

            ' Insert and Update exit without touching the database when their procedure name is
            ' empty, so these names must be set before either is called.
            Me.StoredProcInsert = "p_obj_CadInterface_insert"
            Me.StoredProcUpdate = "p_obj_CadInterface_update"
            Me.StoredProcDelete = "p_obj_CadInterface_delete"
            Me.StoredProcSearch = "p_obj_CadInterface_search"
            Me.StoredProcGetByID = "p_obj_CadInterface_getbyid"
            Me.StoredProcDeleteByID = "p_obj_cadinterface_deletebyid"
            Me.StoredProcExport = "p_obj_cadinterface_export"
            Me.StoredProcImport = "p_obj_cadinterface_import"
        End Sub
#End Region

#Region " Public Functions "
        ''' <summary>
        ''' Returns the new record ID from the procedure's scalar result, or 0 when no insert
        ''' procedure is set. The caller's DataSet must contain a CustomFields table and a first
        ''' table whose first row has a Script column.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            Dim lobjDataSet As New DataSet
            Dim lintRecordID As Integer
            Dim lobjDatabase As Database

            'If no insert stored procedure exists then return
            If Me.StoredProcInsert = "" Then
                Exit Function
            End If

            'Need to separate out custom fields table into a standalone dataset
            lobjDataSet.Tables.Add(tobjDataSet.Tables("CustomFields").Copy)
            ' Removing the table keeps custom fields out of the @XML payload, so they travel only
            ' in @CustomFields. The caller's DataSet keeps this change, so calling Insert again on
            ' the same DataSet fails at the table lookup above.
            tobjDataSet.Tables.Remove("CustomFields")

            lobjDatabase = New Database(Me.StoredProcInsert, Me.ConnectString, True)
            lobjDatabase.Add("@UserName", Me.UserName)
            lobjDatabase.Add("@XML", tobjDataSet.GetXml())
            ' Tables(0) is read after the removal, so if CustomFields had been the first table,
            ' the Script value comes from the table that followed it.
            lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
            lobjDatabase.Add("@CustomFields", lobjDataSet.GetXml)
            lintRecordID = CType(lobjDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)


            Return lintRecordID
        End Function

        ''' <summary>
        ''' Does the same split as Insert, but the DataSet arrives as Object and is accessed
        ''' late-bound. The procedure's scalar result is discarded.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)
            Dim lobjDatabase As Database
            Dim lobjCustomFieldsDataSet As DataSet

            'If no update stored procedure exists then return
            If Me.StoredProcUpdate = "" Then
                Exit Sub
            End If

            lobjCustomFieldsDataSet = New DataSet

            'Need to separate out custom fields table into a standalone dataset
            lobjCustomFieldsDataSet.Tables.Add(CType(tobjDataSet.Tables("CustomFields"), DataTable).Copy)

            ' The removal happens after the copy, so custom fields are sent only as @CustomFields
            ' and not inside @XML. The caller's object keeps this change.
            CType(tobjDataSet, DataSet).Tables.Remove("CustomFields")

            lobjDatabase = New Database(Me.StoredProcUpdate, Me.ConnectString, True)
            lobjDatabase.Add("@UserName", Me.UserName)
            lobjDatabase.Add("@XML", tobjDataSet.GetXml())

            lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))

            'Add custom fields dataset
            lobjDatabase.Add("@CustomFields", lobjCustomFieldsDataSet.GetXml)
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Returns the base result with a third table named CustomFields. That table is parsed from
        ''' the record's CustomFields XML column when possible; otherwise it is empty, with the
        ''' ColumnName, ColumnMapping, DataType and SystemObjectID columns.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As System.Data.DataSet
            Dim lobjDataSet As DataSet
            Dim lobjCustomFieldsDataSet As New DataSet
            Dim lobjXmlDocument As New Xml.XmlDocument
            Dim lobjStringReader As StringReader
            Dim lblnCustomFieldsRows As Boolean

            lobjDataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

            ' Custom fields are parsed only when exactly one record came back and its CustomFields
            ' column is not null. Zero rows, several rows or a null value all fall through to the
            ' empty default table built below.
            If Not lobjDataSet.Tables("CADInterface").Rows.Count = 1 OrElse IsDBNull(lobjDataSet.Tables("CADInterface").Rows(0).Item("CustomFields")) Then
                'Check if custom field data stored in xml
                lblnCustomFieldsRows = False
            Else
                lblnCustomFieldsRows = True
            End If

            If lblnCustomFieldsRows Then
                ' With no resolver set, loading the stored XML resolves no external DTDs or
                ' entities.
                lobjXmlDocument.XmlResolver = Nothing
                lobjXmlDocument.LoadXml(lobjDataSet.Tables("CADInterface").Rows(0).Item("CustomFields").ToString)
                ' ReadXml infers its tables from the markup, so a table named CustomFields appears
                ' only if the stored XML has elements with that name.
                lobjStringReader = New StringReader(lobjXmlDocument.InnerXml)
                lobjCustomFieldsDataSet.ReadXml(lobjStringReader)

                'Reconstruct custom fields table with structure

                If Not lobjCustomFieldsDataSet.Tables("CustomFields") Is Nothing Then

                    ' The stored XML may lack SystemObjectID, so the column is added here to match
                    ' the empty default table built below.
                    If Not lobjCustomFieldsDataSet.Tables("CustomFields").Columns.Contains("SystemObjectID") Then
                        lobjCustomFieldsDataSet.Tables("CustomFields").Columns.Add("SystemObjectID", GetType(Integer))
                    End If

                    lobjDataSet.Tables.Add(lobjCustomFieldsDataSet.Tables("CustomFields").Copy)

                End If
            End If

            'Object might need to be initialised to return default values if custom fields were not yet saved

            If lobjDataSet.Tables.Count = 2 Then

                ' A count of two means no custom fields table was added above. The code expects
                ' the base result to hold exactly two tables, so the table created here lands at
                ' index 2.
                lobjDataSet.Tables.Add()

                lobjDataSet.Tables(2).Columns.Add("ColumnName", GetType(String))
                lobjDataSet.Tables(2).Columns.Add("ColumnMapping", GetType(String))
                lobjDataSet.Tables(2).Columns.Add("DataType", GetType(Byte))
                lobjDataSet.Tables(2).Columns.Add("SystemObjectID", GetType(Integer))

            End If

            ' A table added with Tables.Add() gets a default name, so renaming index 2 is what
            ' lets Insert and Update later find it as CustomFields.
            lobjDataSet.Tables(2).TableName = "CustomFields"
            Return lobjDataSet
        End Function

        ''' <summary>
        ''' Returns one UserFieldInfo table listing each active user field for the given system
        ''' object. Rows come in the order strings, floats, dates, booleans, with at most 40 of them
        ''' (22+8+6+4).
        ''' </summary>
        Public Overrides Function GetUserFieldData(ByVal SystemObjectID As Integer) As DataSet
            Dim lintUserFieldCount As Integer
            Dim lobjDatabase As Database
            Dim lobjDataSet As New DataSet
            Dim lobjReturnDataSet As New DataSet
            Dim lobjDataTable As DataTable
            Dim lobjNewRow As DataRow
            Dim lobjExistingRow As DataRow
            Dim lstrSystemObjectName As String = String.Empty

            ' Only four system objects map to a name. Any other ID leaves the name empty, and that
            ' empty name is still passed to the procedure.
            Select Case SystemObjectID
                Case SystemObjectEnum.ContractMark
                    lstrSystemObjectName = "ContractMark"
                Case SystemObjectEnum.ContractMarkItem
                    lstrSystemObjectName = "ContractMarkItem"
                Case SystemObjectEnum.ContractPrelimMark
                    lstrSystemObjectName = "ContractPrelimMark"
                Case SystemObjectEnum.ItemListing
                    lstrSystemObjectName = "ItemListing"
            End Select

            lobjDatabase = New Database("p_obj_userfield_get", Me.ConnectString, True)
            lobjDatabase.Add("@UserName", Me.UserName)
            lobjDatabase.Add("@SystemObjectName", lstrSystemObjectName)

            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), Global.System.Data.DataSet)

            lobjDataTable = New DataTable("UserFieldInfo")

            lobjDataTable.Columns.Add("Label", GetType(String))
            lobjDataTable.Columns.Add("Value", GetType(String))
            lobjDataTable.Columns.Add("DataType", GetType(String))
            lobjDataTable.Columns.Add("ColumnName", GetType(String))
            lobjDataTable.Columns.Add("Mandatory", GetType(Boolean))
            lobjDataTable.Columns.Add("ColumnMapping", GetType(String))
            lobjDataTable.Columns.Add("SystemObjectID", GetType(Integer))

            ' With no settings row, the caller still gets the UserFieldInfo table with all its
            ' columns but no rows.
            If lobjDataSet.Tables(0).Rows.Count = 0 Then
                'No Columns can be set up so no point retrieving any data
                lobjReturnDataSet.Tables.Add(lobjDataTable)
                Return lobjReturnDataSet
            End If

            ' Only the first settings row is read. Each slot is found by a built column name; for
            ' example, slot 3 of the string loop reads String3Active, String3Label and
            ' String3Mandatory.
            lobjExistingRow = lobjDataSet.Tables(0).Rows(0)

            ' For example, if String3Active is true and String3Label is Colour, a row is added
            ' with Label Colour, ColumnName String3 and the string DataType code. Value and
            ' ColumnMapping stay null.
            For lintUserFieldCount = 1 To 22

                ' The Active value is converted to Boolean implicitly, so a null Active column
                ' raises an exception instead of skipping the slot.
                If lobjExistingRow("String" & lintUserFieldCount & "Active") Then

                    lobjNewRow = lobjDataTable.NewRow

                    lobjNewRow("Label") = lobjExistingRow("String" & lintUserFieldCount & "Label")
                    lobjNewRow("ColumnName") = "String" & lintUserFieldCount
                    ' DataType is a String column, so the enum's integer code is stored in its
                    ' text form.
                    lobjNewRow("DataType") = CType(DataTypeEnum.String, Integer)
                    'Intellisense will mark as the next line as en error but it's not
                    lobjNewRow("Mandatory") = lobjExistingRow("String" & lintUserFieldCount & "Mandatory")

                    lobjDataTable.Rows.Add(lobjNewRow)

                End If

            Next

            ' Float slots 1 to 8 follow the same pattern, using the numeric DataType code.
            For lintUserFieldCount = 1 To 8

                If lobjExistingRow("Float" & lintUserFieldCount & "Active") Then

                    lobjNewRow = lobjDataTable.NewRow

                    lobjNewRow("Label") = lobjExistingRow("Float" & lintUserFieldCount & "Label")
                    lobjNewRow("ColumnName") = "Float" & lintUserFieldCount
                    lobjNewRow("DataType") = CType(DataTypeEnum.Numeric, Integer)
                    'Intellisense will mark as the next line as en error but it's not
                    lobjNewRow("Mandatory") = lobjExistingRow("Float" & lintUserFieldCount & "Mandatory")

                    lobjDataTable.Rows.Add(lobjNewRow)

                End If

            Next

            For lintUserFieldCount = 1 To 6

                If lobjExistingRow("DateTime" & lintUserFieldCount & "Active") Then

                    lobjNewRow = lobjDataTable.NewRow

                    lobjNewRow("Label") = lobjExistingRow("DateTime" & lintUserFieldCount & "Label")
                    lobjNewRow("ColumnName") = "DateTime" & lintUserFieldCount
                    lobjNewRow("DataType") = CType(DataTypeEnum.Date, Integer)
                    'Intellisense will mark as the next line as en error but it's not
                    lobjNewRow("Mandatory") = lobjExistingRow("DateTime" & lintUserFieldCount & "Mandatory")

                    lobjDataTable.Rows.Add(lobjNewRow)

                End If

            Next

            ' Bool slots 1 to 4 close the list, using the boolean DataType code.
            For lintUserFieldCount = 1 To 4

                If lobjExistingRow("Bool" & lintUserFieldCount & "Active") Then

                    lobjNewRow = lobjDataTable.NewRow

                    lobjNewRow("Label") = lobjExistingRow("Bool" & lintUserFieldCount & "Label")
                    lobjNewRow("ColumnName") = "Bool" & lintUserFieldCount
                    lobjNewRow("DataType") = CType(DataTypeEnum.Boolean, Integer)
                    'Intellisense will mark as the next line as en error but it's not
                    lobjNewRow("Mandatory") = lobjExistingRow("Bool" & lintUserFieldCount & "Mandatory")

                    lobjDataTable.Rows.Add(lobjNewRow)

                End If

            Next

            ' SystemObjectID is filled in one pass after the four loops, so every row carries the
            ' ID the caller passed, even when that ID matched none of the four names.
            For Each lobjUFDetailsRow As DataRow In lobjDataTable.Rows

                lobjUFDetailsRow.Item("SystemObjectID") = SystemObjectID

            Next

            lobjReturnDataSet.Tables.Add(lobjDataTable)
            Return lobjReturnDataSet
        End Function
#End Region
    End Class
End Namespace
