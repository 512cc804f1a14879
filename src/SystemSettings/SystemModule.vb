' Wraps stored procedures that return module and navigation data for the current user. Each result
' is shaped into a data set named Root with fixed table names, so callers can find tables by name.
' The constructor sets only the SystemModule table alias and a get-by-ID procedure, leaving every
' other procedure name empty. Both query methods pass the user name given at construction.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class SystemModule

        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemModule"
            Me.TableAlias2 = ""
            Me.TableAliasSearch = ""
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_systemmodule_getbyid"

        End Sub

        ''' <summary>
        ''' Sends the user name and access type, then names the result Root. The first table is
        ''' renamed SystemObjects only when one came back, so an empty result returns as an empty
        ''' Root data set.
        ''' </summary>
        Public Function GetModuleObjects(ByVal tstrAccessType As String) As DataSet

            Dim mPD As New VelveTra.Support.Database("p_obj_systemmodule_get_module_objects", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            mPD.Add("@access_type", tstrAccessType)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            mDS.DataSetName = "Root"
            If mDS.Tables.Count <> 0 Then
                mDS.Tables(0).TableName = "SystemObjects"
            End If

            Return mDS

        End Function
        Public Function GetNavigationFormDetails(ByVal intSystemModule As Integer) As DataSet

            Dim mPD As New VelveTra.Support.Database("p_obj_systemmodule_get_navigatation_form_details", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            mPD.Add("@id", intSystemModule)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            mDS.DataSetName = "Root"
            If mDS.Tables.Count <> 0 Then
                ' Tables are named by position: index 1 is ReportGroups and index 2 is Reports.
                ' Index 3 becomes Videos only when four or more tables came back, so a three-table
                ' result still returns three named tables.
                mDS.Tables(0).TableName = "SystemObjects"
                mDS.Tables(1).TableName = "ReportGroups"
                mDS.Tables(2).TableName = "Reports"
                If mDS.Tables.Count >= 4 Then
                    mDS.Tables(3).TableName = "Videos"
                End If
            End If

            Return mDS

        End Function

    End Class

End Namespace
