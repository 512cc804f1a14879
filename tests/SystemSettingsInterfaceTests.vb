''' <summary>SET jobs 14 to 26: modules, options, tasks, interfaces, barcodes and users, run through the database stand-in.</summary>
Public Class SystemSettingsInterfaceTests
    Private Const Who As String = "tester"

    Private Shared Function Data(ParamArray tables() As DataTable) As DataSet
        Dim result As New DataSet()
        For Each table In tables
            result.Tables.Add(table)
        Next
        Return result
    End Function

    Private Shared Function Names(data As DataSet) As String()
        Return data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray()
    End Function

    Private Shared Sub FailOn(procedure As String, message As String)
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {procedure, message}))
    End Sub

    ''' <summary>Loads p_x, p_x_2 ... with one row each, so the code can rename tables by position.</summary>
    Private Shared Sub LoadSets(procedure As String, count As Integer)
        For i = 1 To count
            StandIn.Load(StandIn.MakeTable(procedure & If(i = 1, "", "_" & i), "ID,Name", {i, "row" & i}, {i, "more" & i}))
        Next
    End Sub

    ''' <summary>What a caller hands the script object as its progress display (late bound).</summary>
    Public Class ProgressShown
        Public Shown As Boolean
        Public Property Status As String
        Public Property MaxProgressValue As Integer
        Public Property ProgressValue As Integer
        Public Sub Show()
            Shown = True
        End Sub
    End Class

    <Fact>
    Public Sub SET14_ModuleNavigation_NamesObjectsReportsAndVideos()
        StandIn.Reset()
        LoadSets("p_obj_systemmodule_get_module_objects", 1)
        LoadSets("p_obj_systemmodule_get_navigatation_form_details", 4)
        Dim modules As New SystemSettings.SystemModule(Who, StandIn.Url)
        Dim objects = modules.GetModuleObjects("Full")
        Assert.Equal({"Root", "SystemObjects"}, {objects.DataSetName, objects.Tables(0).TableName})
        Assert.Equal("Full", StandIn.Sent("p_obj_systemmodule_get_module_objects")("@access_type"))
        Assert.Equal({"SystemObjects", "ReportGroups", "Reports", "Videos"}, Names(modules.GetNavigationFormDetails(3)))
        Assert.Equal("3", StandIn.Sent("p_obj_systemmodule_get_navigatation_form_details")("@id"))
        StandIn.Reset()
        LoadSets("p_obj_systemmodule_get_navigatation_form_details", 3)
        Assert.Equal({"SystemObjects", "ReportGroups", "Reports"}, Names(modules.GetNavigationFormDetails(4)))
    End Sub

    <Fact>
    Public Sub SET15_Attachments_FileSentApartFromTheXml()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_systemobjectattachment_insert", "ID", {12}),
                     StandIn.MakeTable("p_obj_systemobjectattachment_getbykey", "SystemObjectAttachmentID,FilePath", {12, "a.pdf"}, {13, "b.pdf"}))
        Dim attachments As New SystemSettings.SystemObjectAttachment(Who, StandIn.Url)
        Dim row = Data(StandIn.MakeTable("SystemObjectAttachment", "SystemObjectID,FileImage,FilePath", {3, New Byte() {1, 2, 3}, "C:\a.pdf"}))
        Assert.Equal(12, attachments.Insert(row))
        Dim sent = StandIn.Sent("p_obj_systemobjectattachment_insert")
        Assert.Equal({"AQID", "C:\a.pdf"}, {sent("@FileImage"), sent("@FilePath")})
        Assert.DoesNotContain("AQID", sent("@XML"))
        Dim saved = Data(StandIn.MakeTable("SystemObjectAttachment", "SystemObjectAttachmentID,FileImage,FilePath", {12, New Byte() {4, 5}, "C:\b.pdf"}))
        attachments.Update(saved)
        Assert.Equal({"BAU=", "C:\b.pdf"}, {StandIn.Sent("p_obj_systemobjectattachment_update")("@FileImage"), StandIn.Sent("p_obj_systemobjectattachment_update")("@FilePath")})
        Dim byKey = attachments.GetByID(3, 7)
        Assert.Equal({"SystemObjectAttachmentObject", "SystemObjectAttachment"}, {byKey.DataSetName, byKey.Tables(0).TableName})
        Assert.Equal(2, byKey.Tables(0).Rows.Count)
        Assert.Equal({"3", "7"}, {StandIn.Sent("p_obj_systemobjectattachment_getbykey")("@SystemObjectID"), StandIn.Sent("p_obj_systemobjectattachment_getbykey")("@SystemObjectKey")})
    End Sub

    <Fact>
    Public Sub SET16_SystemOptions_AllValueVersionsCurrencyAndOne()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getall", "SystemOptionID,Value", {12, "x"}, {0, "7.2"}, {95, "7.1;7.2"}),
                     StandIn.MakeTable("p_obj_systemoption_getall_2", "Field", {"Value"}),
                     StandIn.MakeTable("p_obj_systemoption_getcurrency", "CurrencyID,Code", {2, "EUR"}),
                     StandIn.MakeTable("p_obj_systemoption_getoptionbyid", "SystemOptionID,Value", {5, "on"}))
        Dim options As New SystemSettings.SystemOption(Who, StandIn.Url)
        Dim all = options.GetAll()
        Assert.Equal({"SystemOption", "SystemOption_Meta"}, Names(all))
        Assert.Equal(3, all.Tables(0).Rows.Count)
        options.SetValue(12, "y")
        Assert.Equal({"12", "y"}, {StandIn.Sent("p_obj_systemoption_set_value")("@id"), StandIn.Sent("p_obj_systemoption_set_value")("@value")})
        Assert.Equal("7.2", options.GetDBVersion())
        Assert.Equal("7.1;7.2", options.GetClientSupportedVersions())
        Assert.Equal("EUR", options.GetSystemCurrencyCode())
        Assert.Equal("on", options.GetSpecificOption(5).Tables(0).Rows(0)("Value"))
        Assert.Equal("5", StandIn.Sent("p_obj_systemoption_getoptionbyid")("@id"))
        ' Without the rows: "0", "0", "" and, on a failure, Nothing.
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getall", "SystemOptionID,Value", {12, "x"}),
                     StandIn.MakeTable("p_obj_systemoption_getcurrency", "CurrencyID,Code"))
        FailOn("p_obj_systemoption_getoptionbyid", "no option")
        Assert.Equal({"0", "0", ""}, {options.GetDBVersion(), options.GetClientSupportedVersions(), options.GetSystemCurrencyCode()})
        Assert.Null(options.GetSpecificOption(5))
    End Sub

    <Fact>
    Public Sub SET17_ScheduledTasks_TodoRescheduleAndLog()
        StandIn.Reset()
        LoadSets("p_obj_systemtask_todolist", 1)
        StandIn.Load(StandIn.MakeTable("p_obj_systemtask_execute", "ID", {9}))
        Dim tasks As New SystemSettings.SystemTask(Who, StandIn.Url)
        Dim todo = tasks.GetTodoList()
        Assert.Equal({"SystemTasks", "row1"}, {todo.Tables(0).TableName, todo.Tables(0).Rows(0)("Name")})
        tasks.AutoReshedule(4)
        Assert.Equal("4", StandIn.Sent("p_obj_systemtask_reshedule")("@TaskID"))
        Assert.Equal(9, tasks.Logexecution(4, 0, 1, "started"))
        Dim xml = StandIn.Sent("p_obj_systemtask_execute")("@XML")
        Assert.Contains("<SystemTaskExecution>", xml)
        Assert.Contains("<SystemTaskID>4</SystemTaskID>", xml)
        Assert.Contains("<Message>started</Message>", xml)
        Assert.DoesNotContain("SystemTaskExecutionID", xml)
        tasks.Logexecution(4, 9, 2, "done")
        Assert.Contains("<SystemTaskExecutionID>9</SystemTaskExecutionID>", StandIn.Sent("p_obj_systemtask_execute")("@XML"))
    End Sub

    <Fact>
    Public Sub SET18_SystemUpdates_FileAndLatestVersion()
        StandIn.Reset()
        LoadSets("p_obj_SystemUpdate_GetFile", 1)
        StandIn.Load(StandIn.MakeTable("p_obj_SystemUpdate_GetUpdateVersion", "Version", {"7.3"}, {"7.4"}))
        Dim updates As New SystemSettings.SystemUpdate(Who, StandIn.Url)
        Dim file = updates.GetUpdateFile("7.2")
        Assert.Equal({"Update", "row1"}, {file.DataSetName, file.Tables(0).Rows(0)("Name")})
        Assert.Equal("7.2", StandIn.Sent("p_obj_SystemUpdate_GetFile")("@VersionNo"))
        Assert.Equal("7.3", updates.Getlatestversion("7.1"))
        Assert.Equal("7.1", StandIn.Sent("p_obj_SystemUpdate_GetUpdateVersion")("@Version"))
        StandIn.Load(StandIn.MakeTable("p_obj_SystemUpdate_GetUpdateVersion", "Version"))
        Assert.Equal("0", updates.Getlatestversion(""))
        Assert.False(StandIn.Sent("p_obj_SystemUpdate_GetUpdateVersion").ContainsKey("@Version"))
    End Sub
End Class
