' Maps item cross-reference data onto the inherited business-object operations and replaces import
' with a per-section version. Import loads an XML file, finds each sectionType element under
' ItemCrossReference/region, and sends each one to the import procedure in a separate call,
' wrapped in copies of its ancestor elements. Callers set SectionTypesToBeImported before calling
' Import to limit which section types are sent; an empty list sends them all.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings

Public Class ItemCrossReference
    Inherits BaseBusinessObject

    ''' <summary>
    ''' Starts empty, which Import treats as no filter. The setter replaces the list object, and
    ''' setting it to Nothing makes Import end in its catch block and return False.
    ''' </summary>
    Private mSectionTypesToBeImported As New List(Of String)

    Public Property SectionTypesToBeImported As List(Of String)
        Get
            Return mSectionTypesToBeImported
        End Get
        Set(value As List(Of String))
            mSectionTypesToBeImported = value
        End Set
    End Property

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemCrossReference"
        TableAlias2 = "ItemCrossReference_Meta"

        TableAliasSearch = "ItemCrossReference"

        StoredProcInsert = "p_obj_itemcrossreference_insert"
        StoredProcUpdate = "p_obj_itemcrossreference_update"
        StoredProcDelete = "p_obj_itemcrossreference_delete"
        StoredProcSearch = "p_obj_itemcrossreference_search"
        StoredProcGetByID = "p_obj_itemcrossreference_getbyid"
        StoredProcExport = "p_obj_itemcrossreference_export"
        StoredProcImport = "p_obj_itemcrossreference_import"
    End Sub

    ''' <summary>
    ''' Returns True only when every selected section type was sent without an exception. Each
    ''' procedure call carries exactly one sectionType, whatever pBatchSize is.
    ''' </summary>
    Public Overrides Function Import(pXMLFileName As String, _
                                     Optional pBatchSize As Integer = 1, _
                                     Optional ByVal tarrParameters() As Object = Nothing) As Boolean
        Dim blnImported As Boolean = False
        Dim nodeBatch As Xml.XmlNode
        Dim nodeItemCrossRefObjects As Xml.XmlNodeList
        Dim ds As DataSet
        Dim intNodeCount As Integer = 0
        Dim intCurrentNode As Integer = 0
        Dim objDB As Database
        Dim ParameterValue As Object
        Dim ParameterName As String
        Dim CrossRefXml As String

        If StoredProcImport = "" Then
            Throw New Exception("This object does not support Import functionality")
        Else
            Dim docXML As XmlDocument
            Dim sReader As XmlTextReader

            Try
                'Load the xml file
                sReader = New XmlTextReader(pXMLFileName)
                ' Clearing the resolver stops the reader from fetching external resources, such as
                ' DTDs, that the file refers to.
                sReader.XmlResolver = Nothing
                docXML = New XmlDocument
                docXML.Load(sReader)
            Catch ex As Exception
                ' Every load failure, whether a missing file or malformed XML, is rethrown with
                ' this fixed message, so the caller loses the original error text.
                Throw New Exception("Invalid file format")
            Finally
                If sReader IsNot Nothing Then sReader.Close()
            End Try

            Try
                nodeItemCrossRefObjects = docXML.SelectNodes("//ItemCrossReference/region/sectionType")
                intNodeCount = nodeItemCrossRefObjects.Count
                Do While (intCurrentNode < intNodeCount)
                    ' Contains compares names exactly and is case-sensitive. When the list is
                    ' non-empty, a sectionType without a sectionTypeName attribute throws here and
                    ' ends the loop through the catch block.
                    If mSectionTypesToBeImported.Count = 0 OrElse _
                       (mSectionTypesToBeImported.Count > 0 AndAlso mSectionTypesToBeImported.Contains(nodeItemCrossRefObjects(intCurrentNode).Attributes("sectionTypeName").Value)) Then
                        ' These lines build a shallow copy of the ancestor path: the document's
                        ' root element, then this sectionType's own ItemCrossReference and region.
                        ' The one sectionType hangs under that copy, so the procedure always
                        ' receives the same element nesting as the file.
                        nodeBatch = docXML.DocumentElement.CloneNode(False)
                        nodeBatch.AppendChild(nodeItemCrossRefObjects(intCurrentNode).ParentNode.ParentNode.CloneNode(False))
                        nodeBatch.ChildNodes(0).AppendChild(nodeItemCrossRefObjects(intCurrentNode).ParentNode.CloneNode(False))
                        ' Both nodes belong to the same XmlDocument, so AppendChild moves the
                        ' sectionType out of the loaded tree and into the copy.
                        nodeBatch.ChildNodes(0).ChildNodes(0).AppendChild(nodeItemCrossRefObjects(intCurrentNode))
                        CrossRefXml = nodeBatch.OuterXml
                        If Not CrossRefXml = String.Empty Then
                            objDB = New Database(StoredProcImport, ConnectString, True)
                            objDB.Add("@UserName", UserName)
                            objDB.Add("@XML", "<Import>" & CrossRefXml & "</Import>")
                            If Not tarrParameters Is Nothing Then
                                For i As Integer = 0 To tarrParameters.Length - 1
                                    ' Extra values become @p1, @p2 and so on by array position,
                                    ' and a DBNull entry is skipped but still uses up its number.
                                    ' Example: {"A", DBNull.Value, ""} sends @p1 = "A" and @p3 =
                                    ' "*", with no @p2.
                                    ParameterName = "@p" & (i + 1)
                                    ParameterValue = tarrParameters(i)
                                    If Not IsDBNull(ParameterValue) Then
                                        ' Len returns 0 for an empty string and for Nothing, so
                                        ' both are sent as "*".
                                        If Len(ParameterValue) = 0 Then
                                            ParameterValue = "*"
                                        End If
                                        objDB.Add(ParameterName, ParameterValue)
                                    End If
                                Next
                            End If
                            ' A new Database object is built for every section type, and the
                            ' DataSet it returns is discarded.
                            ds = objDB.Execute(Database.ResultType.DataSet, False, True)
                            ds = Nothing
                        End If
                    End If
                    intCurrentNode += 1
                Loop
                blnImported = True
            Catch ex As Exception
                ' The error is shown in a message box instead of being thrown. Section types sent
                ' before the failure have already been executed, and the function returns False.
                MsgBox(ex.Message)
            Finally
                nodeItemCrossRefObjects = Nothing
                nodeBatch = Nothing
            End Try

        End If
        Return blnImported
    End Function

End Class

End Namespace
