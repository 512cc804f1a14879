' Business objects for users and their reports, built on the shared base business object, that
' call stored procedures through Support.Database; most calls pass the object's own user name as
' @UserName. User covers login, logout and session tracking, insert and update of user datasets
' sent as XML, and permission lookups where a failed procedure call counts as denial. UserFeedback
' sends feedback, optionally with a file attached as Base64 text, to a feedback web service at a
' configurable base URL, and reports failure through a public error field. UserMyReport,
' UserRecentlyUsed and UserReport set table aliases and procedure names in their constructors, so
' these values are in place before any inherited operation reads them. UserReport adds name
' checks, report execution and the view and column lookups used while building a report.
#Region " Imports "

#End Region

Namespace SystemSettings

#Region " User Class "

    ''' <summary>
    ''' Holds eight table aliases in pairs, each data table followed by its _Meta table, plus
    ''' procedure names kept in base-class properties; Insert and Update here read StoredProcInsert
    ''' and StoredProcUpdate, and UpdateSession uses StoredProcUpdate as its guard.
    ''' </summary>
    Public Class User
        Inherits VelveTra.Base.BaseBusinessObject

#Region " Constructor "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            ' Each pair is a data table and its _Meta table, for users, roles, authorisers and
            ' cost codes, in that order from alias 1 to alias 8.
            TableAlias1 = "User"
            TableAlias2 = "User_Meta"

            TableAlias3 = "UserRole"
            TableAlias4 = "UserRole_Meta"

            TableAlias5 = "Authoriser"
            TableAlias6 = "Authoriser_Meta"

            TableAlias7 = "CostCode"
            TableAlias8 = "CostCode_Meta"

            ' Search uses the same User table as alias 1.
            TableAliasSearch = "User"

            StoredProcInsert = "p_obj_User_insert"
            StoredProcUpdate = "p_obj_User_update"
            StoredProcDelete = "p_obj_User_delete"
            StoredProcSearch = "p_obj_User_search"
            StoredProcGetByID = "p_obj_User_getbyid"
            StoredProcImport = "p_obj_user_import"
            StoredProcExport = "p_obj_User_export"

        End Sub

#End Region

#Region "Procedures"

#Region "Login/Logout"

        ''' <summary>
        ''' Uses the tstrUserName argument, not the UserName the object was built with, and passes
        ''' the password and machine name unchanged to p_obj_user_login. The caller gets back
        ''' whatever DataSet the procedure selects, and any database error reaches the caller.
        ''' LicencesAvailable is 0 when omitted.
        ''' </summary>
        Public Function Login(ByVal tstrUserName As String, ByVal tstrPassword As String, ByVal pintMode As Integer, ByVal pMachineName As String, Optional ByVal LicencesAvailable As Int64 = 0) As DataSet

            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_login", ConnectString, True, False, True)

            lobjDB.Add("@UserName", tstrUserName)
            lobjDB.Add("@Password", tstrPassword)
            lobjDB.Add("@Mode", pintMode)
            lobjDB.Add("@MachineName", pMachineName)
            lobjDB.Add("@Licences", LicencesAvailable)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function

        ''' <summary>
        ''' Records a failed login together with the caller's message. No password is sent, and the
        ''' scalar result is thrown away, so the call matters only for what the procedure does.
        ''' </summary>
        Public Sub LoginFailure(ByVal tstrUserName As String, ByVal pintMode As Integer, ByVal pMachineName As String, ByVal LicencesAvailable As Int64, ByVal Message As String)
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_login_failure", ConnectString, True, False, True)

            lobjDB.Add("@UserName", tstrUserName)
            lobjDB.Add("@Mode", pintMode)
            lobjDB.Add("@MachineName", pMachineName)
            lobjDB.Add("@Licences", LicencesAvailable)
            lobjDB.Add("@Message", Message)

            lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
        End Sub


        Public Sub Logout(ByVal tstrUserName As String, ByVal tintUserID As String, ByVal pstrSession As String, ByVal WinSession As String, ByVal pSessionLogID As String)

            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_logout", ConnectString, True, False, True)

            lobjDB.Add("@UserName", tstrUserName)
            lobjDB.Add("@UserID", tintUserID)
            lobjDB.Add("@SessionID", pstrSession)
            lobjDB.Add("@WSession", WinSession)
            lobjDB.Add("@SessionLogID", pSessionLogID)

            lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

#End Region

#Region "Insert and Update"

        ''' <summary>
        ''' Returns the insert procedure's scalar converted with CInt. When StoredProcInsert is
        ''' empty nothing runs, and the function returns the Integer default of 0.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer

            Dim lobjDB As Support.Database

            If StoredProcInsert <> "" Then

                ' StripMetadata runs before GetXml, so the XML that is sent reflects the dataset
                ' after stripping.
                StripMetadata(tobjDataSet)

                lobjDB = New Support.Database(StoredProcInsert, ConnectString, True, False, True)

                lobjDB.Add("@UserName", UserName)
                lobjDB.Add("@XML", tobjDataSet.GetXml)

                ' Notes is read from the first row of the first table, and DBNull becomes an empty
                ' string. The dataset must therefore have at least one table, one row and a Notes
                ' column, or this line throws.
                lobjDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))

                Return CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))

            End If

        End Function

        ''' <summary>
        ''' The parameter is typed Object, so GetXml and Tables below are resolved at run time, and
        ''' an argument without those members fails there. Nothing happens when StoredProcUpdate is
        ''' empty.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)

            Dim lobjDB As Support.Database

            If StoredProcUpdate <> "" Then

                StripMetadata(tobjDataSet)

                lobjDB = New Support.Database(StoredProcUpdate, ConnectString, True, False, True)

                lobjDB.Add("@UserName", UserName)
                lobjDB.Add("@XML", tobjDataSet.GetXml)

                ' Same Notes rule as Insert: first row of the first table, with DBNull sent as an
                ' empty string.
                lobjDB.Add("@Notes", IIf(Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("Notes")), tobjDataSet.Tables(0).Rows(0).Item("Notes"), ""))

                lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)

            End If


        End Sub

