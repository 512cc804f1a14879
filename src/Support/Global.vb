Imports Microsoft.Win32


Namespace Support
Public Class [Global]

    ''' <summary>
    ''' Writes one tab-separated line to the trace listeners: local timestamp, then source, then
    ''' message.
    ''' </summary>
    Public Shared Sub Log(ByVal astrMessage As String, ByVal astrSource As String)
        Diagnostics.Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & astrSource & vbTab & astrMessage)
    End Sub

End Class
End Namespace
