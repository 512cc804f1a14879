Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Production

    ''' <summary>
    ''' Data-access object for employees. Hourly rates and processes are held in child tables under
    ''' aliases 3-4 and 5-6.
    ''' </summary>
    Public Class Employee
        Inherits BaseBusinessObject

#Region "Constructors"

        ''' <summary>
        ''' Passes the user name and connection string to the base constructor first, so the table
        ''' aliases and procedure names assigned below are set after it has run.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "Employee"
            TableAlias2 = "Employee_Meta"
            TableAlias3 = "EmployeeHourlyRate"
            TableAlias4 = "EmployeeHourlyRate_Meta"
            ' The search alias reuses the main table name rather than naming a separate result
            ' table.
            TableAliasSearch = "Employee"
            TableAlias5 = "EmployeeProcess"
            TableAlias6 = "EmployeeProcess_Meta"

            ' Each of the eight operations is bound to its own stored procedure, all named after
            ' the pattern p_obj_employee_ followed by the operation.
            StoredProcInsert = "p_obj_employee_insert"
            StoredProcUpdate = "p_obj_employee_update"
            StoredProcDelete = "p_obj_employee_delete"
            StoredProcSearch = "p_obj_employee_search"
            StoredProcGetByID = "p_obj_employee_getbyid"
            StoredProcExport = "p_obj_employee_export"
            StoredProcImport = "p_obj_employee_import"
            StoredProcDeleteByID = "p_obj_employee_deletebyid"
        End Sub

#End Region

    End Class

End Namespace
