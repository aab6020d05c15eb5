' Stand-in for the product database: answers each stored-procedure call of the library from an
' in-memory store. Records of <prefix>_<object>_<verb> procedures are kept per object (an
' essentials_ prefix names the same object); every other procedure answers from the result sets
' stored under its own name. There is no dongle and no licence here: every licence procedure keeps
' nothing and answers nothing, and nothing can give them data.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Public Enum ResultKind
    DataSet
    Scalar
    Xml
End Enum

''' <summary>One call that reached the stand-in: the procedure and its parameters (names without "@").</summary>
Public Class ProcedureCall
    Public Procedure As String
    Public Kind As ResultKind
    Public Parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal name As String) As String
        Get
            Dim value As String = Nothing
            Parameters.TryGetValue(name, value)
            Return value
        End Get
    End Property
End Class

''' <summary>An error the procedure raises; the server sends it back as a SOAP fault.</summary>
Public Class ProcedureException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ProcedureStore
    Private Shared ReadOnly RecordProcedure As New Regex("^p_[a-z0-9]+_(?:essentials_)?(.+)_(insert|update|delete|deletebyid|getbyid|search|import|export)$")
    Private ReadOnly mSync As New Object
    Private ReadOnly mResultSets As New Dictionary(Of String, DataSet)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mRecords As New Dictionary(Of String, SortedDictionary(Of Integer, DataSet))
    Private ReadOnly mLastKey As New Dictionary(Of String, Integer)
    Private ReadOnly mCalls As New List(Of ProcedureCall)

    ''' <summary>Every call so far, oldest first.</summary>
    Public ReadOnly Property Calls() As List(Of ProcedureCall)
        Get
            SyncLock mSync
                Return New List(Of ProcedureCall)(mCalls)
            End SyncLock
        End Get
    End Property

    Public Shared Function NormalName(ByVal procedure As String) As String
        Dim name As String = procedure.Trim().Replace("[", "").Replace("]", "").ToLowerInvariant()
        If name.StartsWith("master..") Then name = name.Substring(8)
        Return name
    End Function

    Private Shared ReadOnly LicenceProcedure As New Regex("^p_[a-z0-9]+_(?:essentials_)?licence_")

    Private Shared Function Unlicensed(ByVal name As String) As Boolean
        Return name = "xp_dongle" OrElse name = "sp_help" OrElse LicenceProcedure.IsMatch(name)
    End Function

    ''' <summary>Stores the result sets a procedure answers with. The licence and dongle take none.</summary>
    Public Sub Load(ByVal procedure As String, ByVal data As DataSet)
        Dim name As String = NormalName(procedure)
        If Unlicensed(name) Then Throw New InvalidOperationException("There is no licence or dongle to load data for.")
        SyncLock mSync
            mResultSets(name) = data.Copy()
        End SyncLock
    End Sub

    ''' <summary>Loads every DataSet XML file (written with its schema) of a folder, named after its procedure.</summary>
    Public Sub LoadFolder(ByVal folder As String)
        For Each file As String In Directory.GetFiles(folder, "*.xml")
            Dim data As New DataSet
            data.ReadXml(file, XmlReadMode.ReadSchema)
            Load(Path.GetFileNameWithoutExtension(file), data)
        Next
    End Sub

    ''' <summary>Forgets every record, result set and call.</summary>
    Public Sub Reset()
        SyncLock mSync
            mResultSets.Clear()
            mRecords.Clear()
            mLastKey.Clear()
            mCalls.Clear()
        End SyncLock
    End Sub

    ''' <summary>The records kept for an object, by key.</summary>
    Public Function Records(ByVal objectName As String) As SortedDictionary(Of Integer, DataSet)
        SyncLock mSync
            Return New SortedDictionary(Of Integer, DataSet)(RecordsOf(objectName.ToLowerInvariant()))
        End SyncLock
    End Function

    ''' <summary>Runs the command XML that Database.vb sends and answers as the kind asks.</summary>
    Public Function Execute(ByVal commandXml As String, ByVal kind As ResultKind) As Object
        Dim command As New XmlDocument
        command.LoadXml(commandXml)
        Dim theCall As New ProcedureCall
        theCall.Kind = kind
        theCall.Procedure = NormalName(command.SelectSingleNode("/Command/Procedure").Attributes("Name").Value)
        For Each parameter As XmlElement In command.SelectNodes("/Command/Parameter")
            theCall.Parameters(parameter.GetAttribute("Name").Trim().TrimStart("@"c)) = parameter.GetAttribute("Value")
        Next

        Dim answer As DataSet
        SyncLock mSync
            mCalls.Add(theCall)
            answer = AnswerFor(theCall)
        End SyncLock
        Select Case kind
            Case ResultKind.DataSet
                Return answer
            Case ResultKind.Scalar
                If answer.Tables.Count = 0 OrElse answer.Tables(0).Rows.Count = 0 OrElse answer.Tables(0).Columns.Count = 0 Then Return Nothing
                Dim value As Object = answer.Tables(0).Rows(0)(0)
                If IsDBNull(value) Then Return Nothing
                Return value
            Case Else
                Dim text As New Text.StringBuilder
                If answer.Tables.Count > 0 AndAlso answer.Tables(0).Columns.Count > 0 Then
                    For Each row As DataRow In answer.Tables(0).Rows
                        text.Append(row(0).ToString())
                    Next
                End If
                Return "<root>" & text.ToString() & "</root>"
        End Select
    End Function

    Private Function AnswerFor(ByVal theCall As ProcedureCall) As DataSet
        If theCall.Procedure = "xp_dongle" OrElse (theCall.Procedure = "sp_help" AndAlso theCall("objname") = "xp_dongle") Then
            Throw New ProcedureException("Could not find stored procedure 'master..xp_dongle'.")
        End If
        If Unlicensed(theCall.Procedure) Then Return New DataSet
        If mResultSets.ContainsKey(theCall.Procedure) Then
            Return Stored(mResultSets(theCall.Procedure), theCall)
        End If
        Dim match As Match = RecordProcedure.Match(theCall.Procedure)
        If match.Success Then
            Dim recordAnswer As DataSet = RecordCall(match.Groups(1).Value, match.Groups(2).Value, theCall)
            If recordAnswer IsNot Nothing Then Return recordAnswer
        End If
        ' Any procedure name with no stored result sets and no record pattern gets an empty
        ' DataSet here, whereas SQL Server raises an error when the called procedure does not
        ' exist.
        Return New DataSet
    End Function

    ''' <summary>The stored tables, keeping the rows whose columns equal the parameters of the same name.
    ''' A table named Error that keeps a row raises its Message.</summary>
    Private Function Stored(ByVal data As DataSet, ByVal theCall As ProcedureCall) As DataSet
        Dim answer As DataSet = data.Copy()
        For Each table As DataTable In answer.Tables
            For Each row As DataRow In table.Select()
                For Each parameter As KeyValuePair(Of String, String) In theCall.Parameters
                    If table.Columns.Contains(parameter.Key) AndAlso Not SameValue(row(parameter.Key), parameter.Value) Then
                        row.Delete()
                        Exit For
                    End If
                Next
            Next
            table.AcceptChanges()
        Next
        If answer.Tables.Contains("Error") AndAlso answer.Tables("Error").Rows.Count > 0 Then
            Throw New ProcedureException(answer.Tables("Error").Rows(0)("Message").ToString())
        End If
        Return answer
    End Function

    Private Shared Function SameValue(ByVal cell As Object, ByVal text As String) As Boolean
        If IsDBNull(cell) OrElse text Is Nothing Then Return False
        If TypeOf cell Is Boolean Then Return CBool(cell) = (text = "1" OrElse String.Equals(text, "true", StringComparison.OrdinalIgnoreCase))
        If TypeOf cell Is DateTime Then
            Dim sent As DateTime
            Return DateTime.TryParse(text, sent) AndAlso sent = CDate(cell)
        End If
        Dim a, b As Double
        If Not TypeOf cell Is String AndAlso Double.TryParse(Convert.ToString(cell, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, a) _
                AndAlso Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, b) Then
            Return a = b
        End If
        Return String.Equals(Convert.ToString(cell, CultureInfo.InvariantCulture), text, StringComparison.OrdinalIgnoreCase)
    End Function

