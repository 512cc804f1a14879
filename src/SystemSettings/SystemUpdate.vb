' Fetches update packages and available update versions, alongside the standard insert, update,
' delete, search and get-by-ID procedure names set in the constructor. Both methods pass the user
' name, and the version lookup reduces its result to a single string.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class SystemUpdate

        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemTask"
            Me.TableAlias2 = "SystemTask_Meta"
            Me.TableAliasSearch = "SystemTask"
            Me.StoredProcInsert = "p_obj_systemupdate_insert"
            Me.StoredProcUpdate = "p_obj_systemupdate_update"
            Me.StoredProcDelete = "p_obj_systemupdate_delete"
            Me.StoredProcSearch = "p_obj_systemupdate_search"
            Me.StoredProcGetByID = "p_obj_systemupdate_getbyid"

        End Sub


        Public Function GetUpdateFile(ByVal pVersionnumber As String) As DataSet


            Dim mPD As New Database("p_obj_SystemUpdate_GetFile", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            mPD.Add("@VersionNo", pVersionnumber)
            Dim mDS As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' Only the data set itself is named Update; its tables are not renamed here.
            mDS.DataSetName = "Update"

            Return mDS

        End Function

        Public Function Getlatestversion(ByVal Pversion As String) As String

            Dim mPD As New Database("p_obj_SystemUpdate_GetUpdateVersion", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            ' An empty version string leaves the @Version parameter off the call entirely instead
            ' of sending an empty value.
            If Pversion <> "" Then
                mPD.Add("@Version", Pversion)
            End If
            Dim mDs As DataSet = CType(mPD.Execute(Database.ResultType.DataSet, False, True), DataSet)
            mDs.DataSetName = "Updateversions"
            ' Returns the Version of the first row of the first table. With no table or no row,
            ' the Integer 0 is returned, which converts to the string "0".
            If mDs.Tables.Count > 0 Then
                If mDs.Tables(0).Rows.Count > 0 Then
                    Return mDs.Tables(0).Rows(0).Item("Version")
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function

    End Class

End Namespace
