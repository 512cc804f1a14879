Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemNotification
''' <summary>
''' Configures the base object with the table aliases and stored procedures for notification
''' messages, then adds status-change calls.
''' </summary>
Public Class SystemNotificationMessage
    Inherits BaseBusinessObject

    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        Me.TableAlias1 = "SystemNotificationMessage"
        Me.TableAlias2 = "SystemNotificationMessage_Meta"
        Me.TableAliasSearch = "SystemNotificationMessage"
        Me.StoredProcInsert = "p_obj_systemnotificationmessage_insert"
        Me.StoredProcUpdate = "p_obj_systemnotificationmessage_update"
        Me.StoredProcDelete = "p_obj_systemnotificationmessage_delete"
        Me.StoredProcSearch = "p_obj_systemnotificationmessage_search"
        Me.StoredProcGetByID = "p_obj_systemnotificationmessage_getbyid"
        Me.StoredProcDeleteByID = "p_obj_systemnotificationmessage_deletebyid"
    End Sub

    ''' <summary>
    ''' Returns True only when the procedure's scalar result is 0; for example, a result of 1 gives
    ''' False.
    ''' </summary>
    Public Function MarkAsProcessing(ByVal MessageID As Integer) As Boolean
        Dim Results As Integer
        Dim pobjDatabase As New Database("p_obj_systemnotificationmessage_markasprocessing", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@ID", MessageID)

        Results = pobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        Return Results = 0
    End Function

    Public Sub MarkAsProcessed(ByVal MessageID As Integer, Optional Notes As String = vbNullString)
        Dim Results As Integer
        Dim pobjDatabase As New Database("p_obj_systemnotificationmessage_markasprocessed", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@ID", MessageID)

        If String.IsNullOrEmpty(Notes) = False Then
            pobjDatabase.Add("@notes", Notes)
        End If

        Results = pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub MarkAsFailed(ByVal MessageID As Integer, Notes As String)
        Dim Results As Integer
        Dim pobjDatabase As New Database("p_obj_systemnotificationmessage_markasfailed", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@ID", MessageID)
        pobjDatabase.Add("@Notes", Notes)

        Results = pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Calls the reset procedure for the given message ID as the current user.
    ''' </summary>
    Public Sub Reset(ByVal MessageID As Integer)
        Dim Results As Integer
        Dim pobjDatabase As New Database("p_obj_systemnotificationmessage_reset", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@ID", MessageID)

        Results = pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub
End Class
End Namespace
