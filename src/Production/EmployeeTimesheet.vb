' Reads and saves one employee's weekly timesheet and fetches that employee's hourly rates, each
' through one stored procedure call made with the Database helper. The constructor gives the base
' class its table aliases and procedure names. The get-by-ID and update procedures it registers
' are the same ones the two timesheet methods call directly. Every call passes the current
' UserName first, then the employee ID and, for timesheets, the start date of the week.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Xml
Imports System.Data

Namespace Production

    Public Class EmployeeTimesheet

        Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "EmployeeTimesheet"
            TableAlias2 = "EmployeeTimesheet_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "EmployeeTimesheet"
            StoredProcUpdate = "p_obj_production_employee_timesheet_update"
            StoredProcSearch = "p_obj_production_employee_timesheet_search"
            StoredProcGetByID = "p_obj_production_employee_timesheet_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = ""

        End Sub

#End Region

#Region "Methods"

        Public Function GetEmployeeTimeSheet(ByVal pintEmployeeID As Integer, ByVal pdteStartDate As Date) As DataSet

            Dim objDatabase As New Database("p_obj_production_employee_timesheet_getbyid", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@StartDate", pdteStartDate)
            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)
            ' The procedure must return at least two result sets; the first is renamed
            ' WeeklyTimesheet and the second TotalTime so callers can reach them by name instead
            ' of by index.
            objDataSet.Tables(0).TableName = "WeeklyTimesheet"
            objDataSet.Tables(1).TableName = "TotalTime"

            Return objDataSet

        End Function

        Public Sub UpdateEmployeeTimeSheet(ByVal pobjDS As DataSet, ByVal pintEmployeeID As Integer, ByVal pdteStartDate As Date)

            Dim objDatabase As New Database("p_obj_production_employee_timesheet_update", ConnectString)

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@EmployeeID", pintEmployeeID)
            objDatabase.Add("@StartDate", pdteStartDate)
            ' The whole DataSet, every table included, goes to the procedure as one XML string
            ' from GetXml, and the value returned by Execute is not used.
            objDatabase.Add("@XML", pobjDS.GetXml())

            objDatabase.Execute(Database.ResultType.Scalar, False)

        End Sub

        Public Function GetEmployeeHourlyRates(ByVal pintEmployeeID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_lookup_get_extended", ConnectString)
            Dim objDataSet As DataSet


            objDatabase.Add("@username", UserName)
            ' The generic lookup procedure picks its list by this name and receives the employee
            ' ID as its first positional argument, @p1.
            objDatabase.Add("@lookup_name", "EMPLOYEEHOURLYRATE")
            objDatabase.Add("@p1", pintEmployeeID)
            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)

            Return objDataSet
        End Function

#End Region

    End Class

End Namespace
