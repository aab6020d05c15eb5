Imports System.Data.SqlClient

Namespace Support
Public Class SQLExceptionWithErrorCode
    Inherits Exception

    ''' <summary>
    ''' Stays 0 unless the SQL message ends with " ~[n]". For example, "Update failed ~[42]" gives
    ''' 42.
    ''' </summary>
    Private m_SQLErrorCode As Integer
    Public ReadOnly Property SQLErrorCode() As Integer
        Get
            Return Me.m_SQLErrorCode
        End Get

    End Property


    Public Sub New(ByVal ErrorMessage As String, ByVal SqlException As SqlException)
        ' The SqlException itself is kept as the inner exception.
        MyBase.New(ErrorMessage, SqlException)


        ' Extract the error code from an error message if there is one
        If SqlException.Message.EndsWith("]") AndAlso SqlException.Message.Contains(" ~[") Then
            ' Get the last " ~[" occurrence in the error message
            ' and write out everything between that and the closing ]
            Me.m_SQLErrorCode = CInt(SqlException.Message.Substring(SqlException.Message.LastIndexOf(" ~[") + 3, _
              SqlException.Message.Length - (SqlException.Message.LastIndexOf(" ~[") + 3) - 1))

        End If

    End Sub

End Class
End Namespace
