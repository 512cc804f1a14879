''' <summary>EST jobs: Estimating, QS, Customers and Contact classes run against the database stand-in.</summary>
Partial Public Class EstimatingTests
    ''' <summary>
    ''' Runs a class's CRUD as a caller does: two rows inserted, one read back (aliases checked), updated,
    ''' searched (searchAlias Nothing: no search), deleted by ID and by XML; with transfer also Export and Import.
    ''' prefix is the procedure stem; the stand-in's table is that stem without p_obj_ and underscores.
    ''' The procedures received must be the stem's verbs, so a wrong procedure name or alias fails here.
    ''' </summary>
    Private Shared Sub Crud(item As Base.BaseBusinessObject, prefix As String, aliases As String, searchAlias As String,
                            Optional transfer As Boolean = False, Optional insertProc As String = Nothing, Optional children() As DataTable = Nothing)
        ' Crud begins with a reset because the procedure list compared at its end must hold only
        ' the calls made in this run. Callers that run Crud several times in a row rely on this
        ' reset between runs.
        StandIn.Reset()
        ' Substring(6) drops the six characters of "p_obj_", and then the underscores are removed.
        ' For example, "p_obj_estimate_subsection" becomes "estimate_subsection" and then
        ' "estimatesubsection". That is the table name StandIn uses for this class, and it also
        ' forms the ID column name.
        Dim entity = prefix.Substring(6).Replace("_", "")
        Dim names = aliases.Split(","c)
        ' If(children, ...) falls back to one default Child table when the caller passes Nothing.
        ' Its single row has ID 2, the same ID that GetByID reads below, so the read returns more
        ' than the main table.
        StandIn.Load(If(children, {StandIn.MakeTable("Child", entity & "ID,Note", {2, "m"})}))
        Dim data As New DataSet()
        ' Both rows go in with ID 0, which marks them as new rows. After the insert, "Beta" is the
        ' row that GetByID(2) must find as the second one.
        data.Tables.Add(StandIn.MakeTable(entity, entity & "ID,Name,Notes", {0, "Alpha", "n"}, {0, "Beta", "n"}))
        ' When the class inserts through its own procedure name, the rows are preloaded with IDs 1
        ' and 2, and that procedure's result of ID 1 is loaded with them. This makes the Insert
        ' check and the later GetByID(2) hold without the generic insert.
        If insertProc IsNot Nothing Then
            StandIn.Load(StandIn.MakeTable(entity, entity & "ID,Name,Notes", {1, "Alpha", "n"}, {2, "Beta", "n"}), StandIn.MakeTable(insertProc, "ID", {1}))
        End If
        ' Insert must return the ID of the first inserted row, which is 1 in both paths.
        Assert.Equal(1, item.Insert(data))

        Dim found = item.GetByID(2)
        ' Only the first names.Length tables are compared, so the result may carry extra tables,
        ' such as the Child table, after the named ones. Their order must match the alias list
        ' exactly.
        Assert.Equal(names, found.Tables.Cast(Of DataTable).Take(names.Length).Select(Function(t) t.TableName))
        ' Single() fails on zero rows or on two, so GetByID(2) must filter to the one row with ID
        ' 2.
        Assert.Equal("Beta", found.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        found.Tables(0).Rows(0)("Name") = "Gamma"
        item.Update(found)
        ' The renamed row must reach the update procedure as XML in @XML. A plain ID-only update
        ' would fail this check.
        Assert.Contains("<Name>Gamma</Name>", StandIn.Sent(prefix & "_update")("@XML"))
        If searchAlias IsNot Nothing Then
            ' The criteria array holds a row limit, a DBNull ID that sends no @id, and a name
            ' pattern. "Alp*" must narrow the result to the single "Alpha" row.
            Dim hits = item.Search({10, DBNull.Value, "Alp*"})
            Assert.Equal(searchAlias, hits.Tables(0).TableName)
            Assert.Equal("Alpha", hits.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        Else
            ' Classes without search must throw a plain Exception with exactly this message. An
            ' empty name is passed so the failure comes from the missing feature, not from the
            ' criteria.
            Assert.Equal("This object does not support Search functionality", Assert.Throws(Of Exception)(Sub() item.Search({10, DBNull.Value, ""})).Message)
        End If
        ' This is the ID overload of Delete. The read that follows must come back with an empty
        ' first table, which proves the row with ID 1 is gone.
        item.Delete(1)
        Assert.Equal(0, item.GetByID(1).Tables(0).Rows.Count)
        ' This is the DataSet overload of Delete, which goes to the _delete procedure rather than
        ' _deletebyid.
        item.Delete(found)

        ' The expected calls are built in the order the steps above make them. The insert slot
        ' takes insertProc when one was given.
        Dim expected As New List(Of String) From {If(insertProc, prefix & "_insert"), prefix & "_getbyid", prefix & "_update"}
        If searchAlias IsNot Nothing Then expected.Add(prefix & "_search")
        ' The second _getbyid entry is the read-back after the delete by ID.
        expected.AddRange({prefix & "_deletebyid", prefix & "_getbyid", prefix & "_delete"})
        If transfer Then
            ' The export result is one Xml row wrapping a Name element in the first alias. The
            ' alias must therefore match what the class wraps its rows in.
            StandIn.Load(StandIn.MakeTable(prefix & "_export", "Xml", {"<" & names(0) & "><Name>Alpha</Name></" & names(0) & ">"}))
            Assert.Contains("<Name>Alpha</Name>", item.Export())
            Dim file = IO.Path.GetTempFileName()
            ' The temporary file holds two elements under a Data root. Two import calls are
            ' expected below, one for the A element and one for the B element.
            IO.File.WriteAllText(file, "<Data><" & names(0) & "><Name>A</Name></" & names(0) & "><" & names(0) & "><Name>B</Name></" & names(0) & "></Data>")
            StandIn.Load(StandIn.MakeTable(prefix & "_import", "Status,Message", {0, ""}))
            ' The second argument is passed straight through. No check is made on how it reaches
            ' the procedure.
            item.Import(file, 1)
            IO.File.Delete(file)
            ' The B element, the second in the file, is what the checked import parameters carry.
            Assert.Contains("<Name>B</Name>", StandIn.Sent(prefix & "_import")("@XML"))
            ' Export is called once and import twice, matching the two elements written to the
            ' file.
            expected.AddRange({prefix & "_export", prefix & "_import", prefix & "_import"})
        Else
            ' Without transfer support, Export must throw a plain Exception with this exact
            ' message. A Function lambda is used because Export returns a value.
            Assert.Equal("This object does not support export functionality", Assert.Throws(Of Exception)(Function() item.Export()).Message)
        End If
        ' Received names are lower-cased before the comparison, so a class may call a procedure in
        ' mixed case and still match the lower-case stem. The whole sequence must match, with no
        ' extra or missing calls.
        Assert.Equal(expected, StandIn.Procedures().Select(Function(p) p.ToLowerInvariant()))
    End Sub

    ''' <summary>A DataSet holding one table made as StandIn.MakeTable makes it.</summary>
    Private Shared Function Data(name As String, columns As String, ParamArray rows()() As Object) As DataSet
        ' This builds the DataSet that the tests pass as input to methods which read or serialise
        ' a single named table.
        Dim result As New DataSet()
        result.Tables.Add(StandIn.MakeTable(name, columns, rows))
        Return result
    End Function

    <Fact>
    Public Sub Est01_Estimates_CrudSaveAsNewSummaryNextName()
        ' Every class under test is built the same way, with a user name and StandIn.Url.
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        Crud(estimate, "p_obj_estimate", "Estimate,Estimate_Meta", "Estimate")

        ' These results serve the overloads tried below. The getbyid_2 table lists columns with
        ' defaults: a Name row with a null Default, then Notes, then a second Name row holding
        ' "EST-0042".
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_insert_alt", "ID", {5}), StandIn.MakeTable("p_obj_estimate_saveasnew", "ID", {6}),
                     StandIn.MakeTable("p_obj_estimate_getbyid_summary", "EstimateID,Name", {4, "Hall"}),
                     StandIn.MakeTable("p_obj_estimate_getbyid", "EstimateID", {0}),
                     StandIn.MakeTable("p_obj_estimate_getbyid_2", "ColumnName,Default", {"Name", DBNull.Value}, {"Notes", "x"}, {"Name", "EST-0042"}))
        ' The five-argument Insert goes to p_obj_estimate_insert_alt instead of the insert
        ' procedure that Crud expects. It returns that procedure's ID, which is 5.
        Assert.Equal(5, estimate.Insert("Hall", 1, 0, 3, "Steel hall"))
        ' Each argument maps to a named parameter in call order. @FacilityID is sent as "1" even
        ' though no argument carries it.
        Assert.Equal({"Hall", "1", "0", "3", "Steel hall", "1"}, {"@Name", "@UsageEnabled", "@FittingsMode", "@TemplateEstimateID", "@Description", "@FacilityID"}.Select(Function(k) StandIn.Sent("p_obj_estimate_insert_alt")(k)))
        ' SaveAsNew returns the ID from the saveasnew procedure, which is 6. The 4 appears both as
        ' the argument and as the row's EstimateID.
        Assert.Equal(6, estimate.SaveAsNew("Hall B", 4, Data("Estimate", "EstimateID", {4})))
        ' @id carries the source estimate, 4, and @Name carries the new name.
        Assert.Equal("4|Hall B", StandIn.Sent("p_obj_estimate_saveasnew")("@id") & "|" & StandIn.Sent("p_obj_estimate_saveasnew")("@Name"))
        ' GetByID_Summary returns a single row that can be indexed by column name, not a DataSet.
        Assert.Equal("Hall", estimate.GetByID_Summary(4)("Name"))
        ' The expected name is the Default from the second Name row. The first Name row's Default
        ' is null, and the Notes row is not a Name column.
        Assert.Equal("EST-0042", estimate.GetNextEstimateName())
        ' The next-name lookup reads getbyid with @id 0, which means no existing estimate is
        ' loaded.
        Assert.Equal("0", StandIn.Sent("p_obj_estimate_getbyid")("@id"))
    End Sub

    <Fact>
    Public Sub Est02_EstimateCalculation()
        ' This test resets StandIn itself because it calls no Crud. The procedure list below must
        ' hold only these four calls.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_calculate", "Total", {1200.5}), StandIn.MakeTable("p_obj_estimate_get_review_unitprices", "ItemID,Price", {1, 9.5}, {2, 7.25}))
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        ' Calculate returns a DataSet whose first table holds the Total loaded for the calculate
        ' procedure.
        Assert.Equal(1200.5, estimate.Calculate(4).Tables(0).Rows(0)("Total"))
        Assert.Equal("4", StandIn.Sent("p_obj_estimate_calculate")("@id"))
        Assert.Equal(2, estimate.GetReviewPrices(4).Tables(0).Rows.Count)
        ' This variant reuses the calculate procedure with different parameters rather than
        ' calling a procedure of its own.
        estimate.StruCadLiteCalculate(5, "<Rates/>")
        Dim sent = StandIn.Sent("p_obj_estimate_calculate")
        ' Sent returns the latest call's parameters. The Lite variant sends @PersistMaterialPrices
        ' "1", @p1 "4" and the rates XML along with the estimate ID 5.
        Assert.Equal({"5", "1", "4", "<Rates/>"}, {sent("@id"), sent("@PersistMaterialPrices"), sent("@p1"), sent("@CheckRatesXML")})
        estimate.StruCadLiteCalculateWeightAreaValue(5)
        ' The weight/area call goes to calculate_itemlisting_all. The full order must be exact,
        ' with calculate appearing twice.
        Assert.Equal({"p_obj_estimate_calculate", "p_obj_estimate_get_review_unitprices", "p_obj_estimate_calculate", "p_obj_estimate_calculate_itemlisting_all"}, StandIn.Procedures())
        Assert.Equal("5", StandIn.Sent("p_obj_estimate_calculate_itemlisting_all")("@id"))
    End Sub

    <Fact>
    Public Sub Est03_CadListingToEstimate()
        StandIn.Reset()
        ' Parse returns two rows and get returns one. The other CAD listing calls need no result
        ' rows.
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_cadlisting_parse", "Mark,Qty", {"B1", 2}, {"C1", 4}), StandIn.MakeTable("p_obj_estimate_cadlisting_get", "Mark", {"B1"}))
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        Dim listing = Data("Listing", "Mark,Qty", {"B1", 2}, {"C1", 4})
        ' The arguments are the estimate 4, the CAD interface 7 and the session "g1".
        Dim parsed = estimate.CADListingParse(listing, 4, 7, "g1")
        ' The result table must be named EstimateCADListing, whatever the input table was called.
        Assert.Equal("EstimateCADListing", parsed.Tables(0).TableName)
        Assert.Equal(2, parsed.Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_estimate_cadlisting_parse")
        Assert.Equal({"4", "7", "g1"}, {sent("@EstimateID"), sent("@cadinterfaceid"), sent("@SessionGUID")})
        ' The listing is sent as XML, so the second row, C1, must appear in @XML.
        Assert.Contains("<Mark>C1</Mark>", sent("@XML"))
        Assert.Equal("EstimateCADListing", estimate.CADListingGet(4, "g1").Tables(0).TableName)
        estimate.CADListingPerformPlateLogic(4, "g1")
        estimate.CADListingLoad(listing, "g1")
        ' Load always sends @PersistCrossReferences "1" here. No argument sets it.
        Assert.Equal("1", StandIn.Sent("p_obj_estimate_cadlisting_load")("@PersistCrossReferences"))
        ' Creating an estimate from a listing goes through the load procedure again, this time
        ' with the new session "g2". It makes no separate insert call.
        estimate.CADListingCreateEstimate(listing, "Hall", 1, True, 2, "g2")
        Assert.Equal("g2", StandIn.Sent("p_obj_estimate_cadlisting_load")("@SessionGUID"))
        estimate.CADListingDelete(4, "g1", True)
        ' True for the new-estimate flag is sent as "1".
        Assert.Equal({"4", "1", "g1"}, {"@ID", "@NewEstimate", "@SessionGUID"}.Select(Function(k) StandIn.Sent("p_obj_estimate_cadlisting_delete")(k)))
        ' Substring(26) removes "p_obj_estimate_cadlisting_", which is 6 + 9 + 11 characters. This
        ' leaves only the verb of each call, in order.
        Assert.Equal({"parse", "get", "plate_logic", "load", "load", "delete"}, StandIn.Procedures().Select(Function(p) p.Substring(26)))
    End Sub

    <Fact>
    Public Sub Est04_LiteCadEstimates()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_insert_alt", "ID", {8}), StandIn.MakeTable("p_obj_estimate_search_lite", "EstimateID,Name", {8, "Lite A"}, {9, "Lite B"}))
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        ' The Lite insert shares insert_alt with the full Insert and returns its ID, 8.
        Assert.Equal(8, estimate.StruCadLiteInsert("Lite A", "<Items/>"))
        Dim sent = StandIn.Sent("p_obj_estimate_insert_alt")
        ' The usage, fittings and template parameters are sent as "0", and the items go in @XML.
        Assert.Equal({"Lite A", "0", "0", "0", "<Items/>"}, {sent("@Name"), sent("@UsageEnabled"), sent("@FittingsMode"), sent("@TemplateEstimateID"), sent("@XML")})
        Dim found = estimate.StruCadLiteSearch({20, DBNull.Value, ""})
        ' The DataSet and its first table are both named Estimate, and both loaded rows come back.
        Assert.Equal("Estimate|Estimate|2", found.DataSetName & "|" & found.Tables(0).TableName & "|" & found.Tables(0).Rows.Count)
        sent = StandIn.Sent("p_obj_estimate_search_lite")
        ' An empty name is sent as "*" and the row limit as 20. A DBNull ID means no @id parameter
        ' is sent at all.
        Assert.Equal("20|*|False", sent("@rows") & "|" & sent("@name") & "|" & sent.ContainsKey("@id"))
    End Sub

    <Fact>
    Public Sub Est05_EstimateNesting()
        StandIn.Reset()
        ' This builds seven result tables. The first is under the bare wizard procedure name and
        ' the others are suffixed "_2" to "_7", each holding its own index in column N.
        Dim wizard = Enumerable.Range(1, 7).Select(Function(i) StandIn.MakeTable("p_obj_contractnesting_getestimatewizard" & If(i = 1, "", "_" & i), "N", {i})).ToArray()
        StandIn.Load(wizard)
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_get_nesting_inputs", "ItemID", {1}, {2}), StandIn.MakeTable("p_obj_estimate_get_nesting_results", "BarID", {3}))
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        Assert.Equal(2, estimate.GetNestingInputs(4).Tables(0).Rows.Count)
        ' GetNestingInputs always sends @subsectionid "0" when it is given only the estimate ID.
        Assert.Equal("0", StandIn.Sent("p_obj_estimate_get_nesting_inputs")("@subsectionid"))
        Assert.Equal(3, estimate.GetNestingResults(4).Tables(0).Rows(0)("BarID"))
        Dim facilities = Data("Sites", "FacilityID", {1}, {2}).Tables(0)
        Dim result = estimate.GetEstimateNestingWizard(Data("Item", "ItemID", {5}), "1,2", 3, 2, 1, True, False, False, facilities, 1, "3, 5",
                                                       1000, 12000, 500, 3000, 100, 1500, 2)
        ' The seven wizard tables are renamed in load order, so the seventh becomes
        ' AlternateItems.
        Assert.Equal({"RequiredItems", "ItemSource", "ItemLengths", "PurchaseOrders", "SourceItems", "ItemProperties", "AlternateItems"}, Names(result))
        ' AlternateItems holding N = 7 proves the names were matched to tables by position.
        Assert.Equal(7, result.Tables("AlternateItems").Rows(0)("N"))
        Dim sent = StandIn.Sent("p_obj_contractnesting_getestimatewizard")
        ' ContractIDs is passed through as text, True and False become "1" and "0", and the last
        ' argument, 2, is the currency.
        Assert.Equal({"1,2", "3", "4", "1", "0", "12000", "2"}, {sent("@ContractIDs"), sent("@BatchID"), sent("@MaterialSource"), sent("@UseFreeInventory"), sent("@UseFreePurchaseOrders"), sent("@MillMaxLength"), sent("@ContractCurrencyID")})
        ' The facility table is serialised as Facilities elements, and the second facility, 2,
        ' must appear in the XML.
        Assert.Matches("<Facilities>\s*<FacilityID>2</FacilityID>", sent("@Facilities"))
        ' The caller's table must keep its own name, Sites, after the call, even though it was
        ' sent as Facilities.
        Assert.Equal("Sites", facilities.TableName)
        ' The text "3, 5" is split at the comma into one InventoryLocations element per ID. The
        ' space before 5 does not reach the XML.
        Assert.Matches("<InventoryLocationID>3</InventoryLocationID>\s*</InventoryLocations>\s*<InventoryLocations>\s*<InventoryLocationID>5<", sent("@InventoryLocations"))
    End Sub

    <Fact>
    Public Sub Est06_EstimateBulkEdits()
        StandIn.Reset()
        Dim estimate As New Estimating.Estimate("tester", StandIn.Url)
        ' No results are loaded here, because these bulk calls are checked only by the parameters
        ' they send.
        estimate.BatchUpdate(Data("ItemListing", "ItemListingID,Quantity", {1, 2}, {2, 3}))
        Assert.Contains("<Quantity>3</Quantity>", StandIn.Sent("p_obj_estimate_itemlisting_batchupdate")("@XML"))
        estimate.RemoveItemsByFacility(4, 2)
        Assert.Equal("4|2", StandIn.Sent("p_obj_estimate_remove_items_by_facility")("@ID") & "|" & StandIn.Sent("p_obj_estimate_remove_items_by_facility")("@FacilityID"))
        ' The three arguments map in order to the estimate, the QS analysis and the merge options.
        estimate.ImportQsAnalysis(4, 9, 2)
        Dim sent = StandIn.Sent("p_obj_estimate_boq_qsanalysis_import")
        Assert.Equal({"4", "9", "2"}, {sent("@EstimateID"), sent("@QSAnalysisID"), sent("@MergeOptions")})
        ' Each method must make exactly one call, for three in total.
        Assert.Equal(3, StandIn.Procedures().Count)
    End Sub

    <Fact>
    Public Sub Est07_Enquiries()
        Dim enquiry As New Estimating.Enquiry("tester", StandIn.Url)
        Crud(enquiry, "p_obj_enquiry", "Enquiry,Enquiry_Meta", "Enquiry")
        ' The enquiry insert sends @Notes as its own parameter as well as inside the row XML.
        Assert.Equal("n", StandIn.Sent("p_obj_enquiry_insert")("@Notes"))
        Assert.Contains("<Notes>n</Notes>", StandIn.Sent("p_obj_enquiry_insert")("@XML"))

        ' EnquiryMeetingNoteTemplate is loaded under its table name and holds two rows. GetByID(2)
        ' must pick "Minutes" by ID.
        StandIn.Load(StandIn.MakeTable("p_obj_enquiry_getbyid", "EnquiryID", {0}), StandIn.MakeTable("p_obj_enquiry_getbyid_2", "ColumnName,Default", {"Name", "ENQ-7"}),
                     StandIn.MakeTable("p_obj_enquiry_childenquiries_withadjustedvalues", "EnquiryID,Value", {2, 10.5}, {3, 20.0}),
                     StandIn.MakeTable("EnquiryMeetingNoteTemplate", "EnquiryMeetingNoteTemplateID,Template", {1, "Agenda"}, {2, "Minutes"}))
        ' Like the estimate name, the next enquiry name is taken from the Default of the Name row
        ' in getbyid_2.
        Assert.Equal("ENQ-7", enquiry.GetNextName())
        Assert.Equal(2, enquiry.ChildEnquiriesWithAdjustedValues(1).Tables(0).Rows.Count)
        Assert.Equal("1", StandIn.Sent("p_obj_enquiry_childenquiries_withadjustedvalues")("@ID"))
        Dim template As New Estimating.EnquiryMeetingNoteTemplate("tester", StandIn.Url)
        Dim note = template.GetByID(2)
        ' The read-back table is named after the template class.
        Assert.Equal("EnquiryMeetingNoteTemplate|Minutes", note.Tables(0).TableName & "|" & note.Tables(0).Rows(0)("Template"))
        note.Tables(0).Rows(0)("Template") = "Notes of meeting"
        template.Update(note)
        ' The template update goes to p_obj_enquiry_meetingnote_template_update, a different name
        ' from the class.
        Assert.Contains("Notes of meeting", StandIn.Sent("p_obj_enquiry_meetingnote_template_update")("@XML"))
    End Sub

    <Fact>
    Public Sub Est08_Subsections()
        Dim subsection As New Estimating.EstimateSubSection("tester", StandIn.Url)
        ' Nothing is passed for the search alias, so subsections must reject Search with the
        ' standard message.
        Crud(subsection, "p_obj_estimate_subsection", "EstimateSubSection,EstimateSubSection_Meta", Nothing)

        StandIn.Load(StandIn.MakeTable("p_obj_estimate_subsection_copy", "ID", {12}),
                     StandIn.MakeTable("p_obj_estimate_subsection_get_extras", "ExtraID", {1}), StandIn.MakeTable("p_obj_estimate_subsection_get_extras_2", "ColumnName", {"Rate"}),
                     StandIn.MakeTable("p_obj_estimate_subsection_get_itemlisting", "ItemListingID", {1}, {2}), StandIn.MakeTable("p_obj_estimate_subsection_get_itemlisting_2", "ColumnName", {"Qty"}),
                     StandIn.MakeTable("p_obj_estimate_subsection_get_itemlisting_Lite", "ItemListingID", {1}), StandIn.MakeTable("p_obj_estimate_subsection_get_itemlisting_Lite_2", "ColumnName", {"Qty"}))
        subsection.AddSubsectionSet(4, 2)
        Assert.Equal("4|2", StandIn.Sent("p_obj_estimate_subsection_set")("@EstimateID") & "|" & StandIn.Sent("p_obj_estimate_subsection_set")("@SubsectionSetID"))
        ' CopySubsection returns the ID from the copy procedure, 12.
        Assert.Equal(12, subsection.CopySubsection(4, 3, "Roof copy", 2.5, "Copy", 0, 1))
        Dim sent = StandIn.Sent("p_obj_estimate_subsection_copy")
        ' The sent values are "-1" for @StartNumber and @Increment and "1" for @MergeSubsection,
        ' and no @UnitID is sent at all. ContainsKey is stringified so that all seven values can
        ' be compared in one array.
        Assert.Equal({"3", "Roof copy", "2.5", "-1", "-1", "1", "False"}, {sent("@SourceSubsectionID"), sent("@TargetSubsectionName"), sent("@Quantity"), sent("@StartNumber"), sent("@Increment"), sent("@MergeSubsection"), sent.ContainsKey("@UnitID").ToString()})
        ' The extras and their meta come from get_extras and its "_2" table.
        Assert.Equal({"EstimateExtra", "EstimateExtra_Meta"}, Names(subsection.GetExtras(3)))
        Dim listing = subsection.GetItemListing(3, True)
        Assert.Equal({"ItemListing", "ItemListing_Meta"}, Names(listing))
        ' True for fittings is sent as @IncludeFittings "1". The result DataSet is named
        ' EstimateSubSectionObject.
        Assert.Equal("EstimateSubSectionObject|1", listing.DataSetName & "|" & StandIn.Sent("p_obj_estimate_subsection_get_itemlisting")("@IncludeFittings"))
        ' The Lite listing reads the procedures named with the "_Lite" suffix but returns the same
        ' table names.
        Assert.Equal({"ItemListing", "ItemListing_Meta"}, Names(subsection.GetItemListing_Lite(3)))
        subsection.MoveToSubsection(5, "<Listings/>")
        Assert.Equal("5", StandIn.Sent("p_obj_estimate_itemlisting_move_to_subsection")("@EstimateSubsectionID"))
        subsection.DeleteItemExtras(5, "Paint")
        Assert.Equal("Paint", StandIn.Sent("p_obj_estimate_subsection_delete_item_extras")("@ExtraName"))
    End Sub

    <Fact>
    Public Sub Est09_SubsectionSets()
        Dim sets As New Estimating.SubsectionSet("tester", StandIn.Url)
        ' The final true value turns on Export and Import checks for subsection sets.
        Crud(sets, "p_obj_estimatesubsectionset", "EstimateSubsectionSet,EstimateSubsectionSet_Meta", "EstimateSubsectionSet", True)
        ' The export result loaded inside Crud is still present, because no reset happens after
        ' Crud returns.
        Assert.Contains("<Name>Alpha</Name>", sets.Export(2))
        ' This overload of Export sends the set type as @SetTypeID.
        Assert.Equal("2", StandIn.Sent("p_obj_estimatesubsectionset_export")("@SetTypeID"))
    End Sub

    <Fact>
    Public Sub Est10_ItemListings()
        ' The EstimateSubsectionId property must be set before GetByID so that it can be sent
        ' along with the read.
        Dim listing As New Estimating.EstimateItemListing("tester", StandIn.Url) With {.EstimateSubsectionId = 3}
        Crud(listing, "p_obj_estimate_itemlisting", "ItemListing,ItemListing_Meta", Nothing)
        ' The getbyid call made during Crud must carry the property's value, 3.
        Assert.Equal("3", StandIn.Sent("p_obj_estimate_itemlisting_getbyid")("@EstimateSubsectionID"))

        StandIn.Load(StandIn.MakeTable("p_obj_estimate_itemlisting_saveasnew", "ID", {21}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getbyid_lite", "ItemListingID", {1}), StandIn.MakeTable("p_obj_estimate_itemlisting_getbyid_lite_2", "ColumnName", {"Qty"}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_get_extras", "ExtraID", {1}), StandIn.MakeTable("p_obj_estimate_itemlisting_get_extras_2", "ColumnName", {"Rate"}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_get_fittings", "FittingID", {1}), StandIn.MakeTable("p_obj_estimate_itemlisting_get_fittings_2", "ColumnName", {"Qty"}))
        Assert.Equal({"ItemListing", "ItemListing_Meta"}, Names(listing.GetItemListingByID_Lite(1)))
        ' SaveAsNew returns the ID from the itemlisting saveasnew procedure, 21.
        Assert.Equal(21, listing.SaveAsNew(Data("ItemListing", "ItemListingID", {1})))
        Assert.Equal({"EstimateExtra", "EstimateExtra_Meta"}, Names(listing.GetExtras(1)))
        Assert.Equal({"EstimateItemFitting", "EstimateItemFitting_Meta"}, Names(listing.GetItemFittings(1)))

        Dim rows = Data("ItemListing", "ItemListingID,ItemID,Quantity,Mark", {1, 7, 2, "B1"}, {2, 8, 4, "B2"})
        Dim extras = Data("EstimateExtra", "ExtraID,Rate", {3, 1.5})
        extras.Tables.Add(StandIn.MakeTable("EstimateExtra_Meta", "ColumnName", {"Rate"}))
        ' InsertExtras changes the caller's rows DataSet. Only ItemListingID and ItemID are left
        ' afterwards, and Quantity and Mark are removed.
        listing.InsertExtras(rows, extras)
        Assert.Equal({"ItemListingID", "ItemID"}, rows.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim sent = StandIn.Sent("p_obj_estimate_itemlisting_insert_extras")
        Assert.Contains("<ItemID>8</ItemID>", sent("@xml"))
        ' The removed Mark column must not reach the XML sent for the listings.
        Assert.DoesNotContain("Mark", sent("@xml"))
        ' The extras meta table is left out of @NewItemExtra, while the extras rows are sent.
        Assert.DoesNotContain("_Meta", sent("@NewItemExtra"))
        Assert.Contains("<Rate>1.5</Rate>", sent("@NewItemExtra"))
        ' DeleteExtras gets the already trimmed rows. It needs only the listing IDs, so the second
        ' ID, 2, must be in the XML.
        listing.DeleteExtras(rows)
        Assert.Contains("<ItemListingID>2</ItemListingID>", StandIn.Sent("p_obj_estimate_itemlisting_delete_extras")("@xml"))
    End Sub

    <Fact>
    Public Sub Est11_ListingLookUps()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_itemlisting_getitemusages", "ItemUsageID,Name", {1, "Beam"}, {2, "Column"}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_batchupdate_getitemusages", "ItemUsageID", {1}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getusageprocesses", "ProcessID", {4}, {5}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getsupplier", "SupplierID", {6}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getusagefittingpercentages", "Percentage", {12.5}))
        Dim listing As New Estimating.EstimateItemListing("tester", StandIn.Url)
        Assert.Equal(2, listing.ItemGetItemUsages(7).Rows.Count)
        ' @FacilityID is sent as "1" even though ItemGetItemUsages takes only the item.
        Assert.Equal("7|1", StandIn.Sent("p_obj_estimate_itemlisting_getitemusages")("@ItemID") & "|" & StandIn.Sent("p_obj_estimate_itemlisting_getitemusages")("@FacilityID"))
        ' The batch lookup sends every item as XML and returns the single row loaded for it.
        Assert.Equal(1, listing.ItemGetItemUsagesBatchUpdate(Data("Item", "ItemID", {7}, {8}), 2).Rows.Count)
        Assert.Contains("<ItemID>8</ItemID>", StandIn.Sent("p_obj_estimate_itemlisting_batchupdate_getitemusages")("@XML"))
        ' The arguments map in order to usage, item, length and width.
        Assert.Equal(2, listing.GetItemUsageProcesses(1, 7, 6000, 200).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_estimate_itemlisting_getusageprocesses")
        Assert.Equal({"1", "7", "6000", "200"}, {sent("@ItemUsageID"), sent("@ItemID"), sent("@Length"), sent("@Width")})
        ' The supplier lookup returns a single row, and its second argument is sent as
        ' @EstimateSupplier.
        Assert.Equal(6, listing.ItemGetEstimateSupplier(7, 2)("SupplierID"))
        Assert.Equal("2", StandIn.Sent("p_obj_estimate_itemlisting_getsupplier")("@EstimateSupplier"))
        Assert.Equal(12.5, listing.GetFittingProperties(1, 6000)("Percentage"))
        Dim assemblyItem As New Estimating.EstimateAssemblyItem("tester", StandIn.Url)
        ' The assembly item class reads the same itemlisting usage procedure. Here the facility
        ' comes from the argument, 3, not the fixed "1".
        Assert.Equal(2, assemblyItem.GetItemUsages(8, 3).Rows.Count)
        Assert.Equal("3", StandIn.Sent("p_obj_estimate_itemlisting_getitemusages")("@FacilityID"))
        ' The processes procedure is also shared, so the second loaded row, ProcessID 5, comes
        ' back.
        Assert.Equal(5, assemblyItem.GetItemUsageProcesses(1, 8, 100, 50).Rows(1)("ProcessID"))
        Assert.Equal("8", StandIn.Sent("p_obj_estimate_itemlisting_getusageprocesses")("@ItemID"))
    End Sub

    <Fact>
    Public Sub Est12_ListingAssemblies()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_itemlisting_assembly_add", "ID", {31}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_assembly_get", "AssemblyGUID,Name", {"a1", "Truss"}), StandIn.MakeTable("p_obj_estimate_itemlisting_assembly_get_2", "ItemID", {7}))
        Dim listing As New Estimating.EstimateItemListing("tester", StandIn.Url)
        ' AddAssembly returns the ID from the assembly_add procedure, 31.
        Assert.Equal(31, listing.AddAssembly(3, 9, "Truss", "Roof truss", 4))
        Dim sent = StandIn.Sent("p_obj_estimate_itemlisting_assembly_add")
        Assert.Equal({"3", "9", "Truss", "Roof truss", "4"}, {sent("@EstimateSubsectionID"), sent("@EstimateAssemblyID"), sent("@Name"), sent("@Description"), sent("@Quantity")})
        Dim assembly = listing.GetAssembly(31)
        ' The second table from assembly_get_2 keeps the default name Table1, which is not
        ' renamed.
        Assert.Equal({"Assembly", "Table1"}, Names(assembly))
        ' The assembly read uses the ID as @ItemListingID, and the result is named
        ' ItemListingObject.
        Assert.Equal("ItemListingObject|31", assembly.DataSetName & "|" & StandIn.Sent("p_obj_estimate_itemlisting_assembly_get")("@ItemListingID"))
        listing.UpdateAssembly("a1", "Truss B", "Roof truss", 6)
        sent = StandIn.Sent("p_obj_estimate_itemlisting_assembly_update")
        ' The update is keyed by the GUID, with the name and quantity sent under assembly-prefixed
        ' parameters.
        Assert.Equal({"a1", "Truss B", "6"}, {sent("@AssemblyGUID"), sent("@AssemblyName"), sent("@AssemblyQuantity")})
    End Sub

    <Fact>
    Public Sub Est13_ExtrasAndFittings()
        ' Fittings and extras each run a full Crud. Every Crud resets StandIn, so only the extras
        ' state remains for the steps below.
        Crud(New Estimating.EstimateItemFitting("tester", StandIn.Url), "p_obj_estimate_itemlisting_fitting", "EstimateItemFitting,EstimateItemFitting_Meta", Nothing)
        Dim extra As New Estimating.EstimateExtra("tester", StandIn.Url)
        Crud(extra, "p_obj_estimate_extra", "EstimateExtra,EstimateExtra_Meta", Nothing)

        StandIn.Load(StandIn.MakeTable("p_obj_estimate_extra_get_item_rates", "ItemID,Rate", {7, 1.5}, {8, 2.5}))
        ' The arguments do not follow parameter order. The first, 4, is the estimate, and the
        ' second, 2, is the extra group. True is sent as "1".
        extra.AddExtraGroup(4, 2, 3, 11, True)
        Dim sent = StandIn.Sent("p_obj_estimate_extragroup_add")
        Assert.Equal({"2", "4", "3", "11", "1"}, {sent("@ExtraGroupID"), sent("@EstimateID"), sent("@EstimateSubSectionID"), sent("@ItemListingID"), sent("@FinalExtra")})
        extra.SubSectionCopyExtra(4, 3, 5)
        sent = StandIn.Sent("p_obj_estimate_subsection_copy_extras")
        Assert.Equal({"4", "3", "5"}, {sent("@EstimateID"), sent("@SourceSubsectionID"), sent("@TargetSubsectionID")})
        Dim rates = extra.GetItemExtraRates(Data("Item", "ItemID", {7}, {8}))
        ' The rates result is renamed ItemExtraRate and keeps both loaded rows.
        Assert.Equal("ItemExtraRate|2", rates.Tables(0).TableName & "|" & rates.Tables(0).Rows.Count)
        Assert.Contains("<ItemID>8</ItemID>", StandIn.Sent("p_obj_estimate_extra_get_item_rates")("@xml"))
        Dim fitting As New Estimating.EstimateItemFitting("tester", StandIn.Url)
        ' For item fittings, the first argument is the listing, 11, and the second is the fitting
        ' group, 6.
        fitting.AddFittingGroup(11, 6, 3)
        sent = StandIn.Sent("p_obj_estimate_fittinggroup_add")
        Assert.Equal({"6", "11", "3"}, {sent("@FittingGroupID"), sent("@ItemListingID"), sent("@Quantity")})
    End Sub

    <Fact>
    Public Sub Est14_EstimateAssemblies()
        ' All four assembly classes support search and transfer. Only the last Crud's StandIn
        ' state carries into the steps below.
        Crud(New Estimating.EstimateAssemblyItemExtra("tester", StandIn.Url), "p_obj_estimateassemblyitemextra", "EstimateAssemblyItemExtra,EstimateAssemblyItemExtra_Meta", "EstimateAssemblyItemExtra", True)
        Dim fitting As New Estimating.EstimateAssemblyItemFitting("tester", StandIn.Url)
        Crud(fitting, "p_obj_estimateassemblyitemfitting", "EstimateAssemblyItemFitting,EstimateAssemblyItemFitting_Meta", "EstimateAssemblyItemFitting", True)
        Dim item As New Estimating.EstimateAssemblyItem("tester", StandIn.Url)
        Crud(item, "p_obj_estimateassemblyitem", "EstimateAssemblyItem,EstimateAssemblyItem_Meta", "EstimateAssemblyItem", True)
        Dim assembly As New Estimating.EstimateAssembly("tester", StandIn.Url)
        Crud(assembly, "p_obj_estimateassembly", "EstimateAssembly,EstimateAssembly_Meta", "EstimateAssembly", True)

        StandIn.Load(StandIn.MakeTable("p_obj_estimateassembly_get_estimateassemblyitems", "EstimateAssemblyItemID", {1}, {2}),
                     StandIn.MakeTable("p_obj_estimateassembly_save_as_new", "ID", {41}), StandIn.MakeTable("p_obj_estimateassemblyitem_save_as_new", "ID", {42}),
                     StandIn.MakeTable("p_obj_estimateassemblyitemfitting_save_as_new", "ID", {43}),
                     StandIn.MakeTable("p_obj_estimateassemblyitem_get_extras", "ExtraID", {1}), StandIn.MakeTable("p_obj_estimateassemblyitem_get_extras_2", "ColumnName", {"Rate"}),
                     StandIn.MakeTable("p_obj_estimateassemblyitem_get_fittings", "FittingID", {1}), StandIn.MakeTable("p_obj_estimateassemblyitem_get_fittings_2", "ColumnName", {"Qty"}))
        ' An ID above any row count is passed straight through as @id "40000".
        Dim items = assembly.GetEstimateAssemblyItems(40000)
        Assert.Equal("EstimateAssemblyItem|2", items.Tables(0).TableName & "|" & items.Tables(0).Rows.Count)
        Assert.Equal("40000", StandIn.Sent("p_obj_estimateassembly_get_estimateassemblyitems")("@id"))
        Dim copy = Data("EstimateAssembly", "EstimateAssemblyID,Name", {9, "Truss"})
        ' The same copy DataSet goes to all three classes, and each returns the ID from its own
        ' save_as_new procedure.
        Assert.Equal({41, 42, 43}, {assembly.SaveAsNew(copy), item.SaveAsNew(copy), fitting.SaveAsNew(copy)})
        Assert.Contains("<Name>Truss</Name>", StandIn.Sent("p_obj_estimateassemblyitemfitting_save_as_new")("@XML"))
        assembly.RemoveItemsByFacility(9, 2)
        Assert.Equal("9|2", StandIn.Sent("p_obj_estimateassembly_remove_items_by_facility")("@ID") & "|" & StandIn.Sent("p_obj_estimateassembly_remove_items_by_facility")("@FacilityID"))
        Dim extras = item.GetExtras(1)
        Assert.Equal({"EstimateAssemblyItemExtra", "EstimateAssemblyItemExtra_Meta"}, Names(extras))
        ' The extras read is named EstimateAssemblyItemObject, after the class, rather than after
        ' the extras table.
        Assert.Equal("EstimateAssemblyItemObject", extras.DataSetName)
        Assert.Equal({"EstimateAssemblyItemFitting", "EstimateAssemblyItemFitting_Meta"}, Names(item.GetFittings(1)))
        ' Unlike EstimateItemFitting, this class inserts through fittinggroup_insert, and its
        ' first argument is the assembly item.
        fitting.AddFittingGroup(1, 6, 3)
        Dim sent = StandIn.Sent("p_obj_estimateassemblyitemfittinggroup_insert")
        Assert.Equal({"1", "6", "3"}, {sent("@EstimateAssemblyItemID"), sent("@FittingGroupID"), sent("@Quantity")})
    End Sub

    <Fact>
    Public Sub Est15_Catalogues()
        ' Each catalogue class runs the full CRUD, search and transfer round trip.
        Crud(New Estimating.Process("tester", StandIn.Url), "p_obj_process", "Process,Process_Meta", "Process", True)
        Crud(New Estimating.Fitting("tester", StandIn.Url), "p_obj_fitting", "Fitting,Fitting_Meta", "Fitting", True)
        Crud(New Estimating.FittingGroup("tester", StandIn.Url), "p_obj_fittinggroup", "FittingGroup,FittingGroup_Meta", "FittingGroup", True)
        Crud(New Estimating.ExtraGroup("tester", StandIn.Url), "p_obj_extragroup", "ExtraGroup,ExtraGroup_Meta", "ExtraGroup", True)
        Dim extra As New Estimating.Extra("tester", StandIn.Url)
        Crud(extra, "p_obj_extra", "Extra,Extra_Meta", "Extra", True)

        StandIn.Load(StandIn.MakeTable("p_obj_extra_getextratypes_search", "ExtraTypeID,Name", {1, "Gross"}, {2, "Trimmed"}),
                     StandIn.MakeTable("p_obj_extra_getcalculationtypes_search", "CalculationTypeID", {1}))
        Dim types = extra.GetExtraTypesEx()
        Assert.Equal("ExtraTypes|2", types.Tables(0).TableName & "|" & types.Tables(0).Rows.Count)
        ' The calculation types table is named in capitals.
        Assert.Equal("CALCULATIONTYPE", extra.GetCalculationTypesEx().Tables(0).TableName)
    End Sub

    <Fact>
    Public Sub Est16_ItemUsages()
        ' This instance is built with the extra True argument, and its search table is named
        ' Estimate rather than ItemUsage.
        Crud(New Estimating.ItemUsage("tester", StandIn.Url, True), "p_obj_itemusage", "ItemUsage,ItemUsage_Meta", "Estimate", True)
        Dim usage As New Estimating.ItemUsage("tester", StandIn.Url)

        StandIn.Load(StandIn.MakeTable("p_obj_itemusage_search_Grouped", "ItemUsageID,Name", {1, "Beam"}, {2, "Column"}),
                     StandIn.MakeTable("p_obj_itemusage_search_ex", "ItemUsageID", {1}), StandIn.MakeTable("p_obj_itemusage_getby_itemid", "ItemUsageID", {1}, {2}))
        ' The instance built without the flag returns the two rows loaded under the grouped search
        ' procedure.
        Dim grouped = usage.Search({10, DBNull.Value, ""})
        Assert.Equal("Estimate|2", grouped.Tables(0).TableName & "|" & grouped.Tables(0).Rows.Count)
        ' The fourth criterion, 0, is the facility. The empty name is sent as "*", and the 0
        ' facility means no @FacilityID is sent.
        Dim found = usage.Search_Ex({10, DBNull.Value, "", 0})
        Assert.Equal("ItemUsage|Estimate", found.DataSetName & "|" & found.Tables(0).TableName)
        Dim sent = StandIn.Sent("p_obj_itemusage_search_ex")
        Assert.Equal("*|False", sent("@name") & "|" & sent.ContainsKey("@FacilityID"))
        Dim byItem = usage.GetByItemID(7)
        ' GetByItemID returns a DataSet named ItemUsageObject with both loaded rows.
        Assert.Equal("ItemUsageObject|2", byItem.DataSetName & "|" & byItem.Tables(0).Rows.Count)
        usage.BatchUpdate_CopyUsage(2, 1, True, False, True)
        sent = StandIn.Sent("p_obj_itemusage_batchupdate_copyusage")
        ' The target usage comes before the source usage, and each Boolean is sent as "1" or "0".
        Assert.Equal({"2", "1", "1", "0", "1"}, {sent("@TargetItemUsageID"), sent("@SourceItemUsageID"), sent("@CopyLabour"), sent("@CopyFittings"), sent("@CopyFittingsPercentages")})
        usage.BatchUpdate_CreateUsage(7, 1, "Brace", False, True, False)
        sent = StandIn.Sent("p_obj_itemusage_batchupdate_createusage")
        Assert.Equal({"7", "1", "Brace", "0", "1", "0"}, {sent("@TargetItemID"), sent("@SourceItemUsageID"), sent("@UsageName"), sent("@CreateLabour"), sent("@CreateFittings"), sent("@CreateFittingsPercentages")})
    End Sub

    <Fact>
    Public Sub Est17_PriceMatrix()
        ' The price matrix calls are read by name, so StandIn is reset here rather than through
        ' Crud.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("ItemPriceMatrix", "ItemPriceMatrixID,Price", {3, 900.0}),
                     StandIn.MakeTable("p_obj_itempricematrix_getbyid_2", "Weight", {1.0}), StandIn.MakeTable("p_obj_itempricematrix_getbyid_3", "ColumnName", {"Weight"}),
                     StandIn.MakeTable("p_obj_itempricematrix_get_user_defined_item_extras", "ExtraID,Rate", {1, 2.0}, {2, 3.0}),
                     StandIn.MakeTable("p_obj_item_extra_rates_export", "Xml", {"<ItemExtraRates><Rate>2</Rate></ItemExtraRates>"}),
                     StandIn.MakeTable("p_obj_item_extra_rates_import", "Status,Message", {0, ""}))
        Dim matrix As New Estimating.ItemPriceMatrix("tester", StandIn.Url)
        ' GetByID reads the table loaded as ItemPriceMatrix but returns it under the name
        ' PriceMatrix.
        Assert.Equal(900.0, matrix.GetByID(3).Tables("PriceMatrix").Rows(0)("Price"))
        ' The getbyid result is loaded only now, so GetItemPriceMatrix reads it together with the
        ' "_2" and "_3" tables already loaded.
        StandIn.Load(StandIn.MakeTable("p_obj_itempricematrix_getbyid", "Price", {900.0}))
        Dim prices = matrix.GetItemPriceMatrix(3, 2)
        Assert.Equal({"PriceMatrix", "AdditionWeight", "AdditionWeight_Meta"}, Names(prices))
        ' The facility 2 is sent, and no @gradeid parameter is sent.
        Assert.Equal("PriceMatrixObject|2|False", prices.DataSetName & "|" & StandIn.Sent("p_obj_itempricematrix_getbyid")("@FacilityID") & "|" & StandIn.Sent("p_obj_itempricematrix_getbyid").ContainsKey("@gradeid"))
        matrix.Update(prices, 2)
        ' Update serialises every table, including the meta table, into @XML.
        Assert.Contains("<AdditionWeight_Meta>", StandIn.Sent("p_obj_itempricematrix_update")("@XML"))
        Assert.Equal("2", StandIn.Sent("p_obj_itempricematrix_update")("@FacilityID"))
        matrix.CopyGradePrices(3, 1, 2, True, False, True, False, True, False, True, False)
        Dim sent = StandIn.Sent("p_obj_itempricematrix_copygradeprices")
        ' Each Boolean maps in order, alternating "1" and "0", to the stockist, mill, BOQ and
        ' discount flags.
        Assert.Equal({"3", "1", "2", "1", "0", "1", "0", "1", "0", "1", "0"}, {"@sectiontypeid", "@fromgradeid", "@togradeid", "@stockist", "@mill", "@BOQstockist", "@BOQmill", "@MillDiscount", "@BOQMillDiscount", "@StockistDiscount", "@BOQStockistDiscount"}.Select(Function(k) sent(k)))
        Dim extras = matrix.GetUserDefinedItemExtras(2)
        Assert.Equal("UserDefinedItemExtra|2", extras.Tables(0).TableName & "|" & extras.Tables(0).Rows.Count)
        matrix.UpdateUserDefinedItemExtras(extras, 2)
        Assert.Contains("<Rate>3</Rate>", StandIn.Sent("p_obj_itempricematrix_update_user_defined_item_extras")("@xml"))
        ' ExportItemExtraRates returns the Xml value from the export procedure.
        Assert.Contains("<Rate>2</Rate>", matrix.ExportItemExtraRates())
        Dim file = IO.Path.GetTempFileName()
        ' The file holds two rate elements, so two import calls are expected.
        IO.File.WriteAllText(file, "<Data><ItemExtraRates><Rate>1</Rate></ItemExtraRates><ItemExtraRates><Rate>4</Rate></ItemExtraRates></Data>")
        matrix.ImportItemExtraRates(file)
        IO.File.Delete(file)
        ' Both elements cause an import call, and the last call carries the second element, Rate
        ' 4.
        Assert.Equal(2, StandIn.Procedures().Where(Function(p) p = "p_obj_item_extra_rates_import").Count())
        Assert.Contains("<Rate>4</Rate>", StandIn.Sent("p_obj_item_extra_rates_import")("@XML"))
    End Sub
End Class
