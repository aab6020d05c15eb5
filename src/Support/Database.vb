' Wraps a single stored-procedure call so callers can add typed parameters and then run it once,
' either directly against SQL Server or by turning the call into XML and sending it to a remote
' web service when the connection string contains "http". The constructor picks the mode. It
' either opens a SqlConnection with a stored-procedure SqlCommand or starts the XML command
' document, and each Add overload then appends to whichever of the two is live. Execute returns a
' DataSet, DataReader, scalar or XML string and retries once after a deadlock. Unless it returns a
' reader, it disposes the command and connection afterwards, so an instance serves one call. The
' two byte-reading Execute overloads stream column 0 of each row and leave the connection for
' Dispose. Shared settings hold the log folder and the cached web-service compression choice
' across all instances.
Option Explicit On
Option Strict On
Option Compare Binary

Imports Microsoft.Win32
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Namespace Support

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Database provides access to data.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Class Database

        ' Reusable data source
        Private mstrConnectString As String = ""
        ''' <summary>
        ''' Created and opened only in SQL mode; in web-service mode it stays Nothing, which is what
        ''' makes Dispose do nothing for that mode.
        ''' </summary>
        Private mobjConnection As SqlConnection
        ''' <summary>
        ''' Stored-procedure command bound to mobjConnection. Every SQL-mode Add and Execute works
        ''' on it, and its CommandText is also written into the deadlock log, so it must exist
        ''' before any parameter is added.
        ''' </summary>
        Private mobjCommand As SqlCommand
        ' This allows a call to the Database component to instantiated
        ' and a connection opened that can be used for many calls to the Database.
        ' It flags whether the connection is owned by the Database or is external.
        Private mblnExternalConnection As Boolean = False
        ' This value is the XML tag that wraps the XML returned by Execute.
        Public m_XMLRootTag As String = "root"
        ''' <summary>
        ''' Web-service mode only. The call is built as a &lt;Command&gt; root holding one
        ''' &lt;Procedure Name=...&gt; child followed by one &lt;Parameter Name Type Value&gt; per
        ''' Add, and the document's InnerXml is the text sent to the service.
        ''' </summary>
        Private oXML As XmlDocument
        Private Const cDeadLockFileName As String = "SQLException.Log"
        Private Const cDeadLockRetryWait As Integer = 5000 ' 5 second wait after deading has been detected.

        ''' <summary>
        ''' Scratch nodes reused by the constructor and AddXmlParameter; they hold no meaning
        ''' between calls.
        ''' </summary>
        Private oElement As XmlNode
        Private oAttribute As XmlAttribute

        ''' <summary>
        ''' Set once in the constructor: WSConnection when the connection string contains "http"
        ''' anywhere (a case-sensitive search that also matches https), otherwise SQLConnection.
        ''' Every Add and Execute branches on it.
        ''' </summary>
        Public Enum ConnectionType
            SQLConnection
            WSConnection
        End Enum

        ''' <summary>
        ''' Selects the Execute branch. DataReader works only in SQL mode; DataSet, Scalar and Xml
        ''' also have a web-service path.
        ''' </summary>
        Public Enum ResultType
            DataSet
            DataReader
            Scalar
            Xml
        End Enum

        Private mConnectionType As ConnectionType

        ''' <summary>
        ''' Shared by all instances. While it is Nothing, LogDeadlock writes nothing and also skips
        ''' its retry wait.
        ''' </summary>
        Private Shared mLogFileFolder As String

        ''' <summary>
        ''' Taken from the constructor. False makes LogDeadlock return at once, so a deadlock retry
        ''' then follows without any wait.
        ''' </summary>
        Private mblnLogDeadlock As Boolean = True
        ''' <summary>
        ''' Seconds, as SqlCommand.CommandTimeout takes them, so 1800 is half an hour.
        ''' </summary>
        Private mintCommandTimeout As Integer = 1800

        ''' <summary>
        ''' Three states: Nothing means not yet decided. CheckForWebServiceCompression fills it in
        ''' from the first service it sees, and after that every instance reuses the value.
        ''' </summary>
        Private Shared mUseWebServiceCompression As Nullable(Of Boolean) = Nothing

        Public Shared Property LogFileFolder As String
            Get
                Return mLogFileFolder
            End Get
            Set(value As String)
                mLogFileFolder = value
            End Set
        End Property

        ''' <summary>
        ''' A caller may preset True or False here. A non-Nothing value means
        ''' CheckForWebServiceCompression neither asks the service nor installs its certificate
        ''' callback.
        ''' </summary>
        Public Shared Property UseWebServiceCompression As Nullable(Of Boolean)
            Get
                Return mUseWebServiceCompression
            End Get
            Set(value As Nullable(Of Boolean))
                mUseWebServiceCompression = value
            End Set
        End Property

        ' Default the CommandTimeout to a huge number, so that default behaviour
        ' is for this property to play no part in timeout behaviour
        Public Property CommandTimeout() As Integer
            Get
                Return mintCommandTimeout
            End Get
            Set(ByVal Value As Integer)
                ' A new value reaches the command when Execute next runs, because Execute copies
                ' it onto the command again before each call.
                mintCommandTimeout = Value
            End Set
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' This creates the database connection for a stored procedure call.
        ''' </summary>
        ''' <param name="tstrName">Stored procedure name.</param>
        ''' <param name="tstrConnectString">Connection string.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal tstrName As String, ByVal tstrConnectString As String, Optional ByVal tblnLogDeadlock As Boolean = True)
            MyBase.New()

            ' mstrConnectString keeps the caller's string as given; the built-in default below
            ' replaces only the local copy used for mode detection and for opening the connection.
            Try
                mConnectionType = ConnectionType.SQLConnection
                mstrConnectString = tstrConnectString
                mblnLogDeadlock = tblnLogDeadlock

                ' VB string comparison treats Nothing as equal to "", so a Nothing argument also
                ' gets this local-server, Windows-authenticated default.
                If tstrConnectString = "" Then tstrConnectString = "Data Source=(local);Integrated Security=SSPI;Connect Timeout=60;Initial Catalog=lorvivia"

                If tstrConnectString.IndexOf("http") <> -1 Then mConnectionType = ConnectionType.WSConnection

                Try
                    If mConnectionType = ConnectionType.SQLConnection Then
                        mobjConnection = New SqlConnection(tstrConnectString)

                        Try
                            ' Opening happens here, before any parameter is added, so a bad server
                            ' or login fails at construction rather than at Execute.
                            mobjConnection.Open()
                        Catch ex As SqlException
                            ' Error 4060 is turned into one of two plain messages by checking the
                            ' catalog through master. Any other SqlException is logged and
                            ' rethrown unchanged.
                            If ex.Number = 4060 Then
                                If Not DatabaseExists(tstrConnectString) Then
                                    Throw New Exception("Cannot open the database.  Database does not exist.")
                                Else
                                    ' DatabaseExists returns True whenever its own check throws,
                                    ' so an unreachable server also ends up with this login
                                    ' message.
                                    Throw New Exception("Cannot open the database.  Login fails.")
                                End If
                            Else
                                [Global].Log(ex.Message, "Database.New()")
                                Throw ex
                            End If
                        End Try

                        ' The command is created only after the open succeeds. If opening threw,
                        ' mobjCommand stays Nothing and the outer handler's Dispose just closes
                        ' and disposes the connection.
                        mobjCommand = New SqlCommand
                        mobjCommand.Connection = mobjConnection
                        mobjCommand.CommandType = CommandType.StoredProcedure
                        mobjCommand.CommandText = tstrName
                        mobjCommand.CommandTimeout = Me.mintCommandTimeout

                    Else

                        ' In web-service mode no connection is made. The procedure name becomes
                        ' the first child of the <Command> root, and later Add calls append
                        ' <Parameter> siblings after it.
                        Dim oXMLElement As XmlElement
                        oXML = New XmlDocument
                        oXMLElement = oXML.CreateElement("Command")
                        oXML.AppendChild(oXMLElement)

                        ' Add the name
                        oElement = oXML.CreateElement("Procedure")
                        oAttribute = oXML.CreateAttribute("Name")
                        oAttribute.Value = tstrName
                        oElement.Attributes.Append(oAttribute)
                        oXML.DocumentElement.AppendChild(oElement)

                    End If
                Catch ex As Exception
                    [Global].Log(ex.Message, "Database.New()")
                    Throw ex
                End Try
            Catch ex As Exception
                ' Any failure, logged or not, releases whatever connection was created before the
                ' exception leaves the constructor.
                Me.Dispose()
                Throw ex
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Clean up on disposal.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Sub Dispose()
            ' Does nothing when no SqlConnection exists, as in web-service mode or when
            ' construction failed before creating it, or when the connection is flagged as
            ' external.
            If mobjConnection Is Nothing = False And Me.mblnExternalConnection = False Then
                Try
                    If mobjCommand Is Nothing = False Then
                        mobjCommand.Dispose()
                        mobjCommand = Nothing
                    End If

                    ' Errors from disposing the command or closing are logged and not rethrown;
                    ' the Finally still disposes the connection and clears the field.
                    mobjConnection.Close()

                Catch ex As Exception
                    [Global].Log(ex.Message, "Database.Dispose()")

                Finally
                    If mConnectionType = ConnectionType.SQLConnection Then
                        mobjConnection.Dispose()
                        mobjConnection = Nothing
                    End If
                End Try
            End If
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a bit.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="ablnValue">Parameter boolean value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal ablnValue As Boolean)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    ' CType(True, Integer) is -1 in VB, so the Bit parameter receives -1 for True
                    ' and 0 for False.
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.Bit)
                    objParameter.Value = CType(ablnValue, Integer)
                Else
                    ' Math.Abs turns VB's True value of -1 into 1, so the service receives "1" or
                    ' "0".
                    AddXmlParameter(astrName, Math.Abs(CType(ablnValue, Integer)).ToString, "Boolean")
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a date.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="adtmValue">Parameter date value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal adtmValue As Date)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.DateTime)
                    ' The SQL path passes the Date value itself; the web-service path below sends
                    ' Date.ToString, whose text follows the current culture's date format.
                    objParameter.Value = adtmValue
                Else
                    AddXmlParameter(astrName, adtmValue.ToString, "Date")
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a GUID.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="aGUID">Parameter GUID value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal aGUID As Guid)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.UniqueIdentifier)
                    objParameter.Value = aGUID
                Else
                    ' Guid.ToString gives the 36-character hyphenated form.
                    AddXmlParameter(astrName, aGUID.ToString, "GUID")
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a integer.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="aintValue">Parameter integer value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal aintValue As Integer)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.Int)
                    ' Unlike the string overloads, this overload always adds the parameter; there
                    ' is no value that is skipped.
                    objParameter.Value = aintValue
                Else
                    AddXmlParameter(astrName, aintValue.ToString, "Integer")
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a double.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="adblValue">Parameter double value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal adblValue As Double)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.Float)
                    objParameter.Value = adblValue
                Else
                    ' Double.ToString follows the current culture, so the decimal separator in the
                    ' sent text may be a comma on some systems.
                    AddXmlParameter(astrName, adblValue.ToString, "Double")
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a string.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="astrValue">Parameter string value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal astrValue As String)
            Dim objParameter As SqlParameter

            Try
                ' A Nothing value adds no parameter at all in either mode, so the procedure is
                ' called as if the argument were omitted.
                If astrValue Is Nothing = False Then
                    If mConnectionType = ConnectionType.SQLConnection Then
                        ' The parameter is sized to the actual length: up to 8000 characters uses
                        ' NVarChar of that size (12 characters gives size 12, an empty string size
                        ' 0), and longer text uses NText.
                        If astrValue.Length >= 0 AndAlso astrValue.Length <= 8000 Then
                            objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.NVarChar, astrValue.Length)
                        Else
                            objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.NText, astrValue.Length)
                        End If
                        objParameter.Value = astrValue
                    Else
                        AddXmlParameter(astrName, astrValue, "String")
                    End If
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.Add()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is a string, but is encoded as a varchar so it can't be unicode.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="astrValue">Parameter string value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub AddVarchar(ByVal astrName As String, ByVal astrValue As String)
            Dim objParameter As SqlParameter

            Try
                ' Same Nothing rule and sizing as the NVarChar overload, but with VarChar and
                ' Text, so the value is sent as non-Unicode. In web-service mode it sends type
                ' "String" exactly as Add does.
                If astrValue Is Nothing = False Then
                    If mConnectionType = ConnectionType.SQLConnection Then
                        If astrValue.Length >= 0 AndAlso astrValue.Length <= 8000 Then
                            objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.VarChar, astrValue.Length)
                        Else
                            objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.Text, astrValue.Length)
                        End If
                        objParameter.Value = astrValue
                    Else
                        AddXmlParameter(astrName, astrValue, "String")
                    End If
                End If
            Catch ex As Exception
                [Global].Log(ex.Message, "Database.AddVarchar()")
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a parameter that is an object.
        ''' </summary>
        ''' <param name="astrName">Parameter name.</param>
        ''' <param name="aobjBuffer">Parameter object value.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Add(ByVal astrName As String, ByVal aobjBuffer() As Byte)
            Dim objParameter As SqlParameter

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    ' Image is used for every length, sized to the buffer. A Nothing buffer fails
                    ' at .Length, and this overload rethrows without the log call the others make.
                    objParameter = mobjCommand.Parameters.Add(astrName, SqlDbType.Image, aobjBuffer.Length)
                    objParameter.Value = aobjBuffer
                Else
                    ' The service receives the bytes as Base64 text; three bytes, for example,
                    ' become four characters.
                    AddXmlParameter(astrName, Convert.ToBase64String(aobjBuffer), "ByteArray")
                End If
            Catch ex As Exception
                Throw ex
            Finally
                objParameter = Nothing
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs the underlying database call.
        ''' </summary>
        ''' <param name="aintResultType">Specifies whether we expect a scalar value or a result set.</param>
        ''' -----------------------------------------------------------------------------
        Public Function Execute(ByVal aintResultType As ResultType, Optional ByVal ablnTransaction As Boolean = False, Optional ByVal ablnReturnRecords As Boolean = True) As Object
            Dim objDataReader As SqlDataReader = Nothing
            Dim objResult As Object
            Dim objTransaction As SqlTransaction = Nothing
            Dim objMISRemoteConnection As SelvaTo.StruMISRemoteConnection
            Dim strTemp As String = ""
            Dim objResultset As DataSet
            Dim objDataAdapter As SqlDataAdapter

            objResult = Nothing
            objDataAdapter = Nothing

            Try
                If mConnectionType = ConnectionType.SQLConnection Then
                    ' Re-applying the timeout here lets a CommandTimeout set after construction
                    ' take effect for this call.
                    mobjCommand.CommandTimeout = Me.mintCommandTimeout
                    If ablnTransaction Then
                        objTransaction = mobjConnection.BeginTransaction
                        mobjCommand.Transaction = objTransaction
                        ' Inside a transaction the timeout is set to 0, which SqlCommand treats as
                        ' no limit, overriding CommandTimeout for this call.
                        mobjCommand.CommandTimeout = 0
                    End If
                Else
                    ' In web-service mode the outgoing command XML is written to the debug output
                    ' before it is sent.
                    Debug.Write(oXML.InnerXml)
                End If

                Select Case aintResultType
                    Case ResultType.DataReader
                        If mConnectionType = ConnectionType.SQLConnection Then
                            Try
                                ' CloseConnection ties the connection's lifetime to the returned
                                ' reader. The Finally skips disposal when the result is a reader,
                                ' so the caller must close it to release the connection.
                                objResult = mobjCommand.ExecuteReader(CommandBehavior.CloseConnection)
                            Catch ex As Exception
                                ' A deadlock is recognised by the first error's number. The call
                                ' is retried exactly once after LogDeadlock, which normally waits
                                ' five seconds; if the retry fails too, that exception goes to the
                                ' outer handler.
                                If TypeOf (ex) Is SqlException _
                                        AndAlso CType(ex, SqlException).Errors.Count > 0 _
                                        AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                                    ' Deadlock
                                    LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                                    objResult = mobjCommand.ExecuteReader(CommandBehavior.CloseConnection)
                                Else
                                    If TypeOf (ex) Is SqlException Then
                                        ' Other SqlExceptions are written to the same log before
                                        ' being rethrown. There is no wait unless their message
                                        ' contains "deadlock".
                                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, pEnableThreadSleep:=False)
                                        Throw (ex)
                                    Else
                                        Throw (ex)
                                    End If
                                End If
                            End Try
                        Else
                            ' Web-service mode has no reader path, so this case always throws
                            ' there.
                            Throw New System.Exception("Sorry you can not peform a DataReader via a Web Service as this feature has not been implemented.")
                        End If

                    Case ResultType.DataSet
                        If mConnectionType = ConnectionType.SQLConnection Then
                            objDataAdapter = New SqlDataAdapter
                            objResultset = New DataSet
                            objDataAdapter.SelectCommand = mobjCommand

                            If Not ablnReturnRecords Then
                                ' Asks the adapter for startRecord 0 and maxRecords 0 into a table
                                ' named "temp". This path has no deadlock retry.
                                objDataAdapter.Fill(objResultset, 0, 0, "temp")
                            Else
                                Try
                                    objDataAdapter.Fill(objResultset)
                                Catch ex As Exception
                                    If TypeOf (ex) Is SqlException _
                                            AndAlso CType(ex, SqlException).Errors.Count > 0 _
                                            AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                                        ' Deadlock
                                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                                        objDataAdapter.Fill(objResultset)
                                    Else
                                        If TypeOf (ex) Is SqlException Then
                                            LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, pEnableThreadSleep:=False)
                                            Throw (ex)
                                        Else
                                            Throw (ex)
                                        End If
                                    End If
                                End Try
                            End If

                            objDataAdapter = Nothing

                            ' Returned below, after the commit. The filled DataSet does not
                            ' depend on the connection that the Finally block closes.
                            objResult = objResultset
                        Else

                            ' The service proxy's Url is the connection string as the caller
                            ' passed it. The optional web proxy, and its credentials when a user
                            ' name is set, come from the [Shared] settings.
                            objMISRemoteConnection = New SelvaTo.StruMISRemoteConnection()
                            objMISRemoteConnection.Url = mstrConnectString

                            If [Shared].UseProxy Then
                                Dim theProxy As New WebProxy([Shared].ProxyServer)
                                If Not [Shared].ProxyUsername = String.Empty Then
                                    Dim myCredentials As New NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                                    theProxy.Credentials = myCredentials
                                End If
                                objMISRemoteConnection.Proxy = theProxy
                            End If
                            ' Must run before the flag is read below, because it turns a Nothing
                            ' flag into True or False.
                            CheckForWebServiceCompression(objMISRemoteConnection)

                            If UseWebServiceCompression Then
                                Dim bytSerializedDataSet As Byte()
                                ' Compressed mode sends the compressed command XML and receives
                                ' the DataSet as bytes, which Compression rebuilds into a DataSet.
                                bytSerializedDataSet = objMISRemoteConnection.ExecuteCompressedDataSet(Compression.Compress(oXML.InnerXml))
                                objResultset = Compression.DeCompressToDataSet(bytSerializedDataSet)
                            Else
                                objResultset = objMISRemoteConnection.ExecuteUnCompressedDataSet(oXML.InnerXml)
                            End If
                            ' Web-service results return straight from their branch, so the commit
                            ' after the Select is never reached in this mode.
                            Return objResultset
                        End If
                    Case ResultType.Scalar
                        If mConnectionType = ConnectionType.SQLConnection Then
                            Try
                                ' Same one-retry deadlock handling as the reader branch;
                                ' ExecuteScalar yields the first column of the first row.
                                objResult = mobjCommand.ExecuteScalar
                            Catch ex As Exception
                                If TypeOf (ex) Is SqlException _
                                        AndAlso CType(ex, SqlException).Errors.Count > 0 _
                                        AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                                    ' Deadlock
                                    LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                                    objResult = mobjCommand.ExecuteScalar
                                Else
                                    If TypeOf (ex) Is SqlException Then
                                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, pEnableThreadSleep:=False)
                                        Throw (ex)
                                    Else
                                        Throw (ex)
                                    End If
                                End If
                            End Try
                        Else

                            objMISRemoteConnection = New SelvaTo.StruMISRemoteConnection()
                            objMISRemoteConnection.Url = mstrConnectString

                            If [Shared].UseProxy Then
                                Dim theProxy As New WebProxy([Shared].ProxyServer)
                                If Not [Shared].ProxyUsername = String.Empty Then
                                    Dim myCredentials As New NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                                    theProxy.Credentials = myCredentials
                                End If
                                objMISRemoteConnection.Proxy = theProxy
                            End If
                            CheckForWebServiceCompression(objMISRemoteConnection)

                            If UseWebServiceCompression Then
                                ' Unlike the Xml branch, the compressed scalar reply is returned
                                ' as the service gives it, with no decompression step.
                                Return objMISRemoteConnection.ExecuteCompressedScalar(Compression.Compress(oXML.InnerXml))
                            Else
                                Return objMISRemoteConnection.ExecuteUnCompressedScalar(oXML.InnerXml)
                            End If
                        End If
                    Case ResultType.Xml
                        If mConnectionType = ConnectionType.SQLConnection Then
                            Try
                                ' No CloseConnection here: the reader is drained and closed below,
                                ' and the Finally then closes the connection.
                                objDataReader = mobjCommand.ExecuteReader
                            Catch ex As Exception
                                If TypeOf (ex) Is SqlException _
                                        AndAlso CType(ex, SqlException).Errors.Count > 0 _
                                        AndAlso CType(ex, SqlException).Errors(0).Number = 1205 Then
                                    ' Deadlock
                                    LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message)
                                    objDataReader = mobjCommand.ExecuteReader
                                Else
                                    If TypeOf (ex) Is SqlException Then
                                        LogDeadlock(CType(ex, SqlException).Number, CType(ex, SqlException).ErrorCode, ex.Message, pEnableThreadSleep:=False)
                                        Throw (ex)
                                    Else
                                        Throw (ex)
                                    End If
                                End If
                            End Try

                            ' Read the rows from the reader and place them onto the Stream.
                            Do While objDataReader.Read
                                ' Only column 0 of each row is read, and the rows are joined in
                                ' order with no separator, so output split over several rows is
                                ' rebuilt as one string.
                                strTemp += objDataReader.Item(0).ToString()
                            Loop

                            objDataReader.Close()

                            ' An empty m_XMLRootTag returns the joined text unwrapped. Otherwise,
                            ' rows "<a/>" and "<b/>" with the default tag give
                            ' "<root><a/><b/></root>".
                            If m_XMLRootTag.Length > 0 Then
                                strTemp = "<" & m_XMLRootTag & ">" & strTemp & "</" & m_XMLRootTag & ">"
                            End If
                            ' Send back the data
                            objResult = strTemp
                        Else

                            objMISRemoteConnection = New SelvaTo.StruMISRemoteConnection()
                            objMISRemoteConnection.Url = mstrConnectString

                            If [Shared].UseProxy Then
                                Dim theProxy As New WebProxy([Shared].ProxyServer)
                                If Not [Shared].ProxyUsername = String.Empty Then
                                    Dim myCredentials As New NetworkCredential([Shared].ProxyUsername, [Shared].ProxyPassword, [Shared].ProxyDomain)
                                    theProxy.Credentials = myCredentials
                                End If
                                objMISRemoteConnection.Proxy = theProxy
                            End If
                            CheckForWebServiceCompression(objMISRemoteConnection)

                            If UseWebServiceCompression Then
                                ' The compressed reply is expanded back to a string; the
                                ' uncompressed call returns the service's string directly.
                                Return Compression.DeCompressToString(objMISRemoteConnection.ExecuteCompressedXML(Compression.Compress(oXML.InnerXml)))
                            Else
                                Return objMISRemoteConnection.ExecuteUnCompressedXML(oXML.InnerXml)
                            End If
                        End If
                End Select
                If ablnTransaction Then
                    ' Commit happens only after the result is fully built, so a fill or read
                    ' failure reaches the Catch and rolls back instead.
                    objTransaction.Commit()
                End If

                Return objResult
            Catch ex As SoapException
                'Have to do this to pass the SQL error back to the user.
                'A windows update changed the order of error messages, as a result SqlException was not in message
                Dim arrTempData As String() = ex.Message.Split("¦"c)

                ' The service message holds fields separated by "¦". With no separator, the
                ' exception is logged and rethrown as is. Otherwise the fourth field becomes the
                ' message of a new exception wrapping the SoapException; for example
                ' "a¦b¦c¦Invalid name¦d" gives "Invalid name".
                If arrTempData.Length = 1 Then
                    'SqlException text not found
                    [Global].Log(ex.Message, "Database.Execute()")
                    Throw ex
                Else
                    Dim strExMessage As String = arrTempData(3)
                    Throw New System.Exception(strExMessage, ex)
                End If

            Catch ex As Exception
                If ablnTransaction Then
                    ' Rolls back only when this call asked for a transaction.
                    objTransaction.Rollback()
                End If
                [Global].Log(ex.Message, "Database.Execute()")
                ' A SqlException whose message ends in "]" and contains " ~[" is rethrown as
                ' SQLExceptionWithErrorCode. Its message is cut at the last " ~[", so "Value
                ' rejected ~[77]" becomes "Value rejected", and the original exception is passed
                ' along.
                If TypeOf (ex) Is SqlException AndAlso ex.Message.EndsWith("]") AndAlso ex.Message.Contains(" ~[") Then
                    ' SQL Exceptions with error code in message body
                    Throw New SQLExceptionWithErrorCode(ex.Message.Substring(0, ex.Message.LastIndexOf(" ~[")), CType(ex, SqlException))
                Else
                    Throw (ex)
                End If
            Finally
                ' The command and connection are disposed after every SQL call, so each instance
                ' serves exactly one Execute. A returned DataReader keeps the connection open
                ' until the caller closes the reader.
                If mConnectionType = ConnectionType.SQLConnection AndAlso Not TypeOf objResult Is SqlDataReader Then
                    ' This also runs after a failure, when objResult is still Nothing. A reader
                    ' left open by a failed Xml read is closed last.
                    mobjCommand.Dispose()
                    mobjConnection.Close()
                    mobjConnection.Dispose()
                    If objDataReader Is Nothing = False Then
                        If objDataReader.IsClosed = False Then objDataReader.Close()
                        objDataReader = Nothing
                    End If
                End If

            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs the underlying database call.
        ''' </summary>
        ''' <param name="aobjOutputStream">Specifies the output stream.</param>
        ''' -----------------------------------------------------------------------------
        Public Sub Execute(ByRef aobjOutputStream As Stream)
            ' Writes column 0 of every row into the caller's stream. It uses the connection the
            ' constructor opened, so it serves SQL mode only, has no deadlock retry, and leaves
            ' the command and connection for Dispose.
            Dim objDataReader As SqlDataReader = Nothing
            Dim intFromIndex As Integer
            Dim intBytesRead As Integer
            ' VB array bounds are inclusive, so this buffer has 513 elements, while each read asks
            ' for at most 512.
            Dim bytDownloadBuffer(512) As Byte

            Try
                ' Select chunklets of data into the reader.
                objDataReader = mobjCommand.ExecuteReader(CommandBehavior.SequentialAccess)

                ' Read the rows from the reader and place them onto the Stream.
                Do While objDataReader.Read
                    ' SequentialAccess lets GetBytes read the value piece by piece at rising
                    ' offsets. For a 1300-byte value the reads return 512, 512 and 276 bytes, and
                    ' the read at offset 1536 returns 0, ending that row.
                    intFromIndex = 0
                    intBytesRead = CType(objDataReader.GetBytes(0, intFromIndex, bytDownloadBuffer, 0, 512), Integer)

                    Do While intBytesRead > 0
                        ' Values from successive rows are written back to back with no separator,
                        ' so the stream holds their concatenation.
                        aobjOutputStream.Write(bytDownloadBuffer, 0, intBytesRead)
                        intFromIndex = intFromIndex + 512
                        intBytesRead = CType(objDataReader.GetBytes(0, intFromIndex, bytDownloadBuffer, 0, 512), Integer)
                    Loop
                Loop

                objDataReader.Close()
            Catch ex As Exception
                Throw ex
            Finally
                If mConnectionType = ConnectionType.SQLConnection Then
                    If objDataReader Is Nothing = False Then
                        If objDataReader.IsClosed = False Then objDataReader.Close()
                        objDataReader = Nothing
                    End If
                End If
            End Try
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Performs the underlying database call.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function Execute() As Byte()
            ' Same chunked read as the stream overload, but collected in memory and returned as
            ' one array. Like that overload, it leaves the connection open for Dispose.
            Dim objDataReader As SqlDataReader = Nothing
            Dim objStreamOut As New MemoryStream()
            Dim intFromIndex As Integer
            Dim intBytesRead As Integer
            Dim bytDownloadBuffer(512) As Byte

            Try
                ' Select chunklets of data into the reader.
                mobjCommand.CommandTimeout = 0
                objDataReader = mobjCommand.ExecuteReader(CommandBehavior.SequentialAccess)

                ' Read the rows from the reader and place them onto the Stream.
                Do While objDataReader.Read
                    ' Each row restarts at offset 0, so the bytes of all rows are appended in row
                    ' order.
                    intFromIndex = 0
                    intBytesRead = CType(objDataReader.GetBytes(0, intFromIndex, bytDownloadBuffer, 0, 512), Integer)

                    Do While intBytesRead > 0
                        objStreamOut.Write(bytDownloadBuffer, 0, intBytesRead)
                        intFromIndex = intFromIndex + 512
                        intBytesRead = CType(objDataReader.GetBytes(0, intFromIndex, bytDownloadBuffer, 0, 512), Integer)
                    Loop
                Loop

                objDataReader.Close()
                ' ToArray holds only the bytes written.
                Return objStreamOut.ToArray
            Catch ex As Exception
                Throw ex
            Finally
                If mConnectionType = ConnectionType.SQLConnection Then
                    If objDataReader Is Nothing = False Then
                        If objDataReader.IsClosed = False Then objDataReader.Close()
                        objDataReader = Nothing
                    End If
                End If
            End Try
        End Function

        ''' <summary>
        ''' Appends one &lt;Parameter&gt; element after the earlier children of &lt;Command&gt;, so
        ''' the service receives parameters in the order they were added. XmlDocument escapes the
        ''' attribute values when the document is serialised.
        ''' </summary>
        Private Sub AddXmlParameter(ByVal tstrName As String, ByVal tstrValue As String, ByVal tstrType As String)
            oElement = oXML.CreateElement("Parameter")
            oAttribute = oXML.CreateAttribute("Name")
            oAttribute.Value = tstrName
            oElement.Attributes.Append(oAttribute)
            oAttribute = oXML.CreateAttribute("Type")
            oAttribute.Value = tstrType
            oElement.Attributes.Append(oAttribute)
            oAttribute = oXML.CreateAttribute("Value")
            oAttribute.Value = tstrValue
            oElement.Attributes.Append(oAttribute)
            oXML.DocumentElement.AppendChild(oElement)
        End Sub

        Private Function GetDatabaseFromConnectString(ByVal pConnectionString As String) As String
            Dim intPosStart, intPosEnd, intLength As Integer
            ' 16 is the length of "Initial Catalog=". The search is case-sensitive, so only that
            ' exact spelling is found. For "Data Source=x;Initial Catalog=lorvivia;..." this
            ' returns "lorvivia".
            intPosStart = pConnectionString.IndexOf("Initial Catalog=") + 16
            ' The name ends at the next ";" after it, or at the end of the string when the catalog
            ' is the last setting; "Data Source=x;Initial Catalog=abc" returns "abc".
            If pConnectionString.IndexOf(";", intPosStart) > 0 Then
                intPosEnd = pConnectionString.IndexOf(";", intPosStart)
            Else
                intPosEnd = pConnectionString.Length
            End If
            intLength = intPosEnd - intPosStart
            Return pConnectionString.Substring(intPosStart, intLength)
        End Function

        ''' <summary>
        ''' Tells the constructor whether a 4060 failure comes from a missing database rather than a
        ''' rejected login. Any exception, including failing to reach the server, yields True.
        ''' </summary>
        Private Function DatabaseExists(ByVal pConnectionString As String) As Boolean

            Dim pSqlConnection As New System.Data.SqlClient.SqlConnection()
            Dim objDataAdapter As SqlDataAdapter
            Dim pSqlCommand As SqlCommand
            Dim pSqlDataSet As New DataSet
            Dim strDatabase As String = GetDatabaseFromConnectString(pConnectionString)

            Try
                objDataAdapter = New SqlDataAdapter
                pSqlCommand = New SqlCommand()

                ' Keeps the same server and credentials but points the connection at master. The
                ' text replaced is exactly what GetDatabaseFromConnectString took from this same
                ' string.
                pConnectionString = pConnectionString.Replace("Initial Catalog=" & strDatabase, "Initial Catalog=Master")
                pSqlConnection.ConnectionString = pConnectionString

                pSqlConnection.Open()

                With pSqlCommand
                    .Connection = pSqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = "select * from SysDatabases WHERE Name = @Name"
                    .Parameters.AddWithValue("@Name", strDatabase)
                End With

                objDataAdapter.SelectCommand = pSqlCommand
                objDataAdapter.Fill(pSqlDataSet)

                ' A row with that name means the database exists, so the earlier failure is
                ' treated as a login problem.
                If pSqlDataSet.Tables(0).Rows.Count = 0 Then
                    Return False
                End If
                Return True

            Catch ex As Exception
                Return True
            Finally
                pSqlConnection.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Appends one tab-separated line to SQLException.Log in LogFileFolder, writing a header
        ''' first when the file is new, then may pause before the caller's retry. Every exception
        ''' inside is swallowed, so logging never replaces the SQL error being handled.
        ''' </summary>
        Private Sub LogDeadlock(ByVal pErrorNumber As Integer, ByVal pErrorCode As Integer, ByVal pErrorText As String, _
                Optional ByVal pEnableThreadSleep As Boolean = True)
            Try
                ' Both early returns also skip the sleep below, so with logging off or no folder
                ' set, a deadlock retry runs immediately.
                If mblnLogDeadlock = False Then Return

                If LogFileFolder Is Nothing Then
                    Return
                End If
                Dim strFileName As String = IO.Path.Combine(LogFileFolder, cDeadLockFileName)
                Dim blnFileAlreadyExists As Boolean = False
                If IO.File.Exists(strFileName) Then blnFileAlreadyExists = True

                Dim lSW As New StreamWriter(strFileName, True)

                If blnFileAlreadyExists = False Then
                    lSW.WriteLine("Date and Time   " & _
                            vbTab & "Error Number" & _
                            vbTab & vbTab & "Error Code" & _
                            vbTab & "SQL Command" & _
                            vbTab & "Error Text")
                End If

                ' "hh" is the 12-hour clock with no AM/PM marker, so entries from morning and
                ' evening show the same hour text.
                lSW.WriteLine(Date.Now.ToString("yyyy-MM-dd hh:mm") & vbTab & _
                        pErrorNumber.ToString & vbTab & _
                        pErrorCode.ToString & vbTab & _
                        mobjCommand.CommandText & vbTab & _
                        pErrorText)

                lSW.Close()

                ' Only for a deadlock on it's first try, and when told to enable the thread sleep by the calling method - typically for 
                ' an SqlException that is not a deadlock, there should be NO sleep 
                '
                If pEnableThreadSleep OrElse pErrorText.Contains("deadlock") Then
                    ' The wait also happens when the message contains the lowercase word
                    ' "deadlock", even if the caller turned sleeping off.
                    System.Threading.Thread.Sleep(cDeadLockRetryWait)
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' While the shared flag is Nothing, installs the certificate callback on
        ''' ServicePointManager, which is static and so affects all later HTTPS requests, and reads
        ''' UseCompression from the proxy. A Nothing answer becomes False, so later calls find a
        ''' value and do nothing.
        ''' </summary>
        Private Sub CheckForWebServiceCompression(ByVal pobjWS As SelvaTo.StruMISRemoteConnection)
            If UseWebServiceCompression Is Nothing Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
                UseWebServiceCompression = pobjWS.UseCompression
            End If
            If UseWebServiceCompression Is Nothing Then
                UseWebServiceCompression = False
            End If
        End Sub

        Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
            ' Accepts the server certificate only when SslPolicyErrors is None; any policy error
            ' rejects the connection.
            Return (sslPolicyErrors = SslPolicyErrors.None)
        End Function

    End Class

End Namespace
