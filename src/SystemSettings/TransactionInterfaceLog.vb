Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
''' <summary>
''' One entry of a transaction-interface run's log.
''' </summary>
Public Class TransactionInterfaceLog
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "TransactionInterfaceLog"
        TableAlias2 = "TransactionInterfaceLog_Meta"
    End Sub

    ''' <summary>
    ''' Returns the log's name. Nothing as pName starts a new log; the name returned goes back
    ''' with the next entry so that it joins the same log.
    ''' </summary>
    Public Overloads Function Insert(ByVal pID As Integer, ByVal pTransactionInterfaceID As Integer, ByVal pLogTypeID As Integer, _
                                     ByVal pLogEntry As String, ByVal pName As String) As String
        Dim tobjDatabase As New Database("p_obj_transactioninterfacelog_insert", ConnectString, True)
        tobjDatabase.Add("@UserName", UserName)
        tobjDatabase.Add("@ID", pID)
        tobjDatabase.Add("@TransactionInterfaceID", pTransactionInterfaceID)
        tobjDatabase.Add("@LogTypeID", pLogTypeID)
        tobjDatabase.Add("@LogEntry", pLogEntry)
        tobjDatabase.Add("@Name", pName)
        Return CStr(tobjDatabase.Execute(Database.ResultType.Scalar, False, True))
    End Function

End Class
End Namespace
