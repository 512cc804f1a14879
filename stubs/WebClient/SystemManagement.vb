' Stand-in for the application's web API server and its sign-in: not the real web API client.
' UserLogin calls no host: it gives a new token for a non-empty user name and password and refuses
' an empty one with an exception. CostCentre keeps its records as BaseClasses.Entity describes.
Namespace SystemManagement
    Public Class UserLogin
        Implements IDisposable

        Private ReadOnly Url, UserName, Password As String

        Public Sub New(url As String, userName As String, password As String)
            Me.Url = url
            Me.UserName = userName
            Me.Password = password
        End Sub

        Public Function GetAPIToken() As String
            If String.IsNullOrEmpty(UserName) OrElse String.IsNullOrEmpty(Password) Then
                Throw New UnauthorizedAccessException("Web API stand-in: sign-in at " & Url & " refused, a user name and password are needed.")
            End If
            Return Guid.NewGuid().ToString("N")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CostCentre
        Inherits BaseClasses.Entity

        Public Sub New(url As String, userName As String, token As String)
            MyBase.New("CostCentre", url, userName, token)
        End Sub
    End Class
End Namespace
