' Registers the report tables under six aliases: system reports, user reports and report batches,
' each with a meta table, plus a Report search alias. Only the get-by-ID procedure is set; every
' other procedure name is left empty.
Imports VelveTra.Base
Imports System.Data.SqlClient
Imports VelveTra.Support

Namespace SystemSettings
    Public Class SystemReport
        Inherits BaseBusinessObject


        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemReport"
            Me.TableAlias2 = "SystemReport_Meta"
            Me.TableAlias3 = "UserReport"
            Me.TableAlias4 = "UserReport_Meta"
            Me.TableAlias5 = "ReportBatch"
            Me.TableAlias6 = "ReportBatch_Meta"
            Me.TableAliasSearch = "Report"
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_SystemReports_getbyid"


        End Sub

    End Class
End Namespace
