Option Strict On
Option Explicit On

Imports VelveTra.Support


#Region "Global Object"

Namespace Support
Public Class [Global]
    ''' <summary>
    ''' Writes the message, under its source, to the trace listeners that the calling program
    ''' configures.
    ''' </summary>
    Public Shared Sub Log(ByVal astrMessage As String, ByVal astrSource As String)
        System.Diagnostics.Trace.WriteLine(astrMessage, astrSource)
    End Sub
End Class
End Namespace

#End Region
