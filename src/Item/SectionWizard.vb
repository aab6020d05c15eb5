' Exports and imports the section library and reads or writes section wizard data through stored
' procedures, passing the current user name on every call. Export runs the section-type search,
' exports each type separately and merges the results into one indented XML document grouped by
' Region. Import sends a whole file to the import procedure in one call. GetAllSectionData and
' UpdateAllSectionData carry a region's data to and from the wizard procedures.
Imports System.Xml
Imports VelveTra.Support

Namespace Item
Public Class SectionWizard
    Inherits Base.BaseBusinessObject

    ''' <summary>
    ''' Only the export and import procedure names are set; the CRUD and search names are left blank
    ''' for the inherited base.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "Region"
        TableAlias2 = "SectionType"
        TableAlias3 = "Grade"
        TableAliasSearch = ""

        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = ""

        StoredProcExport = "p_obj_sectionlibrary_export"
        StoredProcImport = "p_obj_sectionlibrary_import"
    End Sub

    '########################################################################################################
    Public Overrides Function Export(Optional ByVal pstrID As String = "") As String
        Dim _ExportedXmlString As String = ""
        Dim _dsSectionTypes As New DataSet
        Dim _ResultDoc As New XmlDocument
        Dim _currentDoc As New Xml.XmlDocument
        Dim _currentId As String = String.Empty

        Dim _database As Database

        _database = New Database("p_obj_sectiontype_search", ConnectString, True)
        _database.Add("@username", UserName)
        _dsSectionTypes = _database.Execute(Database.ResultType.DataSet, False, True)

        Dim _sectionTypeRow As DataRow
        ' Makes one export call per section type row, and each call returns an XML document with a
        ' Region element containing a SectionType.
        For Each _sectionTypeRow In _dsSectionTypes.Tables(0).Rows

            _database = New Database(Me.StoredProcExport, Me.ConnectString, True)
            _database.Add("@username", Me.UserName)
            _database.Add("@SectionTypeID", _sectionTypeRow("SectionTypeID"))
            _ExportedXmlString = _database.Execute(Database.ResultType.Xml, False, True)
            _currentDoc = New Xml.XmlDocument
            _currentDoc.LoadXml(_ExportedXmlString)
            ' RID is read from the Region that encloses the first SectionType in this export, and
            ' it is used to find the matching Region in the merged document.
            _currentId = _currentDoc.SelectSingleNode("/root/SectionLibrary/Region/SectionType").ParentNode.Attributes("RID").Value
            ' The first export becomes the base document, and each later export adds only its
            ' SectionType node, or its whole Region when the merged document has no Region with
            ' that RID yet.
            If _ResultDoc.ChildNodes.Count = 0 Then
                _ResultDoc.LoadXml(_ExportedXmlString)
            Else
                Dim _importedNode As XmlNode = _ResultDoc.ImportNode(_currentDoc.SelectSingleNode("/root/SectionLibrary/Region/SectionType"), True)
                ' Example: exporting types A and B under region RID 1 and C under RID 2 makes A's
                ' document the base, inserts B after the last SectionType of the RID 1 Region, and
                ' appends C's whole Region under SectionLibrary.
                Dim _region As XmlNode = _ResultDoc.SelectSingleNode("/root/SectionLibrary/Region[@RID=""" & _currentId & """]")

                If _region Is Nothing Then
                    _ResultDoc.SelectSingleNode("/root/SectionLibrary").AppendChild(_ResultDoc.ImportNode(_currentDoc.SelectSingleNode("/root/SectionLibrary/Region"), True))
                Else
                    _region.InsertAfter(_importedNode, _region.SelectSingleNode("SectionType[last()]"))
                End If
            End If
        Next

        Dim _memoryStream As New IO.MemoryStream
        ' The merged document is written indented in UTF-16 to a memory stream, then rewound and
        ' read back into a string; when the search returns no rows, nothing is loaded and the
        ' document has no content.
        Dim _xmlTextWriter As New Xml.XmlTextWriter(_memoryStream, System.Text.Encoding.Unicode)
        _xmlTextWriter.Formatting = Xml.Formatting.Indented

        _ResultDoc.WriteContentTo(_xmlTextWriter)
        _xmlTextWriter.Flush()
        _memoryStream.Seek(0, IO.SeekOrigin.Begin)

        Dim _streamreader As New IO.StreamReader(_memoryStream)

        _ExportedXmlString = _streamreader.ReadToEnd()
        Return (_ExportedXmlString)
    End Function

    '########################################################################################################
    Public Overrides Function Import(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters As Object() = Nothing) As Boolean
        ' Unlike the batched import in SectionType, the whole file is sent in one call and
        ' pBatchSize and tarrParameters are not used; the reader is closed even if loading fails,
        ' and load errors reach the caller.
        Dim _readerXtr As Xml.XmlTextReader = New Xml.XmlTextReader(pXMLFileName)
        _readerXtr.XmlResolver = Nothing
        Dim _inputXmlDoc As Xml.XmlDocument = New Xml.XmlDocument

        Try
            _inputXmlDoc.Load(_readerXtr)
        Finally
            _readerXtr.Close()
        End Try


        Dim _importDatabase As Database = New Database(Me.StoredProcImport, Me.ConnectString, True)
        _importDatabase.Add("@UserName", Me.UserName)
        _importDatabase.Add("@XML", _inputXmlDoc.InnerXml)
        Dim _importResultSet As DataSet = _importDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' The first cell of the procedure's first result table becomes the return value through
        ' implicit Boolean conversion.
        Dim _result As Boolean = _importResultSet.Tables(0).Rows(0)(0)

        Return _result

    End Function

    Public Function GetAllSectionData(ByVal regionID As Integer) As DataSet

        Dim db As New Database("p_obj_sectionwizard_get_all_data", ConnectString, True)
        db.Add("@UserName", UserName)
        db.Add("@RegionID", regionID)

        Dim allData As DataSet = db.Execute(Database.ResultType.DataSet, False, True)

        ' Tables are renamed only when more than three come back, so callers can address them by
        ' name; otherwise they keep their default DataSet names.
        If allData.Tables.Count > 3 Then
            allData.Tables(0).TableName = "SectionType"
            allData.Tables(1).TableName = "SectionTypeGrade"
            allData.Tables(2).TableName = "Section"
            allData.Tables(3).TableName = "SectionGrade"
        End If


        Return allData

    End Function

    ''' <summary>
    ''' Passes the edited data as a string with the two option flags and returns whatever DataSet
    ''' the processing procedure produces.
    ''' </summary>
    Public Function UpdateAllSectionData(ByVal updatedData As String, ByVal applyMaskToNewData As Boolean, ByVal removeEmptyParents As Boolean) As DataSet

        Dim db As New Database("p_obj_sectionwizard_process", ConnectString, True)
        db.Add("@UserName", UserName)
        db.Add("@UpdatedData", updatedData)
        db.Add("@ApplyMaskToNewData", applyMaskToNewData)
        db.Add("@RemoveEmptyParents", removeEmptyParents)

        Return db.Execute(Database.ResultType.DataSet, False, True)

    End Function


End Class
End Namespace
