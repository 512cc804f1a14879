' Process-wide web-service and proxy settings held in shared fields, which start empty, zero or
' False until they are assigned.
Option Explicit On
Public Class [Shared]
    Public Shared WebAddress As String = ""
    Public Shared UseWebServices As Integer = 0
    Public Shared UseProxy As Boolean = False
    Public Shared ProxyUsername As String = ""
    Public Shared ProxyPassword As String = ""
    Public Shared ProxyServer As String = ""
    Public Shared ProxyDomain As String = ""
End Class
