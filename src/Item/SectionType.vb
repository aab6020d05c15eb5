' Wraps database access for section types: the constructor names the tables and stored procedures
' the inherited business-object base works with, and each other method builds one Database call
' for a specific stored procedure, passing the current user name first. GetExtended and the two
' lookup readers return DataSets. BatchUpdate pushes an edited DataSet as XML together with option
' values. Import streams SectionRegion elements from an XML file to the import procedure in
' batches, tallies the status code returned for each batch, and writes failed and duplicate
' batches to log files in the local application-data folder.
Imports System.Xml
Imports VelveTra.Support

Namespace Item
    Public Class SectionType
        Inherits Base.BaseBusinessObject

        ''' <summary>
        ''' Each alias and procedure name here is an inherited setting; Import below reads
        ''' StoredProcImport and builds its log file names from TableAlias1.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "SectionType"
            TableAlias2 = "SectionType_Meta"
            TableAlias3 = "SectionTypeGrade"
            TableAlias4 = "SectionTypeGrade_Meta"
            TableAliasSearch = "SectionType"

            StoredProcInsert = "p_obj_sectiontype_insert"
            StoredProcUpdate = "p_obj_sectiontype_update"
            StoredProcDelete = "p_obj_sectiontype_delete"
            StoredProcSearch = "p_obj_sectiontype_search"
            StoredProcGetByID = "p_obj_sectiontype_getbyid"
            StoredProcDeleteByID = "p_obj_sectiontype_deletebyid"

            StoredProcExport = "p_obj_sectiontype_export"
            StoredProcImport = "p_obj_sectiontype_import"
        End Sub

        ''' <summary>
        ''' Fetches one section type by ID through the extended get-by-ID procedure and returns
        ''' whatever tables that procedure produces.
        ''' </summary>
        Public Function GetExtended(ByVal tnItemID As Integer) As DataSet
            Dim objDB As New Database("p_obj_sectiontype_getbyid_ex", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@id", tnItemID)
            Return objDB.Execute(Database.ResultType.DataSet, False, True)

        End Function

        ''' <summary>
        ''' Sends every table and row of the DataSet as a single XML string, so the procedure
        ''' receives the whole edit in one call along with the option values; defaults of zero or
        ''' False are passed as they are rather than omitted, and the scalar result is discarded.
        ''' </summary>
        Public Sub BatchUpdate(ByVal tobjDataSet As DataSet, _
                               Optional ByVal tintSectionRollTypeID As Integer = 0, _
                               Optional ByVal tintWeightCalcTypeID As Integer = 0, _
                               Optional ByVal tintCostCodeID As Integer = 0, _
                               Optional ByVal tintPriceUnitID As Integer = 0, _
                               Optional ByVal tintApplyToItemsCostCode As Integer = 0, _
                               Optional ByVal tintApplyToItemsPriceUnit As Integer = 0, _
                               Optional ByVal tintIgnoreInNest As Integer = 0, _
                               Optional ByVal tintApplyToItemsIgnoreInNest As Boolean = False, _
                               Optional ByVal tblnCreateProductionWorkOrder As Boolean = False, _
                               Optional ByVal tblnApplyToCreateProductionWorkOrder As Boolean = False, _
                               Optional ByVal tblnBackFlush As Boolean = False, _
                               Optional ByVal ApplyToBackFlush As Boolean = False)

            Dim objDB As New Database("p_obj_sectiontype_batchupdate", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@XML", tobjDataSet.GetXml())
            objDB.Add("@SectionRollTypeID", tintSectionRollTypeID)
            objDB.Add("@WeightCalcTypeID", tintWeightCalcTypeID)
            objDB.Add("@CostCodeID", tintCostCodeID)
            objDB.Add("@PriceUnitID", tintPriceUnitID)
            objDB.Add("@ApplyToItemsCostCode", tintApplyToItemsCostCode)
            objDB.Add("@ApplyToItemsPriceUnit", tintApplyToItemsPriceUnit)
            objDB.Add("@IgnoreInNest", tintIgnoreInNest)
            objDB.Add("@ApplyToItemsIgnoreInNest", tintApplyToItemsIgnoreInNest)
            objDB.Add("@CreateProductionWorkOrder", tblnCreateProductionWorkOrder)
            objDB.Add("@ApplyToCreateProductionWorkOrder", tblnApplyToCreateProductionWorkOrder)
            objDB.Add("@BackFlush", tblnBackFlush)
            objDB.Add("@ApplyToBackFlush", ApplyToBackFlush)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        '########################################################################################################
        Public Function GetLinearWeightCalcWithEach() As DataSet
            ' Both lookup readers call the same generic lookup search and differ only in the
            ' lookup name key they pass.
            Dim objDB As New Database("p_obj_lookup_search", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@name", "LINEARWEIGHTCALCTYPEWITHEACH")
            Return objDB.Execute(Database.ResultType.DataSet, False, True)
        End Function

        '########################################################################################################
        Public Function GetNonLinearWeightCalcWithEach() As DataSet
            Dim objDB As New Database("p_obj_lookup_search", ConnectString, True)

            objDB.Add("@username", UserName)
            objDB.Add("@name", "NONLINEARWEIGHTCALCTYPEWITHEACH")

            Return objDB.Execute(Database.ResultType.DataSet, False, True)
        End Function

        '########################################################################################################
        Public Overrides Function Import(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters As Object() = Nothing) As Boolean
            ' Returns True only when the file was read and no batch came back with an error
            ' status; a load failure throws, while a failure during processing is shown to the
            ' user and yields False.
            Dim intRetVal As Boolean = False
            If Me.StoredProcImport = "" Then
                Throw New Exception("This object does not support Import functionality")
            End If

            Dim xtr As Xml.XmlTextReader
            Dim xmlDoc As Xml.XmlDocument = Nothing

            Try
                xtr = New Xml.XmlTextReader(pXMLFileName)
                ' Clearing the resolver stops the reader from fetching external DTDs or entities
                ' that the file references.
                xtr.XmlResolver = Nothing
                xmlDoc = New Xml.XmlDocument
                xmlDoc.Load(xtr)
            Catch objException As Exception
                ' Any load failure, such as a missing file or malformed XML, is replaced by this
                ' generic message, and the original exception is not kept.
                Throw New Exception("Invalid file format")
            Finally
                ' xtr stays Nothing when the reader constructor itself threw, hence the check
                ' before closing.
                If xtr IsNot Nothing Then xtr.Close()
            End Try

            Dim intProcessedCount As Integer = 0
            Dim intDupCount As Integer = 0
            Dim intErrorCount As Integer = 0
            Dim intTotalCount As Integer = 0

            ' The log folder is created on first use so the StreamWriters in the Finally block
            ' below can open their files.
            If System.IO.Directory.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) _
     & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\") = False Then
                System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\")
            End If

            Dim DataPortLogDirectory As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) _
         & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"
            ' With TableAlias1 set to SectionType, these resolve to Import_SectionType_Errors.xml
            ' and Import_SectionType_Duplicates.xml; each run overwrites the previous files, and a
            ' file is written only when there is something to log.
            Dim strErrFileName As String = DataPortLogDirectory & "Import_" & Me.TableAlias1 & "_Errors.xml"
            Dim strDupFileName As String = DataPortLogDirectory & "Import_" & Me.TableAlias1 & "_Duplicates.xml"
            Dim strErrors As String = String.Empty
            Dim strDuplicates As String = String.Empty

            Dim objNodes As XmlNodeList = Nothing
            Dim objNode As XmlElement = Nothing

            Try
                ' Selects every SectionRegion element at any depth, in document order; other
                ' elements in the file are not sent.
                objNodes = xmlDoc.SelectNodes("//SectionRegion")
                intTotalCount = objNodes.Count

                ' Splits the nodes into batches of pBatchSize: with 5 nodes and a batch size of 2
                ' the loop sends nodes 1-2, then 3-4, then 5 alone, and the inner Exit For ends
                ' the short last batch.
                While intProcessedCount < intTotalCount
                    Dim strBatchXML As String = String.Empty
                    For sendcount As Integer = 1 To pBatchSize
                        strBatchXML += objNodes(intProcessedCount).OuterXml
                        intProcessedCount += 1
                        If intProcessedCount = intTotalCount Then
                            Exit For
                        End If
                    Next

                    If strBatchXML <> String.Empty Then
                        Dim objDB As VelveTra.Support.Database = New Database(Me.StoredProcImport, Me.ConnectString, True)
                        objDB.Add("@UserName", Me.UserName)
                        ' The concatenated OuterXml fragments have no common root, so they are
                        ' wrapped in a single Import element to form one document.
                        objDB.Add("@XML", "<Import>" & strBatchXML & "</Import>")

                        If Not tarrParameters Is Nothing Then
                            ' Extra parameters are bound by position as @p1, @p2 and so on; DBNull
                            ' entries are skipped entirely, so the procedure falls back on its own
                            ' default for that slot.
                            For intCounter As Integer = 0 To tarrParameters.Length - 1
                                Dim objParam As Object = Nothing
                                Dim strParam As String = "@p" & intCounter + 1
                                objParam = tarrParameters(intCounter)
                                If Not IsDBNull(objParam) Then
                                    If Len(objParam) = 0 Then ' If ZeroLength string is passed then allow null values to be compared in SQL
                                        objParam = "*"
                                    End If
                                    objDB.Add(strParam, objParam)
                                End If
                            Next
                        End If
                        Dim objResult As DataSet = objDB.Execute(Database.ResultType.DataSet, False, True)
                        If Not objResult Is Nothing Then
                            ' The first cell of the first result table is a per-batch status: 0
                            ' counts as processed, 1 and 3 count as errors, and 2 counts as a
                            ' duplicate, so the counters count batches rather than individual
                            ' nodes, and the whole batch's XML is logged.
                            Select Case CInt(objResult.Tables(0).Rows(0)(0))
                                Case 0
                                    'don't yet know if insert or update.. log as processed so far...

                                Case 1
                                    intErrorCount += 1
                                    strErrors &= strBatchXML
                                Case 2
                                    intDupCount += 1
                                    strDuplicates &= strBatchXML
                                Case 3 ' Do not increment the DupCount as it is double counting.
                                    intErrorCount += 1
                                    strErrors &= strBatchXML
                            End Select
                        End If
                        objResult = Nothing
                    End If
                End While
                ' Set only after every batch has finished, so an exception leaves the initial
                ' False.
                intRetVal = (intErrorCount = 0)
            Catch objException As Exception
                ' Errors from calling the database or reading its result are reported in a message
                ' box instead of being rethrown.
                MsgBox(objException.Message)
            Finally
                objNode = Nothing
                objNodes = Nothing
                Dim objNewNode As XmlNode = Nothing
                ' Runs even after an exception, so batches logged before the failure are still
                ' saved, each set wrapped in an Errors or Duplicates root element.
                If strErrors <> String.Empty Then
                    Dim sw As New System.IO.StreamWriter(strErrFileName)
                    sw.Write("<Errors>" & strErrors & "</Errors>")
                    sw.Close()
                End If

                If strDuplicates <> String.Empty Then
                    Dim sw As New System.IO.StreamWriter(strDupFileName)
                    sw.Write("<Duplicates>" & strDuplicates & "</Duplicates>")
                    sw.Close()
                End If
            End Try
            Return intRetVal

        End Function

    End Class
End Namespace