#End Region

#Region "System Permissions"

        ''' <summary>
        ''' The procedure's result is never read; permission depends only on whether execution
        ''' raises. A normal return gives True, and any exception gives False, including connection
        ''' or timeout errors.
        ''' </summary>
        Public Function VerifyUserPermissionsBySystemObjectID(ByVal intSystemObject As Integer, ByVal pAction As Base.BaseBusinessObject.enuPermissionType) As Boolean

            Dim lobjDB As Support.Database
            Dim lblnAllowed As Boolean = True

            lobjDB = New Support.Database("p_sup_get_user_object_permissions", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@SystemObjectID", intSystemObject)

            ' Turns the enum into the action text the procedure expects. A value outside these
            ' five cases adds no @action parameter at all.
            Select Case pAction
                Case Base.BaseBusinessObject.enuPermissionType.Administrator
                    lobjDB.Add("@action", "ADMIN")
                Case Base.BaseBusinessObject.enuPermissionType.Delete
                    lobjDB.Add("@action", "DELETE")
                Case Base.BaseBusinessObject.enuPermissionType.Insert
                    lobjDB.Add("@action", "INSERT")
                Case Base.BaseBusinessObject.enuPermissionType.Read
                    lobjDB.Add("@action", "READ")
                Case Base.BaseBusinessObject.enuPermissionType.Update
                    lobjDB.Add("@action", "UPDATE")
            End Select

            Try
                lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
            Catch lexError As Exception
                lblnAllowed = False
            End Try


            Return lblnAllowed

        End Function

        'THIS METHOD CONTAINS THE SAME FUNCTIONALITY AS THE METHOD ABOVE
        'BUT PASSES A DIFFERENT PARAMETER TO IT
        Public Function VerifyUserPermissionsBySystemObjectID1(ByVal intSystemObject As Integer, ByVal pAction As Base.BaseBusinessObject.enuSystemAction) As Boolean

            Dim lobjDB As Support.Database
            Dim lblnAllowed As Boolean = True

            lobjDB = New Support.Database("p_sup_get_user_object_permissions", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@SystemObjectID", intSystemObject)
            ' Sends the enum member's name as text, so renaming a member of enuSystemAction
            ' changes the action string the procedure receives.
            lobjDB.Add("@action", pAction.ToString)

            ' Same rule as the method above: an exception means denied, and anything else means
            ' allowed.
            Try
                lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
            Catch lexError As Exception
                lblnAllowed = False
            End Try

            Return lblnAllowed

        End Function

        ''' <summary>
        ''' Returns Nothing instead of throwing when the call fails, so callers must test for
        ''' Nothing before reading tables.
        ''' </summary>
        Public Function GetAllSystemObjectPermissions() As DataSet
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_systemobject_permissions", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Try
                Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            Catch lexError As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Fails the same way as GetAllSystemObjectPermissions, returning Nothing on any exception.
        ''' </summary>
        Public Function GetAllReportPermissions() As DataSet
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_allowed_reports", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Try
                Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            Catch lexError As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' The action is sent as the enum member's name, as in
        ''' VerifyUserPermissionsBySystemObjectID1. IncludeRead defaults to False and is passed
        ''' unchanged, and any failure returns Nothing.
        ''' </summary>
        Public Function GetUserFacilitiesBySystemObjectPermission(ByVal intSystemObject As Integer, ByVal pAction As Base.BaseBusinessObject.enuSystemAction, Optional ByVal IncludeRead As Boolean = False) As DataSet

            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_facilities_by_object", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@SystemObjectID", intSystemObject)
            lobjDB.Add("@action", pAction.ToString)
            lobjDB.Add("@IncludeRead", IncludeRead)

            Try
                Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            Catch lexError As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Starts at False and stays False when the call fails, when no table or row comes back, or
        ''' when the Return value can't be converted, because every exception here is swallowed.
        ''' </summary>
        Public Function GetUserCanResetLayoutsGlobally() As Boolean
            Dim lobjDB As Support.Database

            Dim ReturnValue As Boolean = False
            lobjDB = New Support.Database("p_obj_user_get_reset_gridlayouts_enabled", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Try
                Dim returndata As DataSet = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
                If returndata.Tables.Count > 0 Then
                    If returndata.Tables(0).Rows.Count > 0 Then
                        ' Only the first row's Return column is used. For example, 1 or True gives
                        ' True, and 0 gives False.
                        ReturnValue = CBool(returndata.Tables(0).Rows(0).Item("Return"))
                    End If

                End If
            Catch lexError As Exception
                'Do nothing
            End Try

            Return ReturnValue
        End Function

#End Region

#Region "Session Information"

        ''' <summary>
        ''' Unlike the permission lookups, errors here reach the caller.
        ''' </summary>
        Public Function GetSessions() As DataSet
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_sessions", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        End Function

        ''' <summary>
        ''' Runs only when StoredProcUpdate is non-empty, which this class's constructor ensures,
        ''' although the procedure executed is always p_obj_user_update_session. Both the new and
        ''' the old session IDs are sent, together with the session log ID and computer name.
        ''' </summary>
        Public Sub UpdateSession(ByVal tintUserID As Integer, ByVal tstrSessionID As String, ByVal poldSessionID As String, ByVal WinSession As String, ByVal pSessionLogID As String, ByVal pComputerName As String)
            Dim lobjDB As Support.Database

            If StoredProcUpdate <> "" Then
                lobjDB = New Support.Database("p_obj_user_update_session", ConnectString, True, False, True)

                lobjDB.Add("@UserName", UserName)
                lobjDB.Add("@id", tintUserID)
                lobjDB.Add("@SessionID", tstrSessionID)
                lobjDB.Add("@OldSessionID", poldSessionID)
                lobjDB.Add("@WSession", WinSession)
                lobjDB.Add("@SessionLogID", pSessionLogID)
                lobjDB.Add("@ComputerName", pComputerName)

                lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
            End If


        End Sub

        ''' <summary>
        ''' Returns Nothing on any failure, so callers must check before use.
        ''' </summary>
        Public Function GetUsersPurchaseOrderLimit() As DataSet
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_purchaseorder_limit", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Try
                Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            Catch lexError As Exception
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Same soft failure as GetUsersPurchaseOrderLimit: an exception gives Nothing, not an
        ''' error.
        ''' </summary>
        Public Function GetUsersAuthoriser() As DataSet
            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_user_get_authoriser", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Try
                Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            Catch lexError As Exception
                Return Nothing
            End Try

        End Function

