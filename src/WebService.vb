' Wraps device, web session and web API login calls for one user. Device and session records go to
' and from stored procedures, with DataSets sent in as XML and results returned as DataSets.
' Lookups rename the first returned table to RegisteredDevices or WebSessions, so callers can rely
' on those names. Login builds the web API address from a stored system option, fetches an access
' token through a client library, and returns both through ByRef arguments.
#Region " Imports "

#End Region

Public Class WebService
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
    End Sub

    Public Function GetRegisteredDevices() As DataSet
        Dim lobjDB As Support.Database
        Dim ds As DataSet

        lobjDB = New Support.Database("p_obj_web_service_get_devices", ConnectString, True, False, True)

        lobjDB.Add("@UserName", UserName)

        ds = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ' The rename assumes the procedure returns at least one table; with none, Tables(0)
        ' throws.
        ds.Tables(0).TableName = "RegisteredDevices"

        Return ds

    End Function

    Public Function RegisterDevice(ByVal clientGUID As String, ByVal password As String) As DataSet
        Dim lobjDB As Support.Database

        lobjDB = New Support.Database("p_obj_web_service_register_device", ConnectString, True, False, True)

        lobjDB.Add("@UserName", UserName)
        lobjDB.Add("@DeviceGUID", clientGUID)
        lobjDB.Add("@Password", password)

        Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

    End Function

    Public Function UpdateDevice(ByVal ds As DataSet) As DataSet
        Dim lobjDB As Support.Database
        lobjDB = New Support.Database("p_obj_web_service_update_devices", ConnectString, True, False, True)

        lobjDB.Add("@XML", ds.GetXml)
        Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
    End Function

    Public Sub DeleteDevices(ByVal ds As DataSet)
        Dim lobjDB As Support.Database
        lobjDB = New Support.Database("p_obj_web_service_delete_devices", ConnectString, True, False, True)

        lobjDB.Add("@UserName", UserName)
        lobjDB.Add("@XML", ds.GetXml)
        ' Executed as a DataSet query, but the result is thrown away.
        lobjDB.Execute(Support.Database.ResultType.DataSet, False, True)
    End Sub

    Public Function GetRegisteredDeviceByDeviceGUID(ByVal clientGUID As String) As DataSet
        Dim lobjDB As Support.Database
        Dim ds As DataSet

        lobjDB = New Support.Database("p_obj_web_service_get_device_by_DeviceGUID", ConnectString, True, False, True)

        lobjDB.Add("@UserName", UserName)
        lobjDB.Add("@DeviceGUID", clientGUID)

        ds = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "RegisteredDevices"

        Return ds

    End Function

    Public Sub UpdateWebSession(ByVal sessionID As String, ByVal sessionLogID As String, ByVal facilityID As Integer)
        Dim lobjDB As Support.Database

        lobjDB = New Support.Database("p_obj_web_service_update_session", ConnectString, True, False, True)
        lobjDB.Add("@UserName", UserName)
        lobjDB.Add("@SessionID", sessionID)
        lobjDB.Add("@SessionLogID", sessionLogID)
        lobjDB.Add("@FacilityID", facilityID)
        lobjDB.Execute(Support.Database.ResultType.DataSet, False, True)
    End Sub

    Public Sub DeleteWebSessions(ByVal webSessions As DataSet)
        Dim lobjDB As Support.Database

        lobjDB = New Support.Database("p_obj_web_service_delete_sessions", ConnectString, True, False, True)
        lobjDB.Add("@username", UserName)
        lobjDB.Add("@XML", webSessions.GetXml)
        lobjDB.Execute(Support.Database.ResultType.DataSet, False, True)
    End Sub

    ''' <summary>
    ''' Filters only by session ID, with no user name; GetAllWebSessions sends no parameters at all.
    ''' </summary>
    Public Function GetWebSessions(ByVal sessionID As String) As DataSet
        Dim lobjDB As Support.Database
        Dim ds As DataSet

        lobjDB = New Support.Database("p_obj_web_service_get_sessions", ConnectString, True, False, True)

        lobjDB.Add("@SessionID", sessionID)

        ds = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "WebSessions"

        Return ds

    End Function

    Public Function GetAllWebSessions() As DataSet
        Dim lobjDB As Support.Database
        Dim ds As DataSet

        lobjDB = New Support.Database("p_obj_web_service_get_all_sessions", ConnectString, True, False, True)

        ds = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        ds.Tables(0).TableName = "WebSessions"

        Return ds

    End Function

    ''' <summary>
    ''' webApiUrl is both input and output: on entry a relative path, on exit the full address or
    ''' empty. For example, an option value of svc and an input of api/login give svc/api/login. An
    ''' empty option value empties webApiUrl, so no token is requested and token stays empty.
    ''' </summary>
    Public Sub Login(ByVal password As String, ByRef webApiUrl As String, ByRef token As String)
        Try
            Dim systemOption As New VelveTra.SystemSettings.SystemOption(Me.UserName, ConnectString)
            Dim serviceURL As String = String.Empty
            token = String.Empty
            ' Reads the Value column of the first row; if the option returns no row, this throws
            ' and the catch below handles it.
            serviceURL = systemOption.GetSpecificOption(363).Tables(0).Rows(0)("Value").ToString()

            If serviceURL <> String.Empty Then
                webApiUrl = serviceURL & "/" & webApiUrl
            Else
                webApiUrl = String.Empty
            End If

            If webApiUrl <> String.Empty Then

                ' The client object is disposed as soon as the token has been read.
                Using userLogin As BrivoRixWebClient.SystemManagement.UserLogin = New BrivoRixWebClient.SystemManagement.UserLogin(webApiUrl, UserName, password)
                    token = userLogin.GetAPIToken()
                End Using

            End If

        Catch ex As Exception
            ' Any failure clears webApiUrl and throws a new exception with a fixed message in
            ' place of the caught one, so its details are not passed on.
            webApiUrl = String.Empty
            Throw New Exception("Could not connect to the BRIVORIX Web Service. Please verify the URL in System Options and make sure the service is running.")

        End Try
    End Sub

End Class
