Imports VelveTra.Support

''' <summary>BASE-8 and BASE-9: Support.Database over the SelvaTo client against the stand-in.</summary>
Public Class DatabaseTests
    ''' <summary>
    ''' Builds a new Database for the named procedure against StandIn.Url, so parameters added in
    ''' one test never carry over to another call.
    ''' </summary>
    Private Function Command(name As String) As Database
        Return New Database(name, StandIn.Url, True, False, True)
    End Function

    <Fact>
    Public Sub EachParameterTypeReachesTheServiceAsDatabaseWritesIt()
        StandIn.Reset()
        Dim db = Command("p_obj_test_params")
        db.Add("@s", "ab[c")
        db.AddVarchar("@v", "xyz")
        db.Add("@i", 42)
        ' The culture is switched only around the Double parameter. German formatting would write
        ' 2,5, so the expected "2.5" shows that numbers are written culture-invariantly.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        db.Add("@d", 2.5)
        Threading.Thread.CurrentThread.CurrentCulture = culture
        db.Add("@b", True)
        db.Add("@t", New DateTime(2026, 12, 15, 8, 30, 0))
        db.Add("@g", New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"))
        db.Add("@x", New Byte() {1, 2, 3})
        ' A Nothing string is added but is absent from the expected list below, so a null
        ' parameter is not sent at all.
        db.Add("@none", CStr(Nothing))
        db.Execute(Database.ResultType.Scalar)

        ' Single() requires exactly one recorded command since Reset. Each Parameter element is
        ' flattened to Name|Type|Value so that one ordered comparison checks every type; Booleans
        ' go as 1, dates in sortable form without a zone, and bytes as encoded text.
        Dim parameter = StandIn.Commands().Single().SelectNodes("Parameter").OfType(Of XmlElement).
            Select(Function(p) p.GetAttribute("Name") & "|" & p.GetAttribute("Type") & "|" & p.GetAttribute("Value")).ToList()
        Assert.Equal({"@s|String|ab[c", "@v|String|xyz", "@i|Integer|42", "@d|Double|2.5", "@b|Boolean|1",
                      "@t|Date|2026-12-15T08:30:00", "@g|GUID|0f8fad5b-d9cb-469f-a165-70867728950e", "@x|ByteArray|AQID"}, parameter)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DataSetScalarAndXmlResultsComeBackWithCompressionOnAndOff(compressed As Boolean)
        ' UseWebServiceCompression is shared by all Database instances, so it is saved here and
        ' restored in Finally to keep other tests on their own setting.
        Dim before = Database.UseWebServiceCompression
        Database.UseWebServiceCompression = compressed
        Try
            StandIn.Reset()
            ' Two tables are loaded for one call, and the DataSet result renames them Table and
            ' Table1.
            StandIn.Load(StandIn.MakeTable("p_obj_test_rows", "Code,Amount", {"<a/>", 1.5}, {"<b/>", 2.5}),
                         StandIn.MakeTable("p_obj_test_rows_2", "Other", {7}))
            Dim data = CType(Command("p_obj_test_rows").Execute(Database.ResultType.DataSet), DataSet)
            Assert.Equal({"Table", "Table1"}, data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
            Assert.Equal(2.5, data.Tables(0).Rows(1)("Amount"))
            Assert.Equal(7, data.Tables(1).Rows(0)("Other"))
            ' Scalar takes the first column of the first row, while Xml joins that column's values
            ' from every row under a root element.
            Assert.Equal("<a/>", Command("p_obj_test_rows").Execute(Database.ResultType.Scalar))
            Assert.Equal("<root><a/><b/></root>", Command("p_obj_test_rows").Execute(Database.ResultType.Xml))
            ' No table is loaded for p_obj_test_nothing, so Scalar gives Nothing and DataSet gives
            ' an empty set rather than an exception.
            Assert.Null(Command("p_obj_test_nothing").Execute(Database.ResultType.Scalar))
            Assert.Equal(0, CType(Command("p_obj_test_nothing").Execute(Database.ResultType.DataSet), DataSet).Tables.Count)
        Finally
            Database.UseWebServiceCompression = before
        End Try
    End Sub

    <Fact>
    Public Sub AFaultComesBackAsAnExceptionWithTheProceduresMessage()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_test_fail", "Cost code already exists"}))
        ' Throws demands exactly Exception, not a subtype. Database rewraps the SoapException,
        ' surfacing the procedure's message and keeping the original as InnerException.
        Dim ex = Assert.Throws(Of Exception)(Sub() Command("p_obj_test_fail").Execute(Database.ResultType.Scalar))
        Assert.Equal("Cost code already exists", ex.Message)
        Assert.IsType(Of System.Web.Services.Protocols.SoapException)(ex.InnerException)
    End Sub
    <Fact>
    Public Sub AFaultItDoesNotUnpackIsLoggedToTheHostsTraceListeners()
        Dim written As New IO.StringWriter()
        Dim listener As New Diagnostics.TextWriterTraceListener(written)
        ' Trace.Listeners is process-wide, so the listener is removed in Finally whatever the
        ' outcome.
        Diagnostics.Trace.Listeners.Add(listener)
        Try
            ' The URL uses a port from StandIn.FreePort instead of StandIn.Url, so the call fails
            ' outside a SOAP fault, and ThrowsAny accepts whatever type that failure takes.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New Database("p_obj_test_nobody", "http://127.0.0.1:" & StandIn.FreePort() & "/RemoteConnection.asmx").Execute(Database.ResultType.Scalar))
            Assert.Contains("Database.Execute()" & vbTab & ex.Message, written.ToString())
        Finally
            Diagnostics.Trace.Listeners.Remove(listener)
        End Try
    End Sub

    <Fact>
    Public Sub TheClientsAsyncFormsRaiseTheirCompletedEvents()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_test_async", "Value", {"<x/>"}))
        Dim client As New VelveTra.SelvaTo.StruMISRemoteConnection() With {.Url = StandIn.Url}
        Dim done As New Threading.ManualResetEventSlim()
        Dim xml As String = Nothing
        ' This bypasses Database to exercise the generated client's event-based async methods; the
        ' caller compresses the payload and the handler decompresses the result.
        AddHandler client.ExecuteCompressedXMLCompleted, Sub(sender, e)
                                                             xml = Compression.DeCompressToString(e.Result)
                                                             done.Set()
                                                         End Sub
        client.ExecuteCompressedXMLAsync(Compression.Compress("<Command><Procedure Name=""p_obj_test_async""/></Command>"))
        ' Wait returns False after 10000 ms, so a missing Completed event fails the test instead
        ' of hanging it.
        Assert.True(done.Wait(10000))
        Assert.Equal("<root><x/></root>", xml)

        Dim failed As Exception = Nothing
        ' The event is reset before reuse; otherwise the second Wait would return at once from the
        ' first Set.
        done.Reset()
        AddHandler client.ExecuteUnCompressedScalarCompleted, Sub(sender, e)
                                                                  ' Reading e.Result of a failed call rethrows the
                                                                  ' error wrapped in TargetInvocationException.
                                                                  ' Record.Exception captures it on the callback
                                                                  ' thread so the assertion can run on the test
                                                                  ' thread.
                                                                  failed = Record.Exception(Function() e.Result)
                                                                  done.Set()
                                                              End Sub
        client.ExecuteUnCompressedScalarAsync("not a command")
        Assert.True(done.Wait(10000))
        Assert.IsType(Of Reflection.TargetInvocationException)(failed)
    End Sub
End Class
