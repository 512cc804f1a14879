' Report definitions stored through the inherited base, plus execution of the stored procedure
' each report names. Execute loads a definition by ID, reads its procedure name, records that name
' in a public field and runs the procedure with positional parameters, returning a DataSet renamed
' to Results. Insert and Update override the base so they can send a File column alongside the
' XML. The remaining methods fetch lookup lists and bulk-report data as single renamed tables, or
' Nothing when the procedure does not return exactly one table.
Option Explicit On

Imports VelveTra.Base
Imports VelveTra.Support

Namespace Report
Public Class Report
    Inherits BaseBusinessObject

    ''' <summary>
    ''' Holds the procedure name from the last Execute call that found one. An empty-name call
    ''' leaves the previous value in place.
    ''' </summary>
    Public mStoreProcedureExecuteName As String = ""

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "Report"
        TableAlias2 = "Report_Meta"
        TableAlias3 = "ReportParameter"
        TableAlias4 = "ReportParameter_Meta"
        TableAliasSearch = "Report"
        StoredProcInsert = "p_obj_Report_insert"
        StoredProcUpdate = "p_obj_Report_update"
        StoredProcDelete = "p_obj_Report_delete"
        StoredProcSearch = "p_obj_Report_search"
        StoredProcGetByID = "p_obj_Report_getbyid"
        StoredProcExport = "p_obj_Report_export"
        StoredProcImport = "p_obj_Report_import"

    End Sub

    Public Function Execute(ByVal tintReportID As Integer, ByVal tarrParameters() As Object, _
                            Optional ByVal tReturnRecords As Boolean = True, _
                            Optional ByVal RptSnapshotIsolation As Boolean = True) As DataSet

        'Need to get the stored procedure name to execute
        Dim tobjDb As Database
        Dim tdstReportResults As DataSet
        Dim tstrStoredProcedure As String
        Dim tstrTempParameter As String
        Dim tintCounter As Integer
        Dim tobjTempValue As Object

        ' The report definition is loaded through the base fetch-by-ID procedure, and its
        ' procedure name is read from it.
        tdstReportResults = MyBase.GetByID(tintReportID)


        ' Requires the Report table to have at least one row. A DBNull in StoredProcedure fails on
        ' the implicit conversion to String.
        tstrStoredProcedure = tdstReportResults.Tables(TableAlias1).Rows(0)("StoredProcedure")


        If tstrStoredProcedure = "" Then
            ' With no procedure to run, the caller gets the definition's first table stripped of
            ' its columns, which is then renamed to Results below.
            tdstReportResults.Tables(0).Columns.Clear()
        Else

            'For user reporting
            mStoreProcedureExecuteName = tstrStoredProcedure

            ' RptSnapshotIsolation is passed as the fifth constructor argument. The other Database
            ' calls in this class pass True there.
            tobjDb = New Database(tstrStoredProcedure, Me.ConnectString, True, False, RptSnapshotIsolation)
            tobjDb.Add("@username", Me.UserName)

            'Add all the parameters
            If Not tarrParameters Is Nothing Then
                ' Example: {5, "", DBNull.Value, "abc"} sends @p1=5, @p2="*", no @p3 and
                ' @p4="abc". The counter still advances past DBNull, so later names keep their
                ' positions.
                For tintCounter = 0 To tarrParameters.Length - 1
                    tobjTempValue = Nothing
                    tstrTempParameter = "@p" & tintCounter + 1
                    tobjTempValue = tarrParameters(tintCounter)
                    If Not IsDBNull(tobjTempValue) Then
                        ' Len returns 0 for an empty string or Nothing, so both become the
                        ' wildcard.
                        If Len(tobjTempValue) = 0 Then
                            tobjTempValue = "*" 'Set to search all (wild card)
                        End If
                        tobjDb.Add(tstrTempParameter, tobjTempValue)
                    End If
                Next
            End If

            ' The definition DataSet is replaced by the procedure's results.
            tdstReportResults = tobjDb.Execute(Database.ResultType.DataSet, False, tReturnRecords)

        End If

        ' Both branches reach this point, so the result must contain at least one table.
        tdstReportResults.DataSetName = "Results"
        tdstReportResults.Tables(0).TableName = "Results"

        Execute = tdstReportResults
    End Function

    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
        Dim mdb As Database
        If StoredProcInsert <> "" Then
            mdb = New Database(StoredProcInsert, Me.ConnectString, True, False, True)
            mdb.Add("@UserName", Me.UserName)
            mdb.Add("@XML", tobjDataSet.GetXml())
            If Not IsDBNull(tobjDataSet.Tables(0).Rows(0)("File")) Then
                mdb.Add("@File", tobjDataSet.Tables(0).Rows(0)("File"))
            End If

            Insert = mdb.Execute(Database.ResultType.Scalar, False, True)
        End If
    End Function

    ''' <summary>
    ''' Because tobjDataSet is typed Object, GetXml and Tables are resolved late at run time. Any
    ''' argument without them fails when it is called.
    ''' </summary>
    Public Overrides Sub Update(ByVal tobjDataSet As Object)
        Dim mdb As Database
        If StoredProcUpdate <> "" Then
            mdb = New Database(StoredProcUpdate, Me.ConnectString, True, False, True)
            mdb.Add("@UserName", Me.UserName)
            mdb.Add("@XML", tobjDataSet.GetXml())
            If Not IsDBNull(tobjDataSet.Tables(0).Rows(0).Item("File")) Then
                mdb.Add("@File", tobjDataSet.Tables(0).Rows(0).Item("File"))
            End If
            mdb.Execute(Database.ResultType.Scalar, False, True)
        End If
    End Sub

    ''' <summary>
    ''' The lookup type is widened to Integer before it is sent. p1 and p2 are left out only when
    ''' they are Nothing, so a DBNull value is still sent.
    ''' </summary>
    Public Function GetReportParameterQueryList(ByVal tnLookupType As Byte, _
                                                ByVal tcSQL As String, _
                                                ByVal p1 As Object, _
                                                ByVal p2 As Object) As DataTable
        'Get query data for lookup
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet
        mobjDatabase = New Database("p_obj_report_parameter_get_list_values", ConnectString, True, False, True)
        mobjDatabase.Add("@username", UserName)
        mobjDatabase.Add("@LookupType", CInt(tnLookupType))
        mobjDatabase.Add("@Sql", tcSQL)
        If Not p1 Is Nothing Then
            mobjDatabase.Add("@p1", p1)
        End If
        If Not p2 Is Nothing Then
            mobjDatabase.Add("@p2", p2)
        End If
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)

        ' Any result other than exactly one table, whether zero or several, returns Nothing
        ' instead of throwing.
        If mobjDataSet.Tables.Count = 1 Then

            Dim dt As DataTable = mobjDataSet.Tables(0)
            dt.TableName = "Report_Parameter_Results"
            GetReportParameterQueryList = dt
        Else
            GetReportParameterQueryList = Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists the bulk reports for the user, returning Nothing unless exactly one table comes back.
    ''' </summary>
    Public Function GetBulkReports() As DataTable
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet
        mobjDatabase = New Database("p_obj_report_getbulk_id", ConnectString, True, False, True)
        mobjDatabase.Add("@username", UserName)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        If mobjDataSet.Tables.Count = 1 Then
            Dim dt As DataTable = mobjDataSet.Tables(0)
            dt.TableName = "BulkReports"
            GetBulkReports = dt
        Else
            GetBulkReports = Nothing
        End If
    End Function

    Public Function GetBulkReportParameters(ByVal pReports As String) As DataTable
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet
        mobjDatabase = New Database("p_obj_report_getbulk_parameters", ConnectString, True, False, True)
        mobjDatabase.Add("@username", UserName)
        mobjDatabase.Add("@XML", pReports)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        If mobjDataSet.Tables.Count = 1 Then
            Dim dt As DataTable = mobjDataSet.Tables(0)
            dt.TableName = "BulkReportParameters"
            GetBulkReportParameters = dt
        Else
            GetBulkReportParameters = Nothing
        End If
    End Function

End Class
End Namespace
