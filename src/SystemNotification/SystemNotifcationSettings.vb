Imports VelveTra.Support
Imports VelveTra.Base

Namespace SystemNotification
''' <summary>
''' Per-object switches for insert, update and delete notifications for the current user, all set
''' through one stored procedure.
''' </summary>
Public Class SystemNotifcationSettings
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
    End Sub


    ''' <summary>
    ''' Only the flags for the chosen event are sent, as True; parameters for other events are not
    ''' added, so what happens to them is up to the stored procedure.
    ''' </summary>
    Public Sub EnableNotification(ByRef SystemObjectID As Integer, ByVal EvenType As NotficationEventType)
        Dim EnableInsertNotification As Boolean = False
        ' These Integer flags receive True, which VB converts to -1; being nonzero, they pass the
        ' If tests below.
        Dim EnableUpdateNotification As Integer = 0
        Dim EnableDeletetNotification As Integer = 0
        Dim pobjDatabase As Database

        ' Set Enable flag
        Select Case EvenType
            Case NotficationEventType.Delete
                EnableDeletetNotification = True
            Case NotficationEventType.Insert
                EnableInsertNotification = True
            Case NotficationEventType.Update
                EnableUpdateNotification = True
            Case NotficationEventType.All
                EnableInsertNotification = True
                EnableUpdateNotification = True
                EnableDeletetNotification = True
        End Select

        pobjDatabase = New Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@id", SystemObjectID)
        If EnableInsertNotification = True Then
            pobjDatabase.Add("@Insert", True)
        End If
        If EnableUpdateNotification Then
            pobjDatabase.Add("@Update", True)
        End If
        If EnableDeletetNotification Then
            pobjDatabase.Add("@Delete", True)
        End If

        pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Mirrors EnableNotification but sends False for the chosen events, leaving other events'
    ''' parameters out.
    ''' </summary>
    Public Sub DisableNotification(ByRef SystemObjectID As Integer, ByVal EvenType As NotficationEventType)
        Dim EnableInsertNotification As Boolean = False
        Dim EnableUpdateNotification As Integer = 0
        Dim EnableDeletetNotification As Integer = 0
        Dim pobjDatabase As Database

        ' Set Enable flag
        Select Case EvenType
            Case NotficationEventType.Delete
                EnableDeletetNotification = True
            Case NotficationEventType.Insert
                EnableInsertNotification = True
            Case NotficationEventType.Update
                EnableUpdateNotification = True
            Case NotficationEventType.All
                EnableInsertNotification = True
                EnableUpdateNotification = True
                EnableDeletetNotification = True
        End Select

        pobjDatabase = New Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@id", SystemObjectID)
        If EnableInsertNotification = True Then
            pobjDatabase.Add("@Insert", False)
        End If
        If EnableUpdateNotification Then
            pobjDatabase.Add("@Update", False)
        End If
        If EnableDeletetNotification Then
            pobjDatabase.Add("@Delete", False)
        End If

        pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Sends all three flags every time, so one call can set any mix of events, unlike Enable and
    ''' Disable, which send only the chosen ones.
    ''' </summary>
    Public Sub SetNotification(ByRef SystemObjectID As Integer, Insert As Boolean, Update As Boolean, Delete As Boolean)
        Dim pobjDatabase As Database
        pobjDatabase = New Database("p_obj_systemobject_update_notification_settings", Me.ConnectString, True, False, True)

        pobjDatabase.Add("@username", Me.UserName)
        pobjDatabase.Add("@id", SystemObjectID)
        pobjDatabase.Add("@Insert", Insert)
        pobjDatabase.Add("@Update", Update)
        pobjDatabase.Add("@Delete", Delete)

        pobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Returns the current user's settings from the search procedure as a DataSet.
    ''' </summary>
    Public Function GetNotificationSettings() As DataSet
        Dim pobjDatabase As New Database("p_obj_systemobject_notification_settings_search", Me.ConnectString, True, False, True)
        pobjDatabase.Add("@username", Me.UserName)

        Return pobjDatabase.Execute(Database.ResultType.DataSet, False, True)
    End Function


    ''' <summary>
    ''' All is 0, so an unset variable of this type means every event.
    ''' </summary>
    Public Enum NotficationEventType
        All = 0
        Insert = 1
        Update = 2
        Delete = 3
    End Enum
End Class
End Namespace