#End Region

#End Region

    End Class

#End Region

#Region " UserFeedback Class "

    ''' <summary>
    ''' Not a business object: it holds only a base URL and the last error, and it calls the
    ''' feedback web service rather than the database.
    ''' </summary>
    Public Class UserFeedback

#Region " Variables "

        ''' <summary>
        ''' The only constructor always overwrites this initial value, so the URL in use is the one
        ''' passed in.
        ''' </summary>
        Private m_strURL As String = "http://203.0.113.10/CustomerService/"
        ''' <summary>
        ''' Appended to the base URL after a trailing slash has been ensured.
        ''' </summary>
        Private Const SERVICE_URL_ENDPOINT As String = "CustomerService.asmx?op=SendFeedback"
        ''' <summary>
        ''' Public; SendFeedback clears it at the start of each call, and after a False return it
        ''' holds the exception message.
        ''' </summary>
        Public m_strError As String = ""

#End Region

#Region " Constructor "

        Public Sub New(ByVal tstrURL As String)


            m_strURL = tstrURL
            m_strError = ""

        End Sub

#End Region

#Region " Methods "

#Region " SendFeedback "

        ''' <summary>
        ''' Returns True once the service call completes without throwing, and False on any
        ''' exception, including file read errors or a Nothing attachment path, whose Trim throws.
        ''' </summary>
        Public Function SendFeedback(ByVal pStrName As String, ByVal pStrCompany As String, ByVal pIntReason As Integer, ByVal pStrClientVersion As String, ByVal pStrServerVersion As String, ByVal pStrComments As String, ByVal pIntSystemModule As Integer, ByVal pIntSystemObject As Integer, ByVal pStrAttachment As String) As Boolean

            ' A slash is appended only when the last character isn't one: for abc/svc (length 7,
            ' last slash at 3), 3+1 < 7, so one is added; for abc/svc/, 7+1 < 8 fails and nothing
            ' changes. A URL with no slash gets one (-1+1 = 0 < length), and an empty URL gets
            ' none. The result is stored back in m_strURL, so later calls already see the slash.
            Try
                m_strError = ""
                Dim pStrAttachmentName As String = ""

                '
                ' Create a new customer feedback WS object
                '
                Dim Service As New CustomerFeedbackWS.CustomerFeedback

                '
                ' Clean the target URL
                '
                If m_strURL.LastIndexOf("/") + 1 < m_strURL.Length Then
                    '
                    ' Append the trailing slash char
                    '
                    m_strURL += "/"
                End If

                '
                ' Set the target URL
                '
                Service.Url = m_strURL & SERVICE_URL_ENDPOINT

                '
                ' Attachment
                '
                Dim pstrAttachmentText As String = ""
                ' A blank or whitespace-only path sends empty attachment text and name. Otherwise
                ' the whole file is read into a byte array whose upper bound is Length - 1, then
                ' sent as Base64 with just the file name, not its directory, as the attachment
                ' name. A missing or locked file throws, and the method returns False.
                If pStrAttachment.Trim <> "" Then

                    '
                    ' Get file name
                    '
                    pStrAttachmentName = New IO.FileInfo(pStrAttachment).Name

                    '
                    ' OpenFileStream
                    '
                    Using FileStream As New IO.FileStream(pStrAttachment, IO.FileMode.Open, IO.FileAccess.Read)

                    '
                    ' Define byte Array 
                    '
                    Dim ByteArray(((FileStream.Length) - 1)) As Byte

                    '
                    ' Read file to bytes array
                    '
                    FileStream.Read(ByteArray, 0, FileStream.Length)

                    '
                    ' Encode bytes to Base64
                    '
                    pstrAttachmentText = System.Convert.ToBase64String(ByteArray)

                    '
                    ' Release memory
                    '
                    ByteArray = Nothing

                    '
                    ' Close file stream
                    '
                    FileStream.Close()
                    End Using

                End If

                '
                ' Execute the WS method
                '
                Service.SendFeedback(pStrName, pStrCompany, pIntReason, pStrClientVersion, pStrServerVersion, pStrComments, pIntSystemModule, pIntSystemObject, pstrAttachmentText, pStrAttachmentName)

                Return True

            Catch exError As Exception

                m_strError = exError.Message

                Return False

            End Try

        End Function

#End Region

#End Region

    End Class

#End Region

End Namespace

Namespace SystemSettings

#Region " UserMyReport Class "

    ''' <summary>
    ''' Keeps a per-user list of reports. ReportType tells each procedure whether an ID is a system
    ''' or a user report, and every method here defaults to System.
    ''' </summary>
    Public Class UserMyReport
        Inherits Base.BaseBusinessObject

#Region " Variables "

#End Region

#Region " Enumaration "


        ''' <summary>
        ''' Sent to the procedures as an integer through CInt, so System arrives as 1 and User as 2;
        ''' changing these numbers changes what the procedures receive.
        ''' </summary>
        Public Enum enuReportType
            System = 1
            User = 2
        End Enum

#End Region


#Region " Constructor "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            TableAlias1 = "UserMyReport"
            ' Insert, update and search procedures are left empty; only delete-by-ID and get-by-ID
            ' are configured.
            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDeleteByID = "p_obj_usermyreport_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_usermyreport_getbyid"
        End Sub

#End Region

#Region " Methods "

#Region " Insert / Update / Delete "

        ''' <summary>
        ''' Adds a ReportType argument to deletion. The guard throws when no delete-by-ID procedure
        ''' is set, which this class's constructor prevents, and the scalar result is thrown away.
        ''' </summary>
        Public Overloads Sub Delete(ByVal tintEntityID As Integer, Optional ByVal ReportType As enuReportType = enuReportType.System)

            Dim lobjDB As Support.Database

            If StoredProcDeleteByID = "" Then
                Throw New Exception("Sorry, this object does not support this functionality")
            End If

            lobjDB = New Support.Database(StoredProcDeleteByID, ConnectString, True, False, True)

            lobjDB.Add("@username", UserName)
            lobjDB.Add("@id", tintEntityID)
            lobjDB.Add("@ReportType", CInt(ReportType))

            lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

#End Region

#Region " Report Option "


        ''' <summary>
        ''' Add Report
        ''' </summary>
        ''' <param name="intID"></param>
        ''' <remarks></remarks>
        Public Sub AddReport(ByVal intID As Integer, Optional ByVal ReportType As enuReportType = enuReportType.System)

            Dim lobjDB As Support.Database

            ' No existence check is made here; ReportExists is a separate call that callers make
            ' themselves.
            lobjDB = New Support.Database("p_obj_usermyreport_add", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@ID", intID)
            lobjDB.Add("@ReportType", CInt(ReportType))

            lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Check if the report exist in the list
        ''' </summary>
        ''' <param name="intID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReportExists(ByVal intID As Integer, Optional ByVal ReportType As enuReportType = enuReportType.System) As Boolean

            Dim lobjDB As Support.Database

            ' An ID of 0 returns False without a database call.
            If intID = 0 Then
                Return False
            End If

            lobjDB = New Support.Database("p_obj_usermyreport_existid", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@ID", intID)
            lobjDB.Add("@ReportType", CInt(ReportType))

            Dim pvntResult As DataSet
            pvntResult = DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
            ' Reads the first cell of the first row and trims it: 1 or " 1 " gives True, while 0
            ' or any other text gives False. If the procedure returns no table or no row, this
            ' line throws.
            If pvntResult.Tables(0).Rows(0)(0).ToString().Trim() = "1" Then
                Return True
            Else : Return False
            End If
        End Function


#End Region

#End Region

    End Class

#End Region

End Namespace

Namespace SystemSettings
#Region " UserRecentlyUsed Class "

    ''' <summary>
    ''' Only a get-by-ID procedure is named; insert, update, delete and search are set to empty
    ''' strings.
    ''' </summary>
    Public Class UserRecentlyUsed
        Inherits Base.BaseBusinessObject

#Region " Constructor "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            TableAlias1 = "UserRecentlyUsed"

            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_userrecentlyused_getbyid"

        End Sub

#End Region


    End Class

#End Region

End Namespace
Namespace SystemSettings
#Region " UserReport Class "

    ''' <summary>
    ''' Describes a user-built report as four table pairs (report, column detail, grouped columns
    ''' and parameters), each with a _Meta table. Adds the lookups used while building and running
    ''' such reports.
    ''' </summary>
    Public Class UserReport
        Inherits Base.BaseBusinessObject

#Region " Variables "


#End Region

#Region " Constructor "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            TableAlias1 = "UserReport"
            TableAlias2 = "UserReport_Meta"

            TableAlias3 = "UserReportColumnDetail"
            TableAlias4 = "UserReportColumnDetail_Meta"

            TableAlias5 = "UserReportColumnGrouped"
            TableAlias6 = "UserReportColumnGrouped_Meta"

            TableAlias7 = "UserReportParameter"
            TableAlias8 = "UserReportParameter_Meta"

            StoredProcInsert = "p_obj_userreport_insert"
            StoredProcUpdate = "p_obj_userreport_update"
            StoredProcGetByID = "p_obj_userreport_getbyid"
            StoredProcImport = "p_obj_userreport_import"
            StoredProcExport = "p_obj_userreport_export"
            StoredProcDeleteByID = "p_obj_userreport_delete"


        End Sub

#End Region

#Region " Methods "

#Region " Save Report / Check Functions "

        ''' <summary>
        ''' Checks for the availability of the report in system reports
        ''' </summary>
        ''' <param name="pStrName">The name of the report</param>
        ''' <param name="pIntID">System Report ID</param>
        ''' <returns>The number of reports with the same name (0 means that name is available)</returns>
        ''' <remarks></remarks>
        Public Function CheckName(ByVal pStrName As String, ByVal pIntID As Integer) As Integer

            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_userreport_checkname", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@Name", pStrName)
            lobjDB.Add("@ID", pIntID)

            ' The scalar count is converted with CInt. The check is scoped by the current user
            ' name and pIntID as well as by the report name.
            Return CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))

        End Function