#Region " Records "

    Private Function RecordsOf(ByVal objectName As String) As SortedDictionary(Of Integer, DataSet)
        If Not mRecords.ContainsKey(objectName) Then mRecords(objectName) = New SortedDictionary(Of Integer, DataSet)
        Return mRecords(objectName)
    End Function

    Private Function NextKey(ByVal objectName As String) As Integer
        Dim last As Integer = 0
        mLastKey.TryGetValue(objectName, last)
        mLastKey(objectName) = last + 1
        Return last + 1
    End Function

    Private Sub TakeKey(ByVal objectName As String, ByVal key As Integer)
        Dim last As Integer = 0
        mLastKey.TryGetValue(objectName, last)
        If key > last Then mLastKey(objectName) = key
    End Sub

    Private Shared Function ReadData(ByVal xml As String) As DataSet
        Dim data As New DataSet
        data.ReadXml(New StringReader(xml), XmlReadMode.InferSchema)
        Return data
    End Function

    ''' <summary>The key column of a record's first table: &lt;table&gt;ID, else ID.</summary>
    Private Shared Function KeyColumn(ByVal table As DataTable) As String
        If table.Columns.Contains(table.TableName & "ID") Then Return table.Columns(table.TableName & "ID").ColumnName
        If table.Columns.Contains("ID") Then Return table.Columns("ID").ColumnName
        Return Nothing
    End Function

    Private Shared Function KeyOf(ByVal row As DataRow) As Integer?
        Dim column As String = KeyColumn(row.Table)
        Dim key As Integer
        If column IsNot Nothing AndAlso Integer.TryParse(row(column).ToString(), key) Then Return key
        Return Nothing
    End Function

    Private Shared Function OneValue(ByVal name As String, ByVal value As Object) As DataSet
        Dim answer As New DataSet
        answer.Tables.Add("Result").Columns.Add(name, value.GetType())
        answer.Tables(0).Rows.Add(value)
        Return answer
    End Function

    ''' <summary>Nothing when the call lacks what the verb needs; the caller then answers with no result set.</summary>
    Private Function RecordCall(ByVal objectName As String, ByVal verb As String, ByVal theCall As ProcedureCall) As DataSet
        Dim records As SortedDictionary(Of Integer, DataSet) = RecordsOf(objectName)
        Dim xml As String = theCall("XML")
        Dim id As Integer
        Dim hasId As Boolean = Integer.TryParse(theCall("id"), id)
        Select Case verb
            Case "insert"
                If xml Is Nothing Then Return Nothing
                Dim record As DataSet = ReadData(xml)
                Dim key As Integer = NextKey(objectName)
                If record.Tables.Count > 0 Then
                    Dim column As String = KeyColumn(record.Tables(0))
                    If column Is Nothing Then column = record.Tables(0).TableName & "ID" : record.Tables(0).Columns.Add(column)
                    For Each table As DataTable In record.Tables
                        If table.Columns.Contains(column) Then
                            For Each row As DataRow In table.Rows
                                row(column) = key.ToString()
                            Next
                        End If
                    Next
                End If
                records(key) = record
                Return OneValue("ID", key)
            Case "update", "delete"
                If xml Is Nothing Then Return Nothing
                Dim record As DataSet = ReadData(xml)
                If record.Tables.Count = 0 OrElse record.Tables(0).Rows.Count = 0 OrElse KeyOf(record.Tables(0).Rows(0)) Is Nothing Then Return Nothing
                For Each row As DataRow In record.Tables(0).Rows
                    Dim key As Integer? = KeyOf(row)
                    If key Is Nothing Then Continue For
                    If verb = "update" Then
                        records(key.Value) = record
                        TakeKey(objectName, key.Value)
                    Else
                        records.Remove(key.Value)
                    End If
                Next
                Return New DataSet
            Case "deletebyid"
                If Not hasId Then Return Nothing
                records.Remove(id)
                Return New DataSet
            Case "getbyid"
                If Not hasId Then Return Nothing
                If records.ContainsKey(id) Then Return Unnamed(records(id).Copy())
                If records.Count > 0 Then Return Unnamed(records.Values.First().Clone())
                Return New DataSet
            Case "search"
                Return Search(records, theCall)
            Case "import"
                If xml Is Nothing Then Return Nothing
                Return Import(objectName, records, ReadData(xml))
            Case Else
                Dim answer As New DataSet
                answer.Tables.Add("Export").Columns.Add("XML", GetType(String))
                For Each pair As KeyValuePair(Of Integer, DataSet) In records
                    If theCall("ID") IsNot Nothing AndAlso theCall("ID") <> pair.Key.ToString() Then Continue For
                    Dim document As New XmlDocument
                    document.LoadXml(pair.Value.GetXml())
                    answer.Tables(0).Rows.Add(document.DocumentElement.InnerXml)
                Next
                Return answer
        End Select
    End Function

    ''' <summary>Result sets come back unnamed, as from SQL Server: Table, Table1, ...</summary>
    Private Shared Function Unnamed(ByVal data As DataSet) As DataSet
        For Each table As DataTable In data.Tables
            table.TableName = "~" & table.TableName
        Next
        For i As Integer = 0 To data.Tables.Count - 1
            data.Tables(i).TableName = "Table" & If(i = 0, "", i.ToString())
        Next
        Return data
    End Function

    ''' <summary>The first-table rows of the records, narrowed by @id, @name (* a wildcard) and @rows.</summary>
    Private Function Search(ByVal records As SortedDictionary(Of Integer, DataSet), ByVal theCall As ProcedureCall) As DataSet
        Dim answer As New DataSet
        Dim found As DataTable = Nothing
        Dim rows As Integer = 0
        Integer.TryParse(theCall("rows"), rows)
        Dim name As String = theCall("name")
        Dim namePattern As Regex = Nothing
        If name IsNot Nothing Then namePattern = New Regex("^" & Regex.Escape(name).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase)
        For Each pair As KeyValuePair(Of Integer, DataSet) In records
            If pair.Value.Tables.Count = 0 Then Continue For
            Dim first As DataTable = pair.Value.Tables(0)
            If found Is Nothing Then found = New DataTable("Table")
            If theCall("id") IsNot Nothing AndAlso theCall("id") <> pair.Key.ToString() Then Continue For
            Dim nameColumn As DataColumn = first.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) String.Equals(c.ColumnName, "Name", StringComparison.OrdinalIgnoreCase))
            If nameColumn Is Nothing Then nameColumn = first.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) c.ColumnName.EndsWith("Name", StringComparison.OrdinalIgnoreCase))
            Dim merged As Boolean = False
            For Each row As DataRow In first.Rows
                If namePattern IsNot Nothing AndAlso (nameColumn Is Nothing OrElse Not namePattern.IsMatch(row(nameColumn).ToString())) Then Continue For
                If rows > 0 AndAlso found.Rows.Count >= rows Then Exit For
                If Not merged Then found.Merge(first.Clone(), False, MissingSchemaAction.Add) : merged = True
                found.ImportRow(row)
            Next
        Next
        If found IsNot Nothing Then answer.Tables.Add(found)
        Return answer
    End Function

    ''' <summary>Stores each record of an &lt;Import&gt; batch; one row answers 0 (imported) or 2 (a key already there).</summary>
    Private Function Import(ByVal objectName As String, ByVal records As SortedDictionary(Of Integer, DataSet), ByVal batch As DataSet) As DataSet
        Dim status As Integer = 0
        If batch.Tables.Count > 0 Then
            Dim first As DataTable = batch.Tables(0)
            For Each row As DataRow In first.Rows
                Dim key As Integer? = KeyOf(row)
                If key IsNot Nothing AndAlso records.ContainsKey(key.Value) Then
                    status = 2
                    Continue For
                End If
                Dim record As DataSet = batch.Clone()
                record.EnforceConstraints = False
                record.Tables(first.TableName).ImportRow(row)
                For Each relation As DataRelation In first.ChildRelations
                    For Each child As DataRow In row.GetChildRows(relation)
                        record.Tables(relation.ChildTable.TableName).ImportRow(child)
                    Next
                Next
                If key Is Nothing Then
                    key = NextKey(objectName)
                    Dim column As String = If(KeyColumn(first), first.TableName & "ID")
                    If Not record.Tables(0).Columns.Contains(column) Then record.Tables(0).Columns.Add(column)
                    record.Tables(0).Rows(0)(column) = key.Value.ToString()
                Else
                    TakeKey(objectName, key.Value)
                End If
                records(key.Value) = record
            Next
        End If
        Dim answer As DataSet = OneValue("Status", status)
        answer.Tables(0).Columns.Add("Message", GetType(String))
        If status = 2 Then answer.Tables(0).Rows(0)("Message") = "A record with that key is there already."
        Return answer
    End Function

#End Region

End Class
