Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
''' <summary>
''' Main object that will be referred to as oScript within the transaction interface VBScripts
''' </summary>
Public Class TransactionInterfaceScriptObject

#Region "Member Variables"

    Private m_objBusinessObject As TransactionInterface
    Private m_UserName As String
    Private m_ConnectString As String
    ''' <summary>
    ''' The first log insert passes Nothing. Later inserts pass back whatever name the previous
    ''' insert returned.
    ''' </summary>
    Private m_Name As String = Nothing
    Private m_TransactionInterfaceID As Integer
    Private m_TransactionInterfaceTypeID As enuInterfaceType
    Private m_FolderName As String
    Private m_ApplicationFileName As String
    Private m_ExecutableFile As String
    Private m_FileUserName As String
    Private m_Password As String
    Private m_Data As DataSet
    Private m_Progress As Object
    Private m_ImportFileName As String
    Private m_ReferenceID As Integer
    Private m_ReferenceName As String
    Private m_ReferenceID2 As Integer
    ''' <summary>
    ''' Once a failure is logged, this stays True for the life of the object.
    ''' </summary>
    Private m_Failed As Boolean = False

#End Region

    ''' <summary>
    ''' Enumeration of all the Interface types
    ''' </summary>
    Public Enum enuInterfaceType
        ''' <summary>
        ''' These values are compared with the type ID given to the constructors, so they must match
        ''' what callers pass.
        ''' </summary>
        PurchaseInvoiceExport = 1
        SalesInvoiceExport = 2
        EmployeeTimesheetExport = 3
        PurchaseOrderExport = 4
        PurchaseOrderEDIExport = 5
        PurchaseOrderEDIImport = 6
        RollReferenceEDIImport = 7
        SDS2ModelStatusExport = 8
    End Enum

    Private Enum enuLogType
        Success = 1
        ''' <summary>
        ''' Only this value sets Failed.
        ''' </summary>
        Failure = 2
        Information = 3
    End Enum

    ''' <summary>
    ''' Create a script object for an export interface
    ''' </summary>
    ''' <param name="pUserName">Name of user executing the script</param>
    ''' <param name="pConnectString">Database connection details</param>
    ''' <param name="pTransactionInterfaceID">Integer representing the record in the TransactionInterface table that the script is going to execute</param>
    ''' <param name="pTransactionInterfaceTypeID">Integer representing the TransactionInterfaceType record</param>
    Public Sub New(ByVal pUserName As String, _
                    ByVal pConnectString As String, _
                    ByVal pTransactionInterfaceID As Integer, _
                    ByVal pTransactionInterfaceTypeID As Integer, _
                    ByVal pProgress As Object, _
                    ByVal pApplicationFileName As String, _
                    ByVal pFolder As String, _
                    ByVal pExecutableFile As String, _
                    ByVal pFileUserName As String, _
                    ByVal pPassword As String)

        MyBase.New()

        m_UserName = pUserName
        m_ConnectString = pConnectString
        m_TransactionInterfaceID = pTransactionInterfaceID
        ' The Integer is converted to the enum without a range check. Unknown values reach the
        ' Case Else branches.
        m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
        ApplicationFileName = pApplicationFileName
        FolderName = pFolder
        ExecutableFile = pExecutableFile
        ' The UserName property holds the file user name. The database user stays in m_UserName.
        UserName = pFileUserName
        Password = pPassword
        m_Progress = pProgress
        m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)

    End Sub

    ''' <summary>
    ''' Create a script object for an export interface
    ''' </summary>
    ''' <param name="pUserName">Name of user executing the script</param>
    ''' <param name="pConnectString">Database connection details</param>
    ''' <param name="pTransactionInterfaceID">Integer representing the record in the TransactionInterface table that the script is going to execute</param>
    ''' <param name="pTransactionInterfaceTypeID">Integer representing the TransactionInterfaceType record</param>
    Public Sub New(ByVal pUserName As String, _
                    ByVal pConnectString As String, _
                    ByVal pTransactionInterfaceID As Integer, _
                    ByVal pTransactionInterfaceTypeID As Integer, _
                    ByVal pApplicationFileName As String, _
                    ByVal pFolder As String, _
                    ByVal pExecutableFile As String, _
                    ByVal pFileUserName As String, _
                    ByVal pPassword As String)

        MyBase.New()

        m_UserName = pUserName
        m_ConnectString = pConnectString
        m_TransactionInterfaceID = pTransactionInterfaceID
        m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
        ApplicationFileName = pApplicationFileName
        FolderName = pFolder
        ExecutableFile = pExecutableFile
        UserName = pFileUserName
        Password = pPassword
        m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)

    End Sub

    ''' <summary>
    ''' Create a script object for an import interface
    ''' </summary>
    ''' <param name="pUserName">Name of user executing the script</param>
    ''' <param name="pConnectString">Database connection details</param>
    ''' <param name="pTransactionInterfaceID">Integer representing the record in the TransactionInterface table that the script is going to execute</param>
    ''' <param name="pTransactionInterfaceTypeID">Integer representing the TransactionInterfaceType record</param>
    Public Sub New(ByVal pUserName As String, _
                    ByVal pConnectString As String, _
                    ByVal pTransactionInterfaceID As Integer, _
                    ByVal pTransactionInterfaceTypeID As Integer, _
                    ByVal pFolder As String, _
                    ByVal pImportFileName As String, _
                    ByVal pFileUserName As String, _
                    ByVal pPassword As String)

        MyBase.New()

        m_UserName = pUserName
        m_ConnectString = pConnectString
        m_TransactionInterfaceID = pTransactionInterfaceID
        m_TransactionInterfaceTypeID = pTransactionInterfaceTypeID
        FolderName = pFolder
        ImportFileName = pImportFileName
        UserName = pFileUserName
        Password = pPassword
        m_objBusinessObject = New TransactionInterface(m_UserName, m_ConnectString)

    End Sub

#Region "Properties"

    Public ReadOnly Property Failed() As Boolean
        Get
            Return m_Failed
        End Get
    End Property

    Public Property LogName() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property ExecutableFile() As String
        Get
            Return m_ExecutableFile
        End Get
        Set(ByVal Value As String)
            m_ExecutableFile = Value
        End Set
    End Property

    Public Property FolderName() As String
        Get
            Return m_FolderName
        End Get
        Set(ByVal Value As String)
            m_FolderName = Value
        End Set
    End Property

    Public Property ImportFileName() As String
        Get
            Return m_ImportFileName
        End Get
        Set(ByVal Value As String)
            m_ImportFileName = Value
        End Set
    End Property

    Public Property ReferenceID() As Integer
        Get
            Return m_ReferenceID
        End Get
        Set(ByVal Value As Integer)
            m_ReferenceID = Value
        End Set
    End Property

    Public Property ReferenceName() As String
        Get
            Return m_ReferenceName
        End Get
        Set(ByVal Value As String)
            m_ReferenceName = Value
        End Set
    End Property

    Public Property ReferenceID2() As Integer
        Get
            Return m_ReferenceID2
        End Get
        Set(ByVal Value As Integer)
            m_ReferenceID2 = Value
        End Set
    End Property

    Public Property ApplicationFileName() As String
        Get
            Return m_ApplicationFileName
        End Get
        Set(ByVal Value As String)
            m_ApplicationFileName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_FileUserName
        End Get
        Set(ByVal Value As String)
            m_FileUserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property


#End Region

#Region "Tasks"

    ''' <summary>
    ''' Get data to be exported
    ''' </summary>
    Public Function GetTransactionsToExport() As DataSet

        Try
            'Update Progress information
            If Not IsNothing(m_Progress) Then
                ' m_Progress is late-bound, so Show, Status and the progress values are resolved
                ' at run time on whatever object it holds.
                m_Progress.Show()
                m_Progress.Status = "Reading Transactions from the database"
            End If

            ' For import types nothing is assigned here, so m_Data keeps any earlier value.
            Select Case m_TransactionInterfaceTypeID
                Case enuInterfaceType.PurchaseInvoiceExport 'Purchase Invoices
                    m_Data = m_objBusinessObject.GetPurchaseInvoiceTransactions
                Case enuInterfaceType.SalesInvoiceExport 'Sales Invoices
                    m_Data = m_objBusinessObject.GetSalesInvoiceTransactions
                Case enuInterfaceType.EmployeeTimesheetExport 'Timesheets
                    m_Data = m_objBusinessObject.GetTimesheetTransactions
                Case enuInterfaceType.PurchaseOrderExport 'Purchase Orders
                    m_Data = m_objBusinessObject.GetPurchaseOrderTransactions
                Case enuInterfaceType.PurchaseOrderEDIExport 'Purchase Orders
                    m_Data = m_objBusinessObject.GetPurchaseOrderForEDI(Me.m_ReferenceID)
                Case enuInterfaceType.SDS2ModelStatusExport 'SDS2 Synchronisation
                    m_Data = m_objBusinessObject.GetSDS2ModelStatus(Me.m_ReferenceID)
                Case Else
                    'No methods defined for import or other structures: Sub-classes of TransactionInterfaceScriptObject should be defined and overiding methods, such as GetValidatedImportData to be used.
            End Select

            If Not IsNothing(m_Progress) Then
                ' The data must contain a table named UngroupedData, or this line throws and the
                ' error is rethrown below.
                m_Progress.MaxProgressValue = m_Data.Tables("UngroupedData").Rows.Count
                m_Progress.Status = m_Progress.MaxProgressValue & " records to process"
            End If

            Return m_Data

        Catch ex As Exception
            ' Callers receive a plain Exception carrying the original message only. The original
            ' type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Set the Data property to this dataset for the Save methods
    ''' </summary>
    ''' <param name="pImportedData">DataSet of imported data to pass to business object save methods</param>
    Public Sub SetDataset(ByVal pImportedData As DataSet)

        ' Import scripts must call this before SaveImportedDataset, which does nothing while
        ' m_Data is Nothing.
        m_Data = pImportedData

    End Sub

    ''' <summary>
    ''' Save the imported dataset to the correct table in the database
    ''' </summary>
    Public Sub SaveImportedDataset()

        Try

            ' The first table decides whether anything is saved. A set with no tables throws here.
            If Not m_Data Is Nothing AndAlso m_Data.Tables(0).Rows.Count > 0 Then
                'Pass the dataset to the appropriate business object method
                m_objBusinessObject.SaveTransactionImport(m_Data, m_TransactionInterfaceTypeID, m_ReferenceID, m_ReferenceName, m_ReferenceID2, m_ImportFileName)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Set the table for the relevant transaction to exported if exported succesfully
    ''' </summary>
    ''' <param name="pID">Integer id of the record to be set to exported</param>
    Public Sub SetTransactionToExported(ByVal pID As Integer)

        Try
            Select Case m_TransactionInterfaceTypeID
                ' An EDI purchase order has its amendment count increased instead of being given
                ' an exported date, so the same order can be sent again.
                Case enuInterfaceType.PurchaseOrderEDIExport 'Purchase Orders, increment the amendment count
                    m_objBusinessObject.IncrementPurchaseOrderEDIAmendment(pID)
                Case Else
                    'set the exported date only
                    m_objBusinessObject.SetTransactionToExported(pID, m_TransactionInterfaceTypeID)
            End Select

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

#End Region

#Region "Logging"

    ''' <summary>
    ''' Write details to the transaction interface log file
    ''' </summary>
    ''' <param name="pID">ID</param>
    ''' <param name="pLogTypeID">Type of log entry</param>
    ''' <param name="pLogEntry">Log message</param>
    Public Sub WriteToTransactionInterfaceLog(ByVal pID As Integer, _
                                              ByVal pLogTypeID As Integer, _
                                              ByVal pLogEntry As String)

        Dim objLog As TransactionInterfaceLog

        Try
            objLog = New TransactionInterfaceLog(m_UserName, m_ConnectString)
            ' The returned name is kept, so later entries from this object go to the same log.
            m_Name = objLog.Insert(pID, m_TransactionInterfaceID, pLogTypeID, pLogEntry, m_Name)


            'Update progress information
            If Not IsNothing(m_Progress) Then
                ' Entries with ID 0 and IDs above the record count do not move the progress bar.
                ' For example, with 50 records, ID 51 leaves it unchanged.
                If pID <> 0 And pID <= m_Progress.MaxProgressValue Then
                    m_Progress.ProgressValue += 1
                End If
                m_Progress.Status = "Procesing Row " + m_Progress.ProgressValue.ToString
            End If

            'Update failed indicator, used in VBScripts after exporting totals etc.
            If pLogTypeID = enuLogType.Failure Then m_Failed = True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

#End Region

End Class
End Namespace
