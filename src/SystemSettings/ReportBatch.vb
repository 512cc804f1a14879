' Configures the report batch business object and adds a lookup by name. The constructor names
' seven tables (the batch, its metadata, parameters, parameter details, reports, report parameter
' names and a lookup table) and registers the p_obj_reportbatch procedures. GetbyName runs
' p_obj_reportbatch_getbyname with the user name and batch name.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
    Public Class ReportBatch
        Inherits BaseBusinessObject

#Region "Enumerations"
#End Region

#Region "New"
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "ReportBatch"
            Me.TableAlias2 = "ReportBatch_Meta"
            Me.TableAlias3 = "ReportBatch_params"
            Me.TableAlias4 = "ReportBatch_params_detail"
            Me.TableAlias5 = "ReportBatch_reports"
            Me.TableAlias6 = "ReportBatch_report_param_names"
            Me.TableAlias7 = "ReportBatch_lookup_dummy"
            Me.TableAliasSearch = "ReportBatch"

            Me.StoredProcInsert = "p_obj_reportbatch_insert"
            Me.StoredProcUpdate = "p_obj_reportbatch_update"
            Me.StoredProcDelete = "p_obj_reportbatch_delete"
            Me.StoredProcSearch = "p_obj_reportbatch_search"
            Me.StoredProcGetByID = "p_obj_reportbatch_getbyid"
            Me.StoredProcDeleteByID = "p_obj_reportbatch_delete"
        End Sub
#End Region

        Public Function GetbyName(ByVal Name As String) As DataSet
            Dim ldb_Database As New Database("p_obj_reportbatch_getbyname", Me.ConnectString, True, False, True)
            'set parameters
            ldb_Database.Add("@UserName", Me.UserName)
            ' Unlike the other getters in these classes, neither the returned DataSet nor its
            ' tables are renamed, so callers see whatever names Execute assigns.
            ldb_Database.Add("@Name", Name)
            'execute the stored procedure
            Return CType(ldb_Database.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Function


    End Class
End Namespace
