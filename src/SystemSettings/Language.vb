' Maps language records onto the inherited business-object operations and adds language-specific
' reads, import and export over stored procedures. GetByID looks a language up by its code instead
' of a numeric ID. Import sends a whole XML file in a single call, and ExportLanguageFile writes
' one language with its string translations to an XML file.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings

    Public Class Language
        Inherits BaseBusinessObject

        Private lobjTranslationTable As New DataTable


        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "Language"
            TableAlias2 = "LanguageStringTranslation"
            TableAlias3 = "Language_Meta"

            TableAliasSearch = "Language"

            StoredProcInsert = "p_obj_Language_insert"
            StoredProcUpdate = "p_obj_Language_update"
            StoredProcDelete = "p_obj_Language_delete"
            StoredProcSearch = "p_obj_Language_search"
            StoredProcGetByID = "p_obj_Language_getbyid"
            StoredProcImport = "p_obj_Language_import"
        End Sub

        ''' <summary>
        ''' Returns the procedure's single scalar result for the given language code, implicitly
        ''' converted to Integer.
        ''' </summary>
        Public Function GetRTLLanguageSetting(tcLanguageCode As String) As Integer
            Dim objDB As Database
            objDB = New Database("p_obj_language_get_language_settings", ConnectString, True)
            objDB.Add("@LanguageCode", tcLanguageCode)
            Return objDB.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Overload keyed by language code. It returns Nothing when no get-by-ID procedure is
        ''' configured; otherwise it names the DataSet LanguageObject and lets the inherited
        ''' RenameDataTables name the tables.
        ''' </summary>
        Public Overloads Function GetByID(tstrLanguageCode As String) As DataSet
            Dim ds As DataSet
            Dim objDB As Database

            If StoredProcGetByID = "" Then
                Return Nothing
            Else
                objDB = New Database(StoredProcGetByID, ConnectString, True)
                objDB.Add("@username", UserName)
                objDB.Add("@code", tstrLanguageCode)
                ds = objDB.Execute(Database.ResultType.DataSet, False, True)
                ds.DataSetName = TableAlias1 & "Object"
                Me.RenameDataTables(ds)
                Return ds
            End If
        End Function

        ''' <summary>
        ''' Calls p_obj_language_import by name and sends the document's entire XML in one call.
        ''' Load and database errors are not caught here and reach the caller, so True is returned
        ''' only when both steps succeed.
        ''' </summary>
        Public Overrides Function Import(pXMLFileName As String, _
                                Optional pBatchSize As Integer = 1, _
                                Optional ByVal tarrParameters() As Object = Nothing) As Boolean

            'Stored proc handles whole batch, so there is no need to pass batchsize
            Dim blnImported As Boolean
            Dim objXML As XmlDocument
            Dim objDB As Database

            objXML = New XmlDocument
            ' Clearing the resolver keeps the load from fetching external resources that the file
            ' refers to.
            objXML.XmlResolver = Nothing
            objXML.Load(pXMLFileName)
            objDB = New Database("p_obj_language_import", ConnectString, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@XML", objXML.InnerXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)
            blnImported = True
            objXML = Nothing
            objDB = Nothing

            Return blnImported

        End Function


        ''' <summary>
        ''' Expects the export procedure to return at least two result sets. Renaming them gives the
        ''' written XML a LanguageObject root with Language and LanguageStringTranslation elements.
        ''' </summary>
        Public Sub ExportLanguageFile(pintLanguageID As Integer, pstrExportFile As String, pblnExportTranslatedStringsOnly As Boolean)

            Dim objData As Database
            objData = New Database("p_obj_language_export", ConnectString, True)
            objData.Add("@username", UserName)
            objData.Add("@LanguageID", pintLanguageID)
            objData.Add("@TranslationsOnly", pblnExportTranslatedStringsOnly)
            Dim ds As DataSet = objData.Execute(Database.ResultType.DataSet, False, True)
            ds.DataSetName = "LanguageObject"
            ds.Tables(0).TableName = "Language"
            ds.Tables(1).TableName = "LanguageStringTranslation"
            ds.WriteXml(pstrExportFile)
        End Sub
    End Class

End Namespace
