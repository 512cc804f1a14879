Imports System.Data.SqlClient

Namespace Support
Public Class SQLExceptionWithErrorCode
    Inherits Exception

    Public ReadOnly Property SQLErrorCode As Integer
        Get
            Return m_SQLErrorCode
        End Get
    End Property

    Private m_SQLErrorCode As Integer

    ''' <summary>
    ''' This is exception class to capture Primary Key Range Validation if error code is SQL Server
    ''' </summary>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="SqlException"></param>
    ''' <remarks></remarks>
    Public Sub New(ErrorMessage As String, SqlException As SqlException)
        MyBase.New(ErrorMessage, SqlException)

        If SqlException.Message.EndsWith("]") Then
            If SqlException.Message.Contains(" ~[") Then
                m_SQLErrorCode = CInt(SqlException.Message.Substring(SqlException.Message.LastIndexOf(" ~[") + 3, (SqlException.Message.Length - (SqlException.Message.LastIndexOf(" ~[") + 3)) - 1))
            End If
        End If

    End Sub

End Class
End Namespace
