' Manages scheduled system tasks through standard insert, update, delete, search, get-by-ID and
' delete-by-ID procedures. It adds a to-do list, rescheduling by task ID and logging of task
' executions. Logexecution builds its own one-row data set, sends it as XML, and returns the
' procedure's scalar result as an Integer.
Imports VelveTra.Base

Namespace SystemSettings

    Public Class SystemTask

        Inherits BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "SystemTask"
            Me.TableAlias2 = "SystemTask_Meta"
            Me.TableAlias3 = "SystemTaskExecutions"
            Me.TableAlias4 = "SystemTaskExecutions_Meta"
            Me.TableAliasSearch = "SystemTask"
            Me.StoredProcInsert = "p_obj_systemtask_insert"
            Me.StoredProcUpdate = "p_obj_systemtask_update"
            Me.StoredProcDelete = "p_obj_systemtask_delete"
            Me.StoredProcSearch = "p_obj_systemtask_search"
            Me.StoredProcGetByID = "p_obj_systemtask_getbyid"
            Me.StoredProcDeleteByID = "p_obj_systemtask_deletebyid"

        End Sub


        Public Function GetTodoList() As DataSet

            Dim mPD As New VelveTra.Support.Database("p_obj_systemtask_todolist", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            Dim mDS As DataSet = CType(mPD.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            ' Only the first returned table is renamed, to SystemTasks; any others keep their
            ' names.
            mDS.Tables(0).TableName = "SystemTasks"

            Return mDS

        End Function
        Public Sub AutoReshedule(ByVal pTaskID As Integer)


            Dim mPD As New VelveTra.Support.Database("p_obj_systemtask_reshedule", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            mPD.Add("@TaskID", pTaskID)


            mPD.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)


        End Sub
        ''' <summary>
        ''' Columns are added without types, so they hold strings. When PExecutionID is 0 the column
        ''' stays DBNull and GetXml leaves its element out. For task 7, execution 0, status 1 and
        ''' message "Done", the XML carries SystemTaskID 7, Status 1 and Message Done inside a
        ''' SystemTaskExecution element.
        ''' </summary>
        Public Function Logexecution(ByVal pTaskID As Integer, ByVal PExecutionID As Integer, ByVal pStatus As Integer, ByVal pMessage As String) As Integer

            Dim mDS As New DataSet
            Dim mDT As New DataTable("SystemTaskExecution")
            mDT.Columns.Add("SystemTaskExecutionID")
            mDT.Columns.Add("SystemTaskID")
            mDT.Columns.Add("Status")
            mDT.Columns.Add("Message")
            Dim mDR As DataRow = mDT.NewRow()
            If PExecutionID <> 0 Then
                mDR("SystemTaskExecutionID") = PExecutionID
            End If
            mDR("SystemTaskID") = pTaskID
            mDR("Status") = pStatus
            mDR("Message") = pMessage
            mDT.Rows.Add(mDR)
            mDS.Tables.Add(mDT)

            Dim mPD As New VelveTra.Support.Database("p_obj_systemtask_execute", Me.ConnectString, True, False, True)
            mPD.Add("@username", Me.UserName)
            mPD.Add("@XML", mDS.GetXml)
            Dim mExecutionid As Integer = CInt(mPD.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))
            Return mExecutionid

        End Function

    End Class

End Namespace
