Imports System.IO
Imports VelveTra.SystemNotification

''' <summary>BASE jobs of the objects built on BaseBusinessObject: reports, system notifications, additions.</summary>
Public Class BaseObjectsTests
    ''' <summary>The caller's own addition class: Additions is MustInherit.</summary>
    Private Class Addition
        Inherits VelveTra.Additions
        ''' <summary>
        ''' Additions cannot be created directly, so this parameterless subclass lets the test write
        ''' New Addition(); it passes the same user name and StandIn.Url as every other object in
        ''' these tests.
        ''' </summary>
        Public Sub New()
            MyBase.New("tester", StandIn.Url)
        End Sub
    End Class

    Private Function SentXml(procedure As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml(StandIn.Sent(procedure)("@XML"))
        Return doc
    End Function

    <Fact>
    Public Sub ReportDefinitions_CrudWithTheFileImportExport()
        ' Reset comes first so that the expected IDs (1, then 2) and the calls in StandIn.Sent
        ' depend only on this test.
        StandIn.Reset()
        Dim reports As New VelveTra.Report.Report("tester", StandIn.Url)
        Dim data As New DataSet()
        ' ReportID 0 marks a new record. File holds raw bytes, and the insert is expected to send
        ' them as encoded text in a separate @File parameter.
        data.Tables.Add(StandIn.MakeTable("Report", "ReportID,Name,StoredProcedure,File", {0, "Costs", "p_rpt_costs", New Byte() {1, 2, 3}}))
        Assert.Equal(1, reports.Insert(data))
        Assert.Equal("AQID", StandIn.Sent("p_obj_Report_insert")("@File"))
        data.Tables(0).Rows(0)("Name") = "Weights"
        ' With File set to DBNull, the second insert must leave @File out altogether rather than
        ' send an empty value.
        data.Tables(0).Rows(0)("File") = DBNull.Value
        Assert.Equal(2, reports.Insert(data))
        Assert.False(StandIn.Sent("p_obj_Report_insert").ContainsKey("@File"))
        ' An unfiltered search returns both inserts in insert order. This shows that reusing the
        ' same DataSet still stored a second record.
        Assert.Equal({"Costs", "Weights"}, reports.Search({10, DBNull.Value, ""}).Tables("Report").Rows.Cast(Of DataRow).Select(Function(r) r("Name")))

        ' Load queues result tables by procedure name. The _2, _3 and _4 suffixes supply the
        ' second, third and fourth tables of one call, which GetByID is expected to name
        ' Report_Meta, ReportParameter and ReportParameter_Meta.
        StandIn.Load(StandIn.MakeTable("p_obj_Report_getbyid", "ReportID,Name,StoredProcedure,File", {1, "Costs", "p_rpt_costs", New Byte() {4, 5}}),
                     StandIn.MakeTable("p_obj_Report_getbyid_2", "Field", {"Name"}),
                     StandIn.MakeTable("p_obj_Report_getbyid_3", "ReportParameterID,ReportID,Name", {1, 1, "From"}, {2, 1, "To"}),
                     StandIn.MakeTable("p_obj_Report_getbyid_4", "Field", {"Name"}))
        Dim byId = reports.GetByID(1)
        Assert.Equal({"Report", "Report_Meta", "ReportParameter", "ReportParameter_Meta"}, byId.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        byId.Tables("Report").Rows(0)("Name") = "Costs by job"
        ' Update is expected to send the row's File bytes as @File and the rest of the record,
        ' including the changed Name, in @XML.
        reports.Update(byId)
        Assert.Equal("BAU=", StandIn.Sent("p_obj_Report_update")("@File"))
        Assert.Equal("Costs by job", SentXml("p_obj_Report_update").SelectSingleNode("//Report/Name").InnerText)
        ' Deleting by DataSet sends the whole object as XML, so both ReportParameter rows of the
        ' loaded report appear in what is sent.
        reports.Delete(byId)
        Assert.Equal(2, SentXml("p_obj_Report_delete").SelectNodes("//ReportParameter").Count)
        ' Reports refuse delete by integer ID with this exact message, whereas CostCode accepts
        ' it.
        Assert.Equal("Sorry, this object does not support this functionality", Assert.Throws(Of Exception)(Sub() reports.Delete(1)).Message)

        StandIn.Load(StandIn.MakeTable("p_obj_Report_export", "XML", {"<Report><Name>Costs</Name></Report>"}),
                     StandIn.MakeTable("p_obj_Report_import", "Status,Message", {0, ""}))
        Assert.Contains("<Name>Costs</Name>", reports.Export("1"))
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Reports><Report><Name>A</Name></Report><Report><Name>B</Name></Report></Reports>")
        ' A batch size of 2 with two records gives a single call. The file's own root element is
        ' replaced by an Import element around the records.
        reports.Import(file, 2)
        Assert.Equal("<Import><Report><Name>A</Name></Report><Report><Name>B</Name></Report></Import>", StandIn.Sent("p_obj_Report_import")("@XML"))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub RunAReport_ThroughTheProcedureItsDefinitionNames()
        StandIn.Reset()
        ' These are seeded definitions. ID 3 names p_rpt_costs as its procedure, and ID 4 has an
        ' empty StoredProcedure. The p_rpt_costs rows are what running ID 3 should return.
        StandIn.Load(StandIn.MakeTable("Report", "ReportID,Name,StoredProcedure", {3, "Costs", "p_rpt_costs"}, {4, "Heading", ""}),
                     StandIn.MakeTable("p_rpt_costs", "Job,Cost", {"J1", 10.5}, {"J2", 4.0}))
        Dim reports As New VelveTra.Report.Report("tester", StandIn.Url)
        ' Values are numbered from @p1 by position. As asserted below, "" is sent as "*", DBNull
        ' is left out (so there is no @p3), and 5 goes as "5".
        Dim results = reports.Execute(3, {"A", "", DBNull.Value, 5})
        Assert.Equal("Results", results.DataSetName)
        Assert.Equal({"J1", "J2"}, results.Tables("Results").Rows.Cast(Of DataRow).Select(Function(r) r("Job")))
        ' Execute first reads the definition through p_obj_Report_getbyid, then calls the
        ' procedure that the definition names.
        Assert.Equal({"p_obj_Report_getbyid", "p_rpt_costs"}, StandIn.Procedures())
        Assert.Equal({"@username=tester", "@p1=A", "@p2=*", "@p4=5"}, StandIn.Sent("p_rpt_costs").Select(Function(p) p.Key & "=" & p.Value))
        Assert.Equal("p_rpt_costs", reports.mStoreProcedureExecuteName)

        ' A definition with no procedure yields one empty Results table. Only its getbyid call is
        ' added, so the count goes from 2 to 3.
        Dim heading = reports.Execute(4, Nothing)
        Assert.Equal("Results", heading.Tables(0).TableName)
        Assert.Equal(0, heading.Tables(0).Columns.Count)
        Assert.Equal(3, StandIn.Procedures().Count)
    End Sub

    <Fact>
    Public Sub ReportLookups_OneTableEachOrNothing()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_report_parameter_get_list_values", "ID,Name", {1, "Main yard"}, {2, "Paint shop"}),
                     StandIn.MakeTable("p_obj_report_getbulk_id", "ReportID", {3}, {4}),
                     StandIn.MakeTable("p_obj_report_getbulk_parameters", "ReportID,Name", {3, "From"}),
                     StandIn.MakeTable("p_obj_report_getbulk_parameters_2", "Extra", {1}))
        Dim reports As New VelveTra.Report.Report("tester", StandIn.Url)
        ' The lookup type goes as @LookupType and the SQL text as @Sql, and the value 0 is bound
        ' as @p1. The Nothing in last place adds no parameter.
        Dim list = reports.GetReportParameterQueryList(2, "select ID, Name from Facility where ID > @p1", 0, Nothing)
        Assert.Equal("Report_Parameter_Results", list.TableName)
        Assert.Equal(2, list.Rows.Count)
        Assert.Equal({"@username=tester", "@LookupType=2", "@Sql=select ID, Name from Facility where ID > @p1", "@p1=0"},
                     StandIn.Sent("p_obj_report_parameter_get_list_values").Select(Function(p) p.Key & "=" & p.Value))
        Dim bulk = reports.GetBulkReports()
        Assert.Equal("BulkReports", bulk.TableName)
        Assert.Equal(4, bulk.Rows(1)("ReportID"))
        ' Two tables are queued for the parameters procedure, and the method is expected to return
        ' Nothing. The XML argument is still passed through unchanged.
        Assert.Null(reports.GetBulkReportParameters("<Reports><ReportID>3</ReportID></Reports>"))
        Assert.Equal("<Reports><ReportID>3</ReportID></Reports>", StandIn.Sent("p_obj_report_getbulk_parameters")("@XML"))
    End Sub

    <Fact>
    Public Sub NotificationSettings_SendOnlyTheFlagsOfTheEvent()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_systemobject_notification_settings_search", "SystemObjectID,Insert", {7, True}, {8, False}))
        Dim settings As New SystemNotifcationSettings("tester", StandIn.Url)
        Dim flags = Function() String.Join(",", StandIn.Sent("p_obj_systemobject_update_notification_settings").Select(Function(p) p.Key & "=" & p.Value))
        ' Enabling a single event sends only that event's flag as 1. All sends all three flags,
        ' and disabling sends the flag as 0.
        settings.EnableNotification(7, SystemNotifcationSettings.NotficationEventType.Update)
        Assert.Equal("@username=tester,@id=7,@Update=1", flags())
        settings.EnableNotification(7, SystemNotifcationSettings.NotficationEventType.All)
        Assert.Equal("@username=tester,@id=7,@Insert=1,@Update=1,@Delete=1", flags())
        settings.DisableNotification(8, SystemNotifcationSettings.NotficationEventType.Delete)
        Assert.Equal("@username=tester,@id=8,@Delete=0", flags())
        ' SetNotification always sends all three flags, as 1 or 0, whatever their values.
        settings.SetNotification(8, True, False, True)
        Assert.Equal("@username=tester,@id=8,@Insert=1,@Update=0,@Delete=1", flags())
        Assert.Equal(2, settings.GetNotificationSettings().Tables(0).Rows.Count)
        Assert.Equal("tester", StandIn.Sent("p_obj_systemobject_notification_settings_search")("@username"))
    End Sub

    <Fact>
    Public Sub NotificationQueue_CrudAndTheMessageStates()
        StandIn.Reset()
        Dim messages As New SystemNotificationMessage("tester", StandIn.Url)
        ' Two inserts with ID 0 get IDs 1 and 2 in order, so GetByID(2) finds the second message.
        For Each message In {"Order 1 approved", "Order 2 approved"}
            Dim data As New DataSet()
            data.Tables.Add(StandIn.MakeTable("SystemNotificationMessage", "SystemNotificationMessageID,Message", {0, message}))
            messages.Insert(data)
        Next
        Dim byId = messages.GetByID(2)
        Assert.Equal("Order 2 approved", byId.Tables("SystemNotificationMessage").Rows(0)("Message"))
        byId.Tables(0).Rows(0)("Message") = "Order 2 rejected"
        messages.Update(byId)
        ' After deleting ID 1, the search should return only the updated second message.
        messages.Delete(1)
        Assert.Equal({"Order 2 rejected"}, messages.Search({10, DBNull.Value, ""}).Tables("SystemNotificationMessage").Rows.Cast(Of DataRow).Select(Function(r) r("Message")))

        ' With no result queued, MarkAsProcessing reports True. Once the procedure returns Result
        ' 1, it reports False.
        Assert.True(messages.MarkAsProcessing(2))
        StandIn.Load(StandIn.MakeTable("p_obj_systemnotificationmessage_markasprocessing", "Result", {1}))
        Assert.False(messages.MarkAsProcessing(2))
        messages.MarkAsProcessed(2)
        ' Values are sent in order: user name, then ID. @notes appears only when notes are given.
        Assert.Equal({"tester", "2"}, StandIn.Sent("p_obj_systemnotificationmessage_markasprocessed").Values)
        messages.MarkAsProcessed(2, "sent by mail")
        Assert.Equal("sent by mail", StandIn.Sent("p_obj_systemnotificationmessage_markasprocessed")("@notes"))
        messages.MarkAsFailed(2, "no mail server")
        Assert.Equal({"tester", "2", "no mail server"}, StandIn.Sent("p_obj_systemnotificationmessage_markasfailed").Values)
        messages.Reset(2)
        Assert.Equal({"tester", "2"}, StandIn.Sent("p_obj_systemnotificationmessage_reset").Values)
    End Sub

    <Fact>
    Public Sub Additions_CrudThroughTheCallersSubclass()
        StandIn.Reset()
        Dim additions As New Addition()
        For Each name In {"Galvanising", "Delivery"}
            Dim data As New DataSet()
            data.Tables.Add(StandIn.MakeTable("Addition", "AdditionID,Name,Amount", {0, name, 12.5}))
            data.Tables.Add(StandIn.MakeTable("Addition_Meta", "Field", {"Name"}))
            additions.Insert(data)
            ' Insert removes the _Meta table from the caller's DataSet, so each loop pass starts a
            ' fresh DataSet.
            Assert.False(data.Tables.Contains("Addition_Meta"))
        Next
        ' "Del*" matches only Delivery, the second insert, which has ID 2.
        Dim found = additions.Search({10, DBNull.Value, "Del*"})
        Assert.Equal("Addition", found.DataSetName)
        Assert.Equal(2, found.Tables(0).Rows.Cast(Of DataRow).Single()("AdditionID"))
        Dim byId = additions.GetByID(1)
        ' GetByID names its DataSet AdditionObject, while Search names its own Addition.
        Assert.Equal("AdditionObject", byId.DataSetName)
        byId.Tables("Addition").Rows(0)("Amount") = 15.0
        additions.Update(byId)
        Assert.Equal(15.0, CDbl(additions.GetByID(1).Tables(0).Rows(0)("Amount")))
        additions.Delete(additions.GetByID(2))
        additions.Delete(1)
        Assert.Equal(0, additions.Search({10, DBNull.Value, ""}).Tables(0).Rows.Count)
        ' Skip(7) passes over the two inserts, the search, the three GetByID calls and the update.
        ' What remains are the two delete calls and the last search.
        Assert.Equal({"p_obj_addition_delete", "p_obj_addition_deletebyid", "p_obj_addition_search"}, StandIn.Procedures().Skip(7))
        ' Additions do not support Export and throw with this exact message.
        Assert.Equal("This object does not support export functionality", Assert.Throws(Of Exception)(Sub() additions.Export()).Message)
    End Sub
End Class
