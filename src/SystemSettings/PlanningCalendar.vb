' Stores and reads planning calendars owned by a facility, an employee or a production
' workstation, together with their working weeks, base calendars and exceptions. The per-owner
' public methods are thin wrappers that pass one owner ID into three private helpers:
' GetEffectiveCalendar, CalendarSearch and InsertAlt. Those helpers add an ID as a stored
' procedure parameter only when it is greater than zero. Each reader adds the current user name,
' executes as a DataSet and renames the result tables, often from the TableAlias values set in the
' constructor. Writers call StripMetadata before serializing the caller's DataSet to XML, and the
' inherited generic Insert, Search and user-field members are overridden to throw.
Imports System.Data.SqlClient
Imports System.Xml
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
    ''' <summary>
    '''Business Object to implement Planning Calendar
    ''' </summary>
    Public Class PlanningCalendar
        Inherits BaseBusinessObject

#Region "New"

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            ' TableAlias3 to TableAlias6 are reused below as the table names for working weeks,
            ' time periods, working time and exceptions. Renaming an alias here therefore changes
            ' the table names callers receive.
            Me.TableAlias1 = "PlanningCalendar"
            Me.TableAlias2 = "PlanningCalendarBase"
            Me.TableAlias3 = "PlanningWorkWeek"
            Me.TableAlias4 = "PlanningTimePeriod"
            Me.TableAlias5 = "PlanningWorkingTime"
            Me.TableAlias6 = "PlanningException"
            Me.TableAliasSearch = "PlanningCalendar"
            Me.StoredProcSearch = "p_obj_planningcalendar_search"
            Me.StoredProcGetByID = "p_obj_planningcalendar_getbyid"
            Me.StoredProcInsert = "p_obj_planningcalendar_insert"
            Me.StoredProcUpdate = "p_obj_planningcalendar_update"
            Me.StoredProcDeleteByID = "p_obj_planningcalendar_deletebyid"
        End Sub

#End Region

#Region "Facility Calendars"
        Public Function GetFacilityWorkingTime(ByVal FacilityID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal CalendarID As Integer = -1) As DataSet
            Return GetEffectiveCalendar(FromDate, ToDate, FacilityID, CalendarID)
        End Function

        ''' <summary>
        ''' Params follows the positional layout that CalendarSearch reads: row limit, calendar id,
        ''' name.
        ''' </summary>
        Public Function FacilityCalendarSearch(ByVal FacilityID As Integer, ByVal Params() As Object) As DataSet
            Return CalendarSearch(Params, FacilityID)
        End Function

        ''' <summary>
        ''' Goes through InsertAlt because the public Insert override below throws. The Integer
        ''' returned is the insert procedure's scalar result.
        ''' </summary>
        Public Function FacilityCalendarInsert(ByVal FacilityID As Integer, ByVal CalendarDataset As DataSet) As Integer
            Return InsertAlt(CalendarDataset, FacilityID)
        End Function
#End Region

#Region "Employee Calendars"
        Public Function GetEmployeeWorkingTime(ByVal EmployeeID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataSet
            ' The named argument leaves FacilityID and CalendarID at -1, so only @EmployeeID and
            ' the two dates are sent.
            Return GetEffectiveCalendar(FromDate, ToDate, EmployeeID:=EmployeeID)
        End Function

        Public Function EmployeeCalendarSearch(ByVal EmployeeID As Integer, ByVal Params() As Object) As DataSet
            Return CalendarSearch(Params, EmployeeID:=EmployeeID)
        End Function

        Public Function EmployeeCalendarInsert(ByVal EmployeeID As Integer, ByVal CalendarDataset As DataSet) As Integer
            Return InsertAlt(CalendarDataset, EmployeeID:=EmployeeID)
        End Function
#End Region

#Region "Production Workstation Calendars"
        Public Function GetProductionWorkStationWorkingTime(ByVal ProductionWorkStationID As Integer, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataSet
            ' Like the employee variant, this sends only @ProductionWorkStationID with the dates.
            ' A facility calendar cannot be picked here.
            Return GetEffectiveCalendar(FromDate, ToDate, ProductionWorkStationID:=ProductionWorkStationID)
        End Function

        Public Function ProductionWorkStationCalendarSearch(ByVal ProductionWorkStationID As Integer, ByVal Params() As Object) As DataSet
            Return CalendarSearch(Params, ProductionWorkStationID:=ProductionWorkStationID)
        End Function

        Public Function ProductionWorkStationCalendarInsert(ByVal ProductionWorkStationID As Integer, ByVal CalendarDataset As DataSet) As Integer
            Return InsertAlt(CalendarDataset, ProductionWorkStationID:=ProductionWorkStationID)
        End Function
#End Region

#Region "Not Supported Methods"
        ''' <summary>
        ''' This override and every one after it in this region throw NotSupportedException. Any
        ''' caller reaching user fields, user restrictions, where-used lookups or permission checks
        ''' on a calendar gets that exception instead of a result.
        ''' </summary>
        Public Overrides Sub BatchUpdateUserFieldData(ByVal tdtUserField As System.Data.DataSet, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException
        End Sub

        Public Overrides Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
            Throw New NotSupportedException
        End Sub

        Public Overrides Function GetUserFieldBatchData() As DataSet
            Throw New NotSupportedException
        End Function

        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
            Throw New NotSupportedException
        End Function

        Public Overrides Function GetUserFields() As DataSet
            Throw New NotSupportedException
        End Function

        Public Overrides Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet
            Throw New NotSupportedException
        End Function

        Public Overrides Function GetWhereUsed(ByVal pFieldName As String, ByVal pFieldID As Object) As DataSet
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' The base signature carries no owner ID, so inserts must go through
        ''' FacilityCalendarInsert, EmployeeCalendarInsert or ProductionWorkStationCalendarInsert.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
            Throw New NotSupportedException("Use specific Facility, Employee or ProductionWorkStation Calendar Insert")
        End Function

        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException
        End Sub

        Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException
        End Sub

        Public Overrides Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
            Throw New NotSupportedException
        End Sub

        Public Overrides Function VerifyUserPermissions1(ByVal pAction As BaseBusinessObject.enuSystemAction) As Boolean
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' Search is blocked the same way. CalendarSearch runs StoredProcSearch itself and adds the
        ''' owner filter.
        ''' </summary>
        Public Overrides Function Search(ByVal tarrParameters() As Object) As DataSet
            Throw New NotSupportedException("Use specific Facility, Employee or ProductionWorkStation Calendar Searches")
        End Function
#End Region

#Region "Get By ID"
        ''' <summary>
        ''' Runs StoredProcGetByID directly and expects two result sets: the calendar, named
        ''' PlanningCalendar, and its metadata, named PlanningCalendar_Meta. Both sit inside a
        ''' DataSet named PlanningCalendarObject.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            Dim ldb_Database As Database
            Dim lds_ToReturn As DataSet

            ldb_Database = New Database(StoredProcGetByID, ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", tintEntityID)

            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_ToReturn.DataSetName = Me.TableAlias1 & "Object"
            lds_ToReturn.Tables(0).TableName = Me.TableAlias1
            lds_ToReturn.Tables(1).TableName = Me.TableAlias1 & "_Meta"

            Return lds_ToReturn
        End Function
#End Region

#Region "Update"
        Public Overloads Sub Update(ByVal tobjDataSet As Object)
            ' Forwards the object unchanged to the base Update. Unlike the working-week and
            ' exception updates below, no StripMetadata call happens here.
            MyBase.Update(tobjDataSet)
        End Sub
#End Region

#Region "Delete"
        Public Overrides Sub Delete(ByVal tintEntityID As Integer)
            MyBase.Delete(tintEntityID)
        End Sub
#End Region

#Region "Working Weeks"
        ''' <summary>
        ''' Lists the working weeks of one calendar. Only the first result set is named
        ''' (PlanningWorkWeek), and the DataSet name PlanningCalendarObject matches GetByID.
        ''' </summary>
        Public Function GetCalendarWorkingWeeks(ByVal CalendarID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_planningcalendar_getworkweeks", ConnectString, True, False, True)
            Dim lds_ToReturn As DataSet
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", CalendarID)
            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_ToReturn.DataSetName = Me.TableAlias1 & "Object"
            lds_ToReturn.Tables(0).TableName = Me.TableAlias3
            Return lds_ToReturn
        End Function
#End Region

#Region "Working Time"

        ''' <summary>
        ''' Loads one working week with its time periods and working time. It expects six result
        ''' sets in that order, each entity followed by its _Meta set; fewer sets make the Tables(n)
        ''' lookups throw.
        ''' </summary>
        Public Function CalendarWorkingWeekGetByID(ByVal tintEntityID As Integer) As DataSet
            Dim ldb_Database As Database
            Dim lds_ToReturn As DataSet

            ldb_Database = New Database("p_obj_planningworkweek_getbyid", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", tintEntityID)

            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_ToReturn.DataSetName = Me.TableAlias3 & "Object"
            lds_ToReturn.Tables(0).TableName = Me.TableAlias3
            lds_ToReturn.Tables(1).TableName = Me.TableAlias3 & "_Meta"
            lds_ToReturn.Tables(2).TableName = Me.TableAlias4
            lds_ToReturn.Tables(3).TableName = Me.TableAlias4 & "_Meta"
            lds_ToReturn.Tables(4).TableName = Me.TableAlias5
            lds_ToReturn.Tables(5).TableName = Me.TableAlias5 & "_Meta"
            Return lds_ToReturn
        End Function

        Public Function CalendarWorkingWeekInsert(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet) As Integer
            Dim ldb_Database As Database
            ' StripMetadata runs on the caller's own DataSet object before GetXml. Whatever it
            ' changes is therefore what the procedure receives and what the caller holds
            ' afterwards.
            StripMetadata(tobjDataset)
            ldb_Database = New Database("p_obj_planningworkweek_insert", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' Here @id is the owning calendar, not the work week. The returned Integer is the
            ' scalar converted with CInt, which yields 0 if Execute returns Nothing.
            ldb_Database.Add("@id", CalendarID)
            ldb_Database.Add("@xml", tobjDataset.GetXml())
            'execute the stored procedure
            CalendarWorkingWeekInsert = CInt(ldb_Database.Execute(Database.ResultType.Scalar, False, True))
        End Function

        Public Sub CalendarWorkingWeekUpdate(ByVal tobjDataset As DataSet)
            Dim ldb_Database As Database
            StripMetadata(tobjDataset)
            ldb_Database = New Database("p_obj_planningworkweek_update", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' Only the user name and XML are sent, so the rows to update are identified solely by
            ' keys carried inside the XML.
            ldb_Database.Add("@xml", tobjDataset.GetXml())
            'execute the stored procedure
            ldb_Database.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Sub CalendarWorkingWeekDeleteByID(ByVal tintEntityID As Integer)
            Dim ldb_Database As Database

            ldb_Database = New Database("p_obj_planningworkweek_deletebyid", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' The scalar result of the delete is discarded, so this method reports nothing back.
            ldb_Database.Add("@id", tintEntityID)
            'execute the stored procedure
            ldb_Database.Execute(Database.ResultType.Scalar, False, True)
        End Sub
#End Region

#Region "Base Calendar"
        Public Function GetCalendarBaseInstances(ByVal CalendarID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_planningcalendar_getbasecalendars", ConnectString, True, False, True)
            Dim lds_ToReturn As DataSet
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", CalendarID)
            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' Base calendars come back as PlanningCalendarBase plus PlanningCalendarBase_Meta,
            ' inside a DataSet named PlanningCalendarBaseObject. UpdateCalendarBaseInstances sends
            ' the edited set back.
            lds_ToReturn.DataSetName = Me.TableAlias2 & "Object"
            lds_ToReturn.Tables(0).TableName = Me.TableAlias2
            lds_ToReturn.Tables(1).TableName = Me.TableAlias2 & "_Meta"
            Return lds_ToReturn
        End Function

        Public Sub UpdateCalendarBaseInstances(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet)
            Dim ldb_Database As Database
            StripMetadata(tobjDataset)
            ldb_Database = New Database("p_obj_planningcalendar_updatebasecalendars", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' The whole base-calendar set for this CalendarID is sent as one XML document in a
            ' single call.
            ldb_Database.Add("@id", CalendarID)
            ldb_Database.Add("@xml", tobjDataset.GetXml())
            'execute the stored procedure
            ldb_Database.Execute(Database.ResultType.Scalar, False, True)
        End Sub
#End Region

#Region "Exceptions"
        Public Function GetCalendarExceptions(ByVal CalendarID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_planningcalendar_getexceptions", ConnectString, True, False, True)
            Dim lds_ToReturn As DataSet
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", CalendarID)
            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_ToReturn.DataSetName = Me.TableAlias1 & "Object"
            ' Only the exception list table is named here. CalendarExceptionGetByID returns a
            ' single exception with its working time.
            lds_ToReturn.Tables(0).TableName = Me.TableAlias6
            Return lds_ToReturn
        End Function

        Public Function CalendarExceptionGetByID(ByVal tintEntityID As Integer) As DataSet
            Dim ldb_Database As Database
            Dim lds_ToReturn As DataSet

            ldb_Database = New Database("p_obj_planningexception_getbyid", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", tintEntityID)

            'execute the stored procedure
            lds_ToReturn = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' Expects four result sets: the exception, its metadata, its working time and that
            ' table's metadata. The working time table shares the PlanningWorkingTime name used
            ' for working weeks.
            lds_ToReturn.DataSetName = Me.TableAlias6 & "Object"
            lds_ToReturn.Tables(0).TableName = Me.TableAlias6
            lds_ToReturn.Tables(1).TableName = Me.TableAlias6 & "_Meta"
            lds_ToReturn.Tables(2).TableName = Me.TableAlias5
            lds_ToReturn.Tables(3).TableName = Me.TableAlias5 & "_Meta"
            Return lds_ToReturn
        End Function

        Public Function CalendarExceptionInsert(ByVal CalendarID As Integer, ByVal tobjDataset As DataSet) As Integer
            Dim ldb_Database As Database
            StripMetadata(tobjDataset)
            ldb_Database = New Database("p_obj_planningexception_insert", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' As with working weeks, @id is the owning calendar. The scalar result goes through
            ' CInt, so Nothing becomes 0.
            ldb_Database.Add("@id", CalendarID)
            ldb_Database.Add("@xml", tobjDataset.GetXml())
            'execute the stored procedure
            CalendarExceptionInsert = CInt(ldb_Database.Execute(Database.ResultType.Scalar, False, True))
        End Function

        Public Sub CalendarExceptionUpdate(ByVal tobjDataset As DataSet)
            Dim ldb_Database As Database
            StripMetadata(tobjDataset)
            ldb_Database = New Database("p_obj_planningexception_update", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ' No ID is passed, so the exception to change must be identified by keys inside the
            ' XML.
            ldb_Database.Add("@xml", tobjDataset.GetXml())
            'execute the stored procedure
            ldb_Database.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Sub CalendarExceptionDeleteByID(ByVal tintEntityID As Integer)
            Dim ldb_Database As Database

            ldb_Database = New Database("p_obj_planningexception_deletebyid", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@id", tintEntityID)
            'execute the stored procedure
            ldb_Database.Execute(Database.ResultType.Scalar, False, True)
        End Sub
#End Region

#Region "Helpers"

        Private Function GetEffectiveCalendar(ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal FacilityID As Integer = -1, Optional ByVal CalendarID As Integer = -1, _
                                              Optional ByVal EmployeeID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1) As DataSet
            Dim ldb_Database As Database
            Dim lds_tmp As DataSet

            ldb_Database = New Database("p_obj_planningcalendar_get_effective", ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@FromDate", FromDate)
            ldb_Database.Add("@ToDate", ToDate)
            If FacilityID > 0 Then
                ldb_Database.Add("@FacilityID", FacilityID)
                ' Nested under the facility test, so a CalendarID is dropped whenever FacilityID
                ' is not positive.
                If CalendarID > 0 Then
                    ldb_Database.Add("@CalendarID", CalendarID)
                End If
            End If
            If EmployeeID > 0 Then
                ldb_Database.Add("@EmployeeID", EmployeeID)
            End If
            If ProductionWorkStationID > 0 Then
                ldb_Database.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If


            'execute the stored procedure
            lds_tmp = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_tmp.DataSetName = Me.TableAlias1
            ' This is a literal table name, though TableAlias5 holds the same text.
            lds_tmp.Tables(0).TableName = "PlanningWorkingTime"

            Return lds_tmp
        End Function

        ''' <summary>
        ''' Shared search for all three owner kinds. Params is positional: index 0 is the row limit,
        ''' index 1 the calendar id and index 2 the name. Elements beyond index 2 are ignored.
        ''' </summary>
        Private Function CalendarSearch(ByVal Params() As Object, Optional ByVal FacilityID As Integer = -1, Optional ByVal EmployeeID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1) As DataSet
            Dim ldb_Database As Database

            'create instance of Database class
            ldb_Database = New Database(Me.StoredProcSearch, Me.ConnectString, True, False, True)

            'set parameters
            ldb_Database.Add("@username", Me.UserName)

            If UBound(Params) < 2 Then
                ' Pads a short array to three elements with Nothing. Because Params is passed
                ' ByVal, the resized array replaces only the local reference and the caller's
                ' array is untouched. For example, {25} becomes {25, Nothing, Nothing}, so only
                ' @rows 25 is sent.
                ReDim Preserve Params(2)
            End If
            ' AndAlso skips the comparison when the value is Nothing. Otherwise the Object is
            ' compared with 0 late-bound, so a numeric string such as "10" passes and a
            ' non-numeric string throws InvalidCastException.
            If Params(0) IsNot Nothing AndAlso Params(0) > 0 Then
                ldb_Database.Add("@rows", Params(0))
            End If

            'id
            If Params(1) IsNot Nothing AndAlso Params(1) > 0 Then
                ldb_Database.Add("@id", Params(1))
            End If

            'name
            If Not String.IsNullOrEmpty(CStr(Params(2))) Then
                ' CStr of Nothing is Nothing, so a padded or absent name adds no @name filter.
                ldb_Database.Add("@name", Params(2))
            End If

            If FacilityID > 0 Then
                ldb_Database.Add("@FacilityID", FacilityID)
            End If

            If EmployeeID > 0 Then
                ldb_Database.Add("@EmployeeID", EmployeeID)
            End If

            If ProductionWorkStationID > 0 Then
                ldb_Database.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If

            'fill the dataset
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lds_tmp.DataSetName = Me.TableAlias1
            ' TableAliasSearch holds the same text as TableAlias1, so the DataSet and its first
            ' table end up with the same name.
            lds_tmp.Tables(0).TableName = Me.TableAliasSearch

            Return lds_tmp
        End Function

        ''' <summary>
        ''' Insert path used by the three per-owner insert methods. It strips the caller's DataSet,
        ''' sends whichever owner IDs are positive along with the XML, and returns the
        ''' StoredProcInsert scalar converted with CInt.
        ''' </summary>
        Private Function InsertAlt(ByVal tobjDataSet As DataSet,
                                   Optional ByVal FacilityID As Integer = -1,
                                   Optional ByVal EmployeeID As Integer = -1,
                                   Optional ByVal ProductionWorkStationID As Integer = -1) As Integer
            Dim ldb_Database As Database
            Me.StripMetadata(tobjDataSet)

            ldb_Database = New Database(Me.StoredProcInsert, Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            If FacilityID > 0 Then
                ldb_Database.Add("@FacilityID", FacilityID)
            End If
            If EmployeeID > 0 Then
                ldb_Database.Add("@EmployeeID", EmployeeID)
            End If
            If ProductionWorkStationID > 0 Then
                ldb_Database.Add("@ProductionWorkStationID", ProductionWorkStationID)
            End If
            ldb_Database.Add("@XML", tobjDataSet.GetXml())

            'execute the stored procedure
            InsertAlt = CInt(ldb_Database.Execute(Database.ResultType.Scalar, False, True))

        End Function
#End Region

#Region "Parent Calendars"
        ''' <summary>
        ''' Tables 0 and 1 are named after the last positive ID checked, in the order facility,
        ''' workstation, employee. For example, passing both a facility and an employee leaves them
        ''' named Employee and EmployeeCalendar.
        ''' </summary>
        Public Function GetParentWithCalendars(Optional ByVal facilityID As Integer = -1, Optional ByVal workStationID As Integer = -1, Optional ByVal employeeID As Integer = -1) As DataSet
            'to what base calendar, facility calendar, employee calendar or work station calendar is pointing
            Dim ldb_Database As New Database("p_obj_planningcalendar_get_calendar_aggregate", Me.ConnectString, True, False, True)

            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            If facilityID > 0 Then
                ldb_Database.Add("@FacilityID", facilityID)
            End If
            If workStationID > 0 Then
                ldb_Database.Add("@WorkStationID", workStationID)
            End If
            If employeeID > 0 Then
                ldb_Database.Add("@EmployeeID", employeeID)
            End If

            'fill the dataset
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lds_tmp.DataSetName = "FacilityWithCalendars"

            If facilityID > 0 Then
                lds_tmp.Tables(0).TableName = "Facility"
                lds_tmp.Tables(1).TableName = "FacilityCalendar"
            End If
            ' For a workstation or an employee, at least fifteen result sets are required; the
            ' last three are named as the location, facility and facility calendar.
            If workStationID > 0 Then
                lds_tmp.Tables(0).TableName = "WorkStation"
                lds_tmp.Tables(1).TableName = "WorkStationCalendar"
                lds_tmp.Tables(12).TableName = "Location"
                lds_tmp.Tables(13).TableName = "Facility"
                lds_tmp.Tables(14).TableName = "FacilityCalendar"
            End If
            If employeeID > 0 Then
                lds_tmp.Tables(0).TableName = "Employee"
                lds_tmp.Tables(1).TableName = "EmployeeCalendar"
                lds_tmp.Tables(12).TableName = "Location"
                lds_tmp.Tables(13).TableName = "Facility"
                lds_tmp.Tables(14).TableName = "FacilityCalendar"
            End If
            ' Tables 2 to 11 are renamed on every call, so at least twelve result sets are needed
            ' even when no ID is positive. With no positive ID, tables 0 and 1 keep their existing
            ' names.
            lds_tmp.Tables(2).TableName = "Calendar"
            lds_tmp.Tables(3).TableName = "WorkWeek"
            lds_tmp.Tables(4).TableName = "TimePeriod"
            lds_tmp.Tables(5).TableName = "WorkWeekDay"
            lds_tmp.Tables(6).TableName = "WorkingTime"
            lds_tmp.Tables(7).TableName = "BaseCalendar"
            lds_tmp.Tables(8).TableName = "PlanningException"
            lds_tmp.Tables(9).TableName = "PlanningExceptionWorkingTime"
            lds_tmp.Tables(10).TableName = "WeekDayWorkingTime"
            lds_tmp.Tables(11).TableName = "WorkWeekTimePeriod"

            Return lds_tmp
        End Function

#End Region


    End Class

End Namespace
