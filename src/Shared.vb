''' <summary>
''' Shared fields for a web address, a web-services flag and proxy settings, each defaulting to
''' empty, zero or False.
''' </summary>
Public Class [Shared]
    Public Shared WebAddress As String = ""
    Public Shared UseWebServices As Integer = 0
    Public Shared UseProxy As Boolean = False
    Public Shared ProxyUsername As String = ""
    Public Shared ProxyPassword As String = ""
    Public Shared ProxyServer As String = ""
    Public Shared ProxyDomain As String = ""
End Class
