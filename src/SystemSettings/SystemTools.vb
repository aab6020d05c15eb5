' Gathers database-level administration calls that belong to no single record: backup, dongle
' checks, grade import, installation and server information, licence lookup and object-ID lookup.
' Each method builds its own Database command for a named stored procedure, adds parameters and
' executes it. It then returns the DataSet, renames its tables, or pulls one value out of it.
' Beyond the inherited user name and connect string, no state is shared between calls, so the
' methods can be called in any order.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings
Public Class SystemTools
    Inherits BaseBusinessObject

#Region "Properties, Fields, Enums"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Every method below names its own stored procedure, so the inherited aliases and procedure
    ''' names are all set to empty strings.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = ""
        TableAlias2 = ""
        TableAliasSearch = ""
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = ""
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Passes tsrBackupFile to the backup procedure and returns the first column of the first row
    ''' it yields, converted to String.
    ''' </summary>
    Public Function BackupDatabase(ByVal tsrBackupFile As String) As String

        Dim ds As DataSet
        Dim objDatabase As Database
        Dim strServerName As String

        ' Environment.MachineName is the machine running this code, which need not be the database
        ' server.
        strServerName = System.Environment.MachineName

        objDatabase = New Database("p_obj_systemtools_backup_database", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@FileName", tsrBackupFile)
        objDatabase.Add("@ServerName", strServerName)
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Throws if the procedure returns no result set or no rows.
        Return ds.Tables(0).Rows(0)(0)

    End Function

    ''' <summary>
    ''' Runs sp_help for xp_dongle in master, then calls xp_dongle with the program ID and GUID; the
    ''' returned DataSet is the one from the second call.
    ''' </summary>
    Public Function ValidateDongleSecurity(ByVal tintProgID As Short, ByVal tstrGUID As String) As DataSet

        Dim objDatabase As Database
        Dim ds As DataSet

        objDatabase = New Database("master..sp_help", Me.ConnectString, True)
        objDatabase.Add("@objname", "xp_dongle")
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDatabase = New Database("master..xp_dongle", Me.ConnectString, True)
        objDatabase.Add("@progid", tintProgID)
        objDatabase.AddVarchar("@guid", tstrGUID)
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return ds

    End Function

    ''' <summary>
    ''' Issues the same two calls with the same parameters as ValidateDongleSecurity and returns
    ''' xp_dongle's DataSet.
    ''' </summary>
    Public Function WriteDongleSecurity(ByVal tintProgID As Short, ByVal tstrGUID As String) As DataSet

        Dim objDatabase As Database
        Dim ds As DataSet

        objDatabase = New Database("master..sp_help", Me.ConnectString, True)
        objDatabase.Add("@objname", "xp_dongle")
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        objDatabase = New Database("master..xp_dongle", Me.ConnectString, True)
        objDatabase.Add("@progid", tintProgID)
        objDatabase.AddVarchar("@guid", tstrGUID)
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return ds

    End Function

    ''' <summary>
    ''' Loads the grade XML file and sends its full markup as a single string parameter, together
    ''' with the user name and region ID.
    ''' </summary>
    Public Sub ImportStruCadGrades(ByVal tstrGradeXMLFile As String, ByVal tintRegionID As Integer)

        Dim objDatabase As Database

        Dim objXMLDoc As New XmlDocument

        ' Load throws on a missing or malformed file, before any database call is made.
        objXMLDoc.Load(tstrGradeXMLFile)

        objDatabase = New Database("p_obj_systemtools_import_strucad_grades", Me.ConnectString, True)
        objDatabase.Add("@UserName", Me.UserName)
        objDatabase.Add("@RegionID", tintRegionID)
        objDatabase.Add("@XML", objXMLDoc.InnerXml)
        ' Runs as a Scalar execution, and its result is not read.
        objDatabase.Execute(Database.ResultType.Scalar, False, True)

        objXMLDoc = Nothing
        objDatabase = Nothing

    End Sub

    ''' <summary>
    ''' Returns the system-details procedure's DataSet with no renaming or filtering.
    ''' </summary>
    Public Function GetSystemDetails() As DataSet

        Dim objDatabase As Database
        Dim ds As DataSet

        objDatabase = New Database("p_obj_system_details", Me.ConnectString, True)
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        Return ds

    End Function

    ''' <summary>
    ''' Lists the user databases on the server as a one-column table of names.
    ''' </summary>
    Public Function GetServerDatabases() As DataTable

        Dim objDatabase As Database
        Dim objDV As System.Data.DataView
        Dim objDT As DataTable
        Dim objNamesTable As DataTable
        Dim ds As DataSet
        Dim objSourceRow As DataRow
        Dim objNameRow As DataRow

        objDatabase = New Database("master..sp_executesql", Me.ConnectString, True)
        ' sp_executesql runs the query text as a dynamic statement against master's list of
        ' databases.
        objDatabase.Add("@statement", "SELECT name FROM master.sys.sysdatabases")
        ds = objDatabase.Execute(Database.ResultType.DataSet, False, True)

        'Filter out the system db's
        objDV = New Data.DataView(ds.Tables(0), "name not in ('master','tempdb','msdb','model')", "name", DataViewRowState.CurrentRows)
        ' The view drops the four system databases and sorts by name, so master, Sales, tempdb and
        ' Archive become Archive then Sales.
        objDT = objDV.ToTable()

        'Customise the DataTable for just names
        objNamesTable = New DataTable
        ' Columns.Add with no type makes a String column, so each copied name is stored as text.
        objNamesTable.Columns.Add("name")

        For Each objSourceRow In objDT.Rows

            'Create new row
            objNameRow = objNamesTable.NewRow()
            objNameRow("name") = objSourceRow("name")

            'Add it to the new table
            objNamesTable.Rows.Add(objNameRow)

        Next

        'Return the new table
        Return objNamesTable

    End Function

    ''' <summary>
    ''' Get the data from the "Installation_log" table.
    ''' </summary>
    ''' <returns>Resulting log data</returns>
    Public Function GetServerInstallationLog() As DataSet

        Dim db As Database
        Dim ds As DataSet

        ' The three overloads call the same procedure, adding @Version and then @HotFixVersion as
        ' more arguments are supplied.
        db = New Database("p_sup_get_installation_log", Me.ConnectString, True)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Naming the first table lets callers refer to it as InstallationLog; this line throws if
        ' the procedure returns no result set.
        ds.Tables(0).TableName = "InstallationLog"
        Return ds

    End Function

    ''' <summary>
    ''' Get the data from the "Installation_log" table by version.
    ''' </summary>
    ''' <returns>Resulting log data</returns>
    Public Function GetServerInstallationLog(ByVal pVersion As String) As DataSet

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_sup_get_installation_log", Me.ConnectString, True)
        db.Add("@Version", pVersion)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "InstallationLog"
        Return ds

    End Function

    ''' <summary>
    ''' Get the data from the "Installation_log" table by version and hotfix.
    ''' </summary>
    ''' <returns>Resulting log data</returns>
    Public Function GetServerInstallationLog(ByVal pVersion As String, ByVal pHotfixNumber As Integer) As DataSet

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_sup_get_installation_log", Me.ConnectString, True)
        db.Add("@Version", pVersion)
        db.Add("@HotFixVersion", pHotfixNumber)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "InstallationLog"
        Return ds

    End Function

    ''' <summary>
    ''' Get the last installed version set from the database
    ''' </summary>
    ''' <returns>Resulting last version value</returns>
    Public Function GetLastInstalled() As DataSet

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_sup_get_last_installed_version", Me.ConnectString, True)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Renames the single result table to LastInstalled for callers that look it up by name.
        ds.Tables(0).TableName = "LastInstalled"
        Return ds

    End Function

    ''' <summary>
    ''' Get the server and fixed drive information.
    ''' </summary>
    ''' <returns>Resulting server information</returns>
    Public Function GetServerInformation() As DataSet

        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_sup_get_server_info", Me.ConnectString, True)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Requires at least two result sets: server details first, then fixed drives.
        ds.Tables(0).TableName = "ServerInfo"
        ds.Tables(1).TableName = "FixedDriveInfo"
        Return ds

    End Function

    ''' <summary>
    ''' Get the data from the "LICENCE" table.
    ''' </summary>
    ''' <returns>The licence data for the key, or an empty string</returns>
    Public Function GetLicenceDetails(ByVal pKey As String) As String

        Dim intCount As Integer
        Dim db As Database
        Dim ds As DataSet
        Try
            db = New Database("p_obj_Licence_getbyid", Me.ConnectString, True)
            ' Both licence overloads use the fixed user name Admin and id 0 rather than this
            ' object's user name.
            db.Add("@UserName", "Admin")
            db.Add("@id", 0)
            ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' Looks only at the first row of each returned table and compares its Value column to
            ' pKey case-insensitively; for pKey "modules" and Value "MODULES", the trimmed Data
            ' column is returned.
            For intCount = 0 To ds.Tables.Count
                If UCase(ds.Tables(intCount).Rows(0)("Value")) = pKey.ToUpper Then
                    Return Trim(ds.Tables(intCount).Rows(0)("Data"))
                End If
            Next

            Return ""
        Catch ex As Exception
            ' Any exception while executing or reading, such as a table without rows, also yields
            ' an empty string.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Get the data from the "LICENCE" table.
    ''' </summary>
    ''' <returns>Resulting licence data</returns>
    Public Function GetLicenceDetails() As DataSet
        Dim db As Database
        Dim ds As DataSet

        db = New Database("p_obj_Licence_getbyid", Me.ConnectString, True)
        db.Add("@UserName", "Admin")
        db.Add("@id", 0)
        ds = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), DataSet)
        Return ds

    End Function

    ''' <summary>
    ''' Get the id of a business object by name
    ''' </summary>
    ''' <param name="ObjectName">The type of object (eg "Insert"/"Update"/"Export")</param>
    ''' <param name="BusinessObjectName">The business object (or stored procedure)</param>
    ''' <returns>An integer result value</returns>
    Public Function GetBusinessObjectIDFromName(ByVal ObjectName As String, ByVal BusinessObjectName As String) As Integer

        Dim db As Database

        db = New Database("p_obj_systemobject_get_id_from_name", Me.ConnectString, True)
        db.Add("@ObjectName", ObjectName)
        db.Add("@BusinessObjectName", BusinessObjectName)
        ' The scalar result is converted to Integer on return.
        Return db.Execute(Database.ResultType.Scalar, False, True)

    End Function

#End Region

End Class
End Namespace
