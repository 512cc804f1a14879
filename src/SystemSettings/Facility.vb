' Reads facility data through stored procedures and shapes the results for callers. The
' constructor hands the user name and connection string to the base class and fills in the table
' aliases and the p_obj_Facility procedure names. Each query method builds its own Database call,
' adds the current user name and any ID, executes it as a DataSet and renames the returned tables
' so callers can find them by name. GetFacilityDetails and GetFacilityDefaultLocations run the
' same procedure and differ only in which result tables they keep.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
    Public Class Facility
        Inherits BaseBusinessObject

#Region "Enumerations"

#End Region

#Region "New"

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            ' These six aliases cover the facility, its weekly task and process capacity tables,
            ' and a _Meta companion for each. They are set on inherited properties, and the query
            ' methods below use literal names instead.
            Me.TableAlias1 = "Facility"
            Me.TableAlias2 = "Facility_Meta"
            Me.TableAlias3 = "FacilityTaskWeeklyCapacity"
            Me.TableAlias4 = "FacilityTaskWeeklyCapacity_Meta"
            Me.TableAlias5 = "FacilityProcessWeeklyCapacity"
            Me.TableAlias6 = "FacilityProcessWeeklyCapacity_Meta"
            Me.TableAliasSearch = "Facility"

            Me.StoredProcInsert = "p_obj_Facility_insert"
            Me.StoredProcUpdate = "p_obj_Facility_update"
            Me.StoredProcDelete = "p_obj_Facility_delete"
            Me.StoredProcSearch = "p_obj_Facility_search"
            Me.StoredProcGetByID = "p_obj_Facility_getbyid"
            Me.StoredProcImport = ""
            Me.StoredProcExport = ""

            Me.StoredProcDeleteByID = "p_obj_Facility_deletebyid"
        End Sub
#End Region

#Region "Facility Queries"

        ''' <summary>
        ''' Overridable, so a subclass can replace this fetch. GetFacilityDefaultLocations calls the
        ''' same procedure with the same parameters, so any change to that procedure's output
        ''' affects both methods.
        ''' </summary>
        Public Overridable Function GetFacilityDetails(ByVal FacilityID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_facility_getdetails", Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@FacilityID", FacilityID)
            'execute the stored procedure
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_tmp.DataSetName = "Facility"
            lds_tmp.Tables(0).TableName = "Facility"
            ' Assumes at least two result sets; with fewer, Tables(1) throws before anything is
            ' returned.
            lds_tmp.Tables(1).TableName = "Locations"

            Return lds_tmp
        End Function

        Public Function GetFacilityDefaultLocations(ByVal FacilityID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_facility_getdetails", Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@FacilityID", FacilityID)
            'execute the stored procedure
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)
            lds_tmp.DataSetName = "Facility"
            lds_tmp.Tables(0).TableName = "Facility"
            ' Drops the second result set, the one GetFacilityDetails names Locations. Any later
            ' set then shifts down to index 1 and keeps its existing name.
            lds_tmp.Tables.RemoveAt(1)

            Return lds_tmp
        End Function

        Public Function GetFacilityReportTemplate(ByVal FacilityID As Integer) As DataSet
            Dim ldb_Database As New Database("p_obj_facility_getreporttemplates", Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            ldb_Database.Add("@FacilityID", FacilityID)
            'execute the stored procedure
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_tmp.DataSetName = "FacilityReportTemplates"
            ' Only the first result set is named; any further sets keep their existing names.
            lds_tmp.Tables(0).TableName = "FacilityReportTemplates"

            Return lds_tmp
        End Function

        Public Function GetDefaultFacilityNestingDetails() As DataSet
            Dim ldb_Database As New Database("p_obj_facility_getdefaultnestingdetails", Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@username", Me.UserName)
            'execute the stored procedure
            Dim lds_tmp As DataSet = CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

            lds_tmp.DataSetName = "FacilityNestingDetails"
            lds_tmp.Tables(0).TableName = "FacilityNestingDetails"

            Return lds_tmp
        End Function

        Public Function GetDivisionName(FacilityID As Integer) As String
            Dim ldb_database As New Database("p_obj_lookup_search", ConnectString, True, False, True)
            ldb_database.Add("@username", UserName)
            ' The literal DivisionName is sent as @name and is also read back as the column name
            ' below, so both must change together.
            ldb_database.Add("@name", "DivisionName")
            ldb_database.Add("@id", FacilityID)

            ' Reads the first row of the first table with no check, so an empty result makes
            ' Rows(0) throw. The Object item is converted to String implicitly on return.
            Return ldb_database.Execute(Database.ResultType.DataSet, False, True).Tables(0).Rows(0).Item("DivisionName")

        End Function

#End Region


    End Class
End Namespace
