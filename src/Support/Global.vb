Option Strict On
Option Explicit On

Imports VelveTra.Support


#Region "Global Object"

Namespace Support
Public Class [Global]
    ''' <summary>
    ''' Both arguments are accepted and ignored, so calling this never records anything.
    ''' </summary>
    Public Shared Sub Log(ByVal astrMessage As String, ByVal astrSource As String)

    End Sub
End Class
End Namespace

#End Region
