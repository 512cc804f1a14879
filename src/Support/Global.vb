Imports Microsoft.Win32


Namespace Support
Public Class [Global]

    Public Shared Sub Log(ByVal astrMessage As String, ByVal astrSource As String)
    End Sub

End Class
End Namespace