#End Region

#Region " Execute Report "

        ''' <summary>
        ''' Takes the ID of the report and executes the over all selected fields to be displayed
        ''' </summary>
        ''' <param name="pIntUserReportID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteReport(ByVal pIntUserReportID As Integer, ByVal pParams As DataSet) As DataSet

            Dim lobjDB As Support.Database

            lobjDB = New Support.Database("p_obj_userreport_execute", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@id", pIntUserReportID)
            ' @XML is added only when parameters are given, so a report without parameters runs
            ' with just the user name and report ID.
            If Not pParams Is Nothing Then
                lobjDB.Add("@XML", pParams.GetXml.ToString)
            End If

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function

#End Region

#Region " Output Field / Executing Parameters "

#Region " Main Views - Second View - Columns "

        ''' <summary>
        ''' Builds the main views List
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMainViews(ByVal pintModuleID As Integer) As DataSet

            Dim lobjDB As Support.Database

            ' Main views are filtered by module; the chosen main view then feeds
            ' GetSecondaryViews, and both view IDs feed GetViewColumns.
            lobjDB = New Support.Database("p_obj_userreport_getmainviews", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@ModuleID", pintModuleID)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function

        ''' <summary>
        ''' Gets the Secondary Views available based on the Main View selected
        ''' </summary>
        ''' <param name="pintMainViewID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSecondaryViews(ByVal pintMainViewID As Integer, ByVal pintModuleID As Integer) As DataSet

            Dim lobjDB As Support.Database

            ' The secondary-view list depends on both the selected main view and the module.
            lobjDB = New Support.Database("p_obj_userreport_getsecondaryviews", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@MainViewID", pintMainViewID)
            lobjDB.Add("@ModuleID", pintModuleID)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function

        ''' <summary>
        ''' Gets the Columns fror the Secondary View selected
        ''' </summary>
        ''' <param name="pintMainViewID"></param>
        ''' <param name="pintSecondaryViewID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetViewColumns(ByVal pintMainViewID As Integer, ByVal pintSecondaryViewID As Integer) As DataSet

            Dim lobjDB As Support.Database

            ' Columns depend on the pair of main and secondary view IDs, not on the module.
            lobjDB = New Support.Database("p_obj_userreport_getviewcolumns", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)
            lobjDB.Add("@MainViewID", pintMainViewID)
            lobjDB.Add("@SecondaryViewID", pintSecondaryViewID)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function


        ''' <summary>
        ''' Delete functionality for the preview tables saved after the user preview some of the reports
        ''' They are deleted automatically after preview
        ''' </summary>
        ''' <remarks></remarks>
        Public Function DeletePreview() As DataSet

            Dim lobjDB As Support.Database

            ' Removes the user's saved preview tables and returns whatever DataSet the procedure
            ' selects; errors reach the caller.
            lobjDB = New Support.Database("p_obj_userreport_delete_preview", ConnectString, True, False, True)

            lobjDB.Add("@UserName", UserName)

            Return DirectCast(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        End Function

#End Region

#End Region

#End Region

    End Class

#End Region

End Namespace
