''' <summary>SET jobs 1 to 13: settings records and their lookups, run through the database stand-in.</summary>
Public Class SystemSettingsTests
    Private Const Who As String = "tester"

    ''' <summary>Runs a call; False when the class has no procedure for it ("does not support").</summary>
    Private Shared Function Runs(action As Action) As Boolean
        Try
            action()
            Return True
        Catch ex As Exception When ex.Message.Contains("not support")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GetTempFileName creates an empty file and WriteAllText overwrites it. Each caller deletes
    ''' the returned path itself once it is done.
    ''' </summary>
    Private Shared Function TempFile(text As String) As String
        Dim name = IO.Path.GetTempFileName()
        IO.File.WriteAllText(name, text)
        Return name
    End Function

    <Fact>
    Public Sub SET1_SettingsRecords_CrudImportExportOnEveryClass()
        ' Each class with the entity its procedures name (p_obj_<entity>_<verb>).
        Dim classes As New List(Of (Obj As Base.BaseBusinessObject, Entity As String)) From {
            (New SystemSettings.CostCode(Who, StandIn.Url), "CostCode"), (New SystemSettings.TaxCode(Who, StandIn.Url), "TaxCode"),
            (New SystemSettings.BarcodeInterface(Who, StandIn.Url), "BarcodeInterface"),
            (New SystemSettings.TransactionInterface(Who, StandIn.Url), "TransactionInterface"), (New SystemSettings.Role(Who, StandIn.Url), "Role"),
            (New SystemSettings.ItemClassification(Who, StandIn.Url), "ItemClassification"), (New SystemSettings.ItemLocation(Who, StandIn.Url), "ItemLocation"),
            (New SystemSettings.ProductionProcess(Who, StandIn.Url), "ProductionProcess"), (New SystemSettings.ProductionStage(Who, StandIn.Url), "ProductionStage"),
            (New SystemSettings.ProductionTemplate(Who, StandIn.Url), "ProductionTemplate"),
            (New SystemSettings.ProductionWorkstation(Who, StandIn.Url), "ProductionWorkstation"), (New SystemSettings.Lookup(Who, StandIn.Url), "Lookup"),
            (New SystemSettings.Currency(Who, StandIn.Url), "Currency"), (New SystemSettings.CurrencyConversion(Who, StandIn.Url), "CurrencyConversion"),
            (New SystemSettings.SystemOption(Who, StandIn.Url), "SystemOption"), (New SystemSettings.SystemUpdate(Who, StandIn.Url), "SystemUpdate"),
            (New SystemSettings.Facility(Who, StandIn.Url), "Facility"), (New SystemSettings.Project(Who, StandIn.Url), "Project"),
            (New SystemSettings.SystemTask(Who, StandIn.Url), "SystemTask"), (New SystemSettings.ReportBatch(Who, StandIn.Url), "ReportBatch"),
            (New SystemSettings.ItemCrossReference(Who, StandIn.Url), "ItemCrossReference"), (New SystemSettings.Language(Who, StandIn.Url), "Language"),
            (New SystemSettings.User(Who, StandIn.Url), "User"), (New SystemSettings.UserReport(Who, StandIn.Url), "UserReport"),
            (New SystemSettings.GradeCrossReference(Who, StandIn.Url), "GradeCrossReference"),
            (New SystemSettings.SystemObjectNote(Who, StandIn.Url), "SystemObjectNote"), (New SystemSettings.SystemReport(Who, StandIn.Url), "SystemReports"),
            (New SystemSettings.SystemModule(Who, StandIn.Url), "SystemModule"), (New SystemSettings.UserRecentlyUsed(Who, StandIn.Url), "UserRecentlyUsed"),
            (New SystemSettings.SystemDataPort(Who, StandIn.Url), "SystemDataPort"),
            (New SystemSettings.TransactionInterfaceLog(Who, StandIn.Url), "TransactionInterfaceLog")}
        ' Every class goes through the same sequence against a freshly reset StandIn. Each step
        ' runs only when Runs reports that the class supports it. Read-back checks run only when
        ' the object's own name matches the entity in its procedure names.
        For Each entry In classes
            ' name comes from the object, not the list, and it shapes the DataSetName
            ' ("<name>Object"), the result table name, and the element names in the export reply
            ' and the import file.
            Dim obj = entry.Obj, entity = entry.Entity, name = obj.GetBusinessObjectName
            ' When the names differ, data written under name does not land in the table seeded
            ' under entity, so the read-back asserts are skipped.
            Dim sameName = String.Equals(name, entity, StringComparison.OrdinalIgnoreCase)
            ' Compares only the most recent procedure recorded by StandIn, ignoring case, so
            ' "p_obj_costcode_getbyid" and "p_obj_CostCode_getbyid" both pass.
            Dim lastCall = Sub(verb As String) Assert.Equal("p_obj_" & entity & "_" & verb, StandIn.Procedures().Last(), ignoreCase:=True)
            ' Reset before each class, so Procedures().Last() and Sent only reflect calls made for
            ' this class.
            StandIn.Reset()
            ' Seeds the entity table with IDs 1 ("A") and 2 ("B"), an import reply with Status 0,
            ' and an export reply holding one XML row for "A".
            StandIn.Load(StandIn.MakeTable(entity, entity & "ID,Name,Notes,Script", {1, "A", "n", "s"}, {2, "B", "n", "s"}),
                         StandIn.MakeTable("p_obj_" & entity & "_import", "Status,Message", {0, ""}),
                         StandIn.MakeTable("p_obj_" & entity & "_export", "XML", {"<" & name & "><Name>A</Name></" & name & ">"}))

            Dim byId As DataSet = Nothing
            ' byId stays Nothing when GetByID is unsupported, and that also skips the update and
            ' dataset-delete steps below.
            If Runs(Sub() byId = obj.GetByID(2)) Then
                lastCall("getbyid")
                ' The returned DataSet is named "<name>Object" and its first table is renamed to
                ' name, whatever the procedure returned.
                Assert.Equal(name & "Object", byId.DataSetName)
                Assert.Equal({name, "B"}, {byId.Tables(0).TableName, byId.Tables(0).Rows(0)("Name")})
            End If
            Dim found As DataSet = Nothing
            ' Single throws unless exactly one row comes back, so of the two seeded rows only "B"
            ' may match these criteria.
            If Runs(Sub() found = obj.Search({10, DBNull.Value, "B"})) Then
                lastCall("search")
                Assert.Equal("B", found.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
            End If
            If byId IsNot Nothing Then
                ' Edits the row in the DataSet read above, so Update sends the changed row.
                byId.Tables(0).Rows(0)("Name") = "B2"
                If Runs(Sub() obj.Update(byId)) Then
                    lastCall("update")
                    ' Sent returns the parameters of the latest call to that procedure as text;
                    ' the edited row must appear in the serialized @XML.
                    Assert.Contains("<Name>B2</Name>", StandIn.Sent(StandIn.Procedures().Last())("@XML"))
                    ' Reading ID 2 again shows "B2" only if the update reached the seeded table.
                    If sameName Then Assert.Equal("B2", obj.GetByID(2).Tables(0).Rows(0)("Name"))
                End If
            End If
            ' The new row has no ID column; its ID is expected to come back from Insert.
            Dim fresh = Data(StandIn.MakeTable(name, "Name,Notes,Script", {"C", "n", "s"}))
            Dim newId = 0
            If Runs(Sub() newId = obj.Insert(fresh)) Then
                lastCall("insert")
                ' The seeded IDs are 1 and 2, so the next ID handed out is 3.
                If sameName Then Assert.Equal(3, newId)
            End If
            If byId IsNot Nothing AndAlso Runs(Sub() obj.Delete(CObj(byId))) Then
                lastCall("delete")
                ' After deleting the DataSet for ID 2, reading ID 2 returns zero rows.
                If sameName Then Assert.Equal(0, obj.GetByID(2).Tables(0).Rows.Count)
            End If
            ' ReportBatch and UserReport delete by ID through p_obj_<x>_delete, not the _deletebyid name this loop checks.
            If entity <> "UserReport" AndAlso entity <> "ReportBatch" AndAlso Runs(Sub() obj.Delete(1)) Then
                lastCall("deletebyid")
                ' The integer 1 arrives as the text "1" in @id.
                Assert.Equal("1", StandIn.Sent(StandIn.Procedures().Last())("@id"))
            End If

            Dim exported As String = Nothing
            If Runs(Sub() exported = obj.Export()) Then
                lastCall("export")
                ' The seeded export reply contains <Name>A</Name>, and Export returns that XML
                ' text.
                Assert.Contains("<Name>A</Name>", exported)
            End If
            ' Two records, X and Y, each under an element named after name inside a root element.
            Dim file = TempFile("<root><" & name & "><Name>X</Name></" & name & "><" & name & "><Name>Y</Name></" & name & "></root>")
            ' Only procedures recorded after this count belong to the import.
            Dim before = StandIn.Procedures().Count
            ' The second argument is a batch size: with 1, each record goes out in its own call.
            If Runs(Sub() obj.Import(file, 1)) Then
                Dim sent = StandIn.Procedures().Skip(before).ToList()
                Assert.All(sent, Sub(p) Assert.Equal("p_obj_" & entity & "_import", p, ignoreCase:=True))
                ' Language sends the whole file in one call, as in SET6. ItemCrossReference sends
                ' one call per chosen section type, as in SET5, and this file has none, so it
                ' sends 0. Every other class sends 2, one per record.
                Assert.Equal(If(TypeOf obj Is SystemSettings.Language, 1, If(TypeOf obj Is SystemSettings.ItemCrossReference, 0, 2)), sent.Count)
            End If
            IO.File.Delete(file)
        Next

        ' Representative details: User's @Notes, an interface's @Script, the batch XML of Import.
        StandIn.Reset()
        Dim user As New SystemSettings.User(Who, StandIn.Url)
        ' The second table is named User_Meta; the @XML check below shows it is dropped from the
        ' serialized insert.
        user.Insert(Data(StandIn.MakeTable("User", "Name,Notes", {"jo", "new"}), StandIn.MakeTable("User_Meta", "Field", {"x"})))
        ' Notes is sent as its own @Notes parameter besides the XML.
        Assert.Equal("new", StandIn.Sent("p_obj_User_insert")("@Notes"))
        Assert.DoesNotContain("User_Meta", StandIn.Sent("p_obj_User_insert")("@XML"))
        Dim barcode As New SystemSettings.BarcodeInterface(Who, StandIn.Url)
        barcode.Insert(Data(StandIn.MakeTable("BarcodeInterface", "Name,Script", {"RF", "parse()"})))
        ' For this interface class the Script column is sent separately as @Script.
        Assert.Equal("parse()", StandIn.Sent("p_obj_BarcodeInterface_insert")("@Script"))
        ' Load after Reset supplies only the import reply; no TaxCode table is needed for import.
        StandIn.Load(StandIn.MakeTable("p_obj_TaxCode_import", "Status,Message", {0, ""}))
        Dim taxFile = TempFile("<root><TaxCode><Name>VAT</Name></TaxCode><TaxCode><Name>Zero</Name></TaxCode><TaxCode><Name>Exempt</Name></TaxCode></root>")
        Dim tax As New SystemSettings.TaxCode(Who, StandIn.Url)
        ' Three records in batches of 2: the first call carries VAT and Zero, the second carries
        ' only Exempt.
        tax.Import(taxFile, 2)
        ' Sent keeps the last call, so @XML holds the final batch of one record wrapped in an
        ' <Import> element.
        Assert.Equal("<Import><TaxCode><Name>Exempt</Name></TaxCode></Import>", StandIn.Sent("p_obj_TaxCode_import")("@XML"))
        ' Two import calls in total, matching ceiling(3 / 2).
        Assert.Equal(2, StandIn.Procedures().LongCount(Function(p) p = "p_obj_TaxCode_import"))
        IO.File.Delete(taxFile)
    End Sub
    <Fact>
    Public Sub SET3_CurrencyLookups_ByNameAndRateWithOneWhenNoRow()
        StandIn.Reset()
        ' Two rate rows, the later date first; the rate returned is the first row's 1.25.
        StandIn.Load(StandIn.MakeTable("p_obj_currency_getbyname", "CurrencyID,Name", {2, "EUR"}),
                     StandIn.MakeTable("p_obj_currencyconversion_getcurrencyrate", "Rate,RateDate", {1.25, "2026-03-01"}, {1.2, "2026-02-01"}))
        Dim found = New SystemSettings.Currency(Who, StandIn.Url).GetbyName("EUR")
        ' GetbyName passes the name as @Name and returns the procedure's rows unchanged.
        Assert.Equal(2, found.Tables(0).Rows(0)("CurrencyID"))
        Assert.Equal("EUR", StandIn.Sent("p_obj_currency_getbyname")("@Name"))
        Dim rates As New SystemSettings.CurrencyConversion(Who, StandIn.Url)
        Assert.Equal(1.25, rates.GetCurrencyRate(1, 2, New Date(2026, 3, 1)))
        Dim sent = StandIn.Sent("p_obj_currencyconversion_getcurrencyrate")
        ' These parameter names have no "@" prefix, unlike the other procedures, and the date is
        ' sent as ISO text with a time part.
        Assert.Equal({"1", "2", "2026-03-01T00:00:00"}, {sent("FromCurrencyID"), sent("ToCurrencyID"), sent("Date")})
        ' Loading the same procedure name again replaces its reply with a Rate column and no rows.
        StandIn.Load(StandIn.MakeTable("p_obj_currencyconversion_getcurrencyrate", "Rate"))
        ' With no rate row for the pair, GetCurrencyRate returns 1.0 instead of failing.
        Assert.Equal(1.0, rates.GetCurrencyRate(1, 9, New Date(2026, 3, 1)))
    End Sub

    <Fact>
    Public Sub SET4_FacilityQueries_RenameTheirTables()
        StandIn.Reset()
        ' A "_2" suffix on a loaded table supplies the second result set of the same procedure.
        ' Here getdetails returns a facility row and then two location rows.
        StandIn.Load(StandIn.MakeTable("p_obj_facility_getdetails", "FacilityID,Name", {4, "North"}),
                     StandIn.MakeTable("p_obj_facility_getdetails_2", "LocationID,Name", {1, "Bay 1"}, {2, "Bay 2"}),
                     StandIn.MakeTable("p_obj_facility_getreporttemplates", "ReportID,Template", {1, "a"}, {2, "b"}),
                     StandIn.MakeTable("p_obj_facility_getdefaultnestingdetails", "FacilityID,Kerf", {4, 3.5}),
                     StandIn.MakeTable("p_obj_lookup_search", "DivisionName", {"Structural"}))
        Dim site As New SystemSettings.Facility(Who, StandIn.Url)
        Dim details = site.GetFacilityDetails(4)
        ' GetFacilityDetails renames the two result tables to Facility and Locations, in that
        ' order.
        Assert.Equal({"Facility", "Locations"}, details.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal(2, details.Tables("Locations").Rows.Count)
        Assert.Equal("4", StandIn.Sent("p_obj_facility_getdetails")("@FacilityID"))
        ' GetFacilityDefaultLocations returns a single table, also named Facility.
        Assert.Equal({"Facility"}, site.GetFacilityDefaultLocations(4).Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal(2, site.GetFacilityReportTemplate(4).Tables("FacilityReportTemplates").Rows.Count)
        ' The nesting details come back under the table name FacilityNestingDetails, with Kerf
        ' read from the first row.
        Assert.Equal(3.5, site.GetDefaultFacilityNestingDetails().Tables("FacilityNestingDetails").Rows(0)("Kerf"))
        ' The division name comes through p_obj_lookup_search: @name is the literal "DivisionName"
        ' and @id is the facility ID. The method returns the DivisionName value of the result.
        Assert.Equal("Structural", site.GetDivisionName(4))
        Assert.Equal({"DivisionName", "4"}, {StandIn.Sent("p_obj_lookup_search")("@name"), StandIn.Sent("p_obj_lookup_search")("@id")})
    End Sub

    <Fact>
    Public Sub SET5_CrossReferenceImport_OneCallPerChosenSectionType()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_itemcrossreference_import", "Status", {0}))
        ' One ItemCrossReference with a UK region (section types UB, which holds one item, and UC)
        ' and an EU region (section type PFC).
        Dim file = TempFile("<root><ItemCrossReference name=""EU""><region code=""UK""><sectionType sectionTypeName=""UB""><item size=""203x133""/></sectionType>" &
                            "<sectionType sectionTypeName=""UC""/></region><region code=""EU""><sectionType sectionTypeName=""PFC""/></region></ItemCrossReference></root>")
        Dim refs As New SystemSettings.ItemCrossReference(Who, StandIn.Url)
        ' Only UB and PFC are chosen, so UC is skipped and each chosen section type yields one
        ' call.
        refs.SectionTypesToBeImported = New List(Of String) From {"UB", "PFC"}
        refs.Import(file, 1, {"x", DBNull.Value, ""})
        ' Commands() returns the recorded calls as XML nodes with Parameter children. Two calls
        ' means one for UB and one for PFC.
        Dim calls = StandIn.Commands()
        Assert.Equal(2, calls.Count)
        Dim sent = StandIn.Sent("p_obj_itemcrossreference_import")
        ' Each call's XML keeps the path from root down to its section type, including the
        ' ItemCrossReference name and region code attributes, and wraps it in <Import>. The last
        ' call is PFC under region EU.
        Assert.Equal("<Import><root><ItemCrossReference name=""EU""><region code=""EU""><sectionType sectionTypeName=""PFC"" /></region></ItemCrossReference></root></Import>", sent("@XML"))
        Assert.Equal({"x", "*"}, {sent("@p1"), sent("@p3")})
        Assert.False(sent.ContainsKey("@p2"))
        ' The first call (UB) keeps the section type's child item element.
        Assert.Contains("<item size=""203x133"" />", calls(0).SelectSingleNode("Parameter[@Name='@XML']/@Value").Value)
        IO.File.Delete(file)
        ' The file was deleted just above, so Import on a missing path throws an Exception with
        ' the message "Invalid file format".
        Assert.Equal("Invalid file format", Assert.Throws(Of Exception)(Function() refs.Import(file)).Message)
    End Sub

    <Fact>
    Public Sub SET6_Languages_SettingByCodeImportAndExportFile()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_language_get_language_settings", "RTL", {1}),
                     StandIn.MakeTable("p_obj_Language_getbyid", "LanguageID,Code", {3, "AR-SA"}),
                     StandIn.MakeTable("p_obj_Language_getbyid_2", "LanguageID,Text", {3, "a"}, {3, "b"}),
                     StandIn.MakeTable("p_obj_language_export", "LanguageID,Code", {3, "AR-SA"}),
                     StandIn.MakeTable("p_obj_language_export_2", "LanguageID,Text", {3, "a"}, {3, "b"}))
        Dim lang As New SystemSettings.Language(Who, StandIn.Url)
        ' The language code is passed as @LanguageCode and the RTL column value is returned.
        Assert.Equal(1, lang.GetRTLLanguageSetting("AR-SA"))
        Assert.Equal("AR-SA", StandIn.Sent("p_obj_language_get_language_settings")("@LanguageCode"))
        ' This overload takes a language code rather than an ID, sent as @code. True is sent as
        ' @cancelrecentlyused "1".
        Dim byCode = lang.GetByID("AR-SA", True)
        ' The two result sets are renamed Language and LanguageStringTranslation.
        Assert.Equal({"Language", "LanguageStringTranslation"}, byCode.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal({"AR-SA", "1"}, {StandIn.Sent("p_obj_Language_getbyid")("@code"), StandIn.Sent("p_obj_Language_getbyid")("@cancelrecentlyused")})
        Dim file = TempFile("<LanguageObject><Language><Code>FR</Code></Language></LanguageObject>")
        ' Language import sends the file text unchanged in one call. The True in the extras
        ' arrives as @IsSystem "1".
        lang.Import(file, 1, {True})
        Assert.Equal({"<LanguageObject><Language><Code>FR</Code></Language></LanguageObject>", "1"},
                     {StandIn.Sent("p_obj_language_import")("@XML"), StandIn.Sent("p_obj_language_import")("@IsSystem")})
        ' ExportLanguageFile writes the export's two result sets to the file as a DataSet named
        ' LanguageObject. False is sent as @TranslationsOnly "0".
        lang.ExportLanguageFile(3, file, False)
        Dim written As New DataSet()
        written.ReadXml(file)
        Assert.Equal("LanguageObject", written.DataSetName)
        ' Reading the file back shows both translation rows from the export's second result set.
        Assert.Equal(2, written.Tables("LanguageStringTranslation").Rows.Count)
        Assert.Equal({"3", "0"}, {StandIn.Sent("p_obj_language_export")("@LanguageID"), StandIn.Sent("p_obj_language_export")("@TranslationsOnly")})
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SET7_LookupLists_ExtendedValueKeyAndByName()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_lookup_get_extended", "LookupID,Name", {1, "Finish"}),
                     StandIn.MakeTable("p_obj_lookup_get_extended_2", "LookupValueID,Name", {7, "Galv"}, {8, "Paint"}),
                     StandIn.MakeTable("p_obj_lookup_get_lookupvaluekey", "LookupValueID", {8}),
                     StandIn.MakeTable("p_obj_lookup_search_lookup", "LookupID,Name", {1, "Finish"}, {2, "Finish2"}))
        Dim lookups As New SystemSettings.Lookup(Who, StandIn.Url)
        ' The DataSet is named Root; only the first table is renamed (Lookup), and the second
        ' keeps the default name Table1. The 3 is sent as @p1.
        Dim extended = lookups.GetExtendedLookup("Finish", 3)
        Assert.Equal({"Root", "Lookup", "Table1"}, {extended.DataSetName, extended.Tables(0).TableName, extended.Tables(1).TableName})
        Assert.Equal({"Finish", "3"}, {StandIn.Sent("p_obj_lookup_get_extended")("@lookup_name"), StandIn.Sent("p_obj_lookup_get_extended")("@p1")})
        ' The value name goes in as @lookupvaluename and the LookupValueID of the first row comes
        ' back.
        Assert.Equal(8, lookups.GetLookupValueKey("Finish", "Paint"))
        Assert.Equal("Paint", StandIn.Sent("p_obj_lookup_get_lookupvaluekey")("@lookupvaluename"))
        Assert.Equal(2, lookups.GetLookupsByName("Finish*").Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_lookup_search_lookup")
        ' GetLookupsByName sends @rows 0 and @id 0 and passes the wildcard name through unchanged.
        Assert.Equal({"0", "0", "Finish*"}, {sent("@rows"), sent("@id"), sent("@name")})
    End Sub

    <Fact>
    Public Sub SET8_PlanningCalendars_OwnerCalendarsWeeksExceptionsAndBases()
        StandIn.Reset()
        ' The PlanningCalendar table holds the two calendars that the search and insert steps use.
        ' The other entries are replies keyed by procedure name, with "_N" for later result sets.
        Dim held As New List(Of DataTable) From {
            StandIn.MakeTable("PlanningCalendar", "PlanningCalendarID,Name", {1, "Standard"}, {2, "Night"}),
            StandIn.MakeTable("p_obj_planningcalendar_get_effective", "Day,Hours", {1, 8.0}, {2, 7.5}),
            StandIn.MakeTable("p_obj_planningcalendar_getbyid", "PlanningCalendarID,Name", {2, "Night"}),
            StandIn.MakeTable("p_obj_planningcalendar_getbyid_2", "Field", {"Name"}),
            StandIn.MakeTable("p_obj_planningcalendar_getworkweeks", "PlanningWorkWeekID", {1}, {2}),
            StandIn.MakeTable("p_obj_planningcalendar_getexceptions", "PlanningExceptionID", {5}),
            StandIn.MakeTable("p_obj_planningcalendar_getbasecalendars", "BaseID", {1}),
            StandIn.MakeTable("p_obj_planningcalendar_getbasecalendars_2", "Field", {"BaseID"})}
        For i = 1 To 6
            held.Add(StandIn.MakeTable("p_obj_planningworkweek_getbyid" & If(i = 1, "", "_" & i), "N", {i}))
            If i <= 4 Then held.Add(StandIn.MakeTable("p_obj_planningexception_getbyid" & If(i = 1, "", "_" & i), "N", {i}))
        Next
        ' The aggregate read returns fifteen result sets, which GetParentWithCalendars renames.
        For i = 1 To 15
            held.Add(StandIn.MakeTable("p_obj_planningcalendar_get_calendar_aggregate" & If(i = 1, "", "_" & i), "N", {i}))
        Next
        StandIn.Load(held.ToArray())
        Dim cal As New SystemSettings.PlanningCalendar(Who, StandIn.Url)
        ' Helper that lists a DataSet's table names in order.
        Dim names = Function(d As DataSet) d.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray()

        ' The owner ID becomes @FacilityID; 10 is sent as @rows and "Nig*" as @name, and only
        ' Night matches.
        Dim found = cal.FacilityCalendarSearch(5, {10, 0, "Nig*"})
        Assert.Equal({"PlanningCalendar", "Night"}, {found.Tables(0).TableName, found.Tables(0).Rows.Cast(Of DataRow).Single()("Name")})
        Dim sent = StandIn.Sent("p_obj_planningcalendar_search")
        Assert.Equal({"5", "10", "Nig*"}, {sent("@FacilityID"), sent("@rows"), sent("@name")})
        ' A zero ID in the criteria is not sent as @id.
        Assert.False(sent.ContainsKey("@id"))
        ' With empty criteria only @username and the owner parameter go out, and both calendars
        ' come back.
        Assert.Equal(2, cal.EmployeeCalendarSearch(7, {}).Tables(0).Rows.Count)
        Assert.Equal({"@username", "@EmployeeID"}, StandIn.Sent("p_obj_planningcalendar_search").Keys)
        ' A Nothing criterion sends nothing besides the owner, here @ProductionWorkStationID.
        cal.ProductionWorkStationCalendarSearch(9, {Nothing})
        Assert.Equal("9", StandIn.Sent("p_obj_planningcalendar_search")("@ProductionWorkStationID"))

        Dim newCal = Data(StandIn.MakeTable("PlanningCalendar", "Name", {"Weekend"}), StandIn.MakeTable("PlanningCalendar_Meta", "F", {"x"}))
        ' The two seeded calendars take IDs 1 and 2, so the insert returns 3. The _Meta table is
        ' left out of @XML.
        Assert.Equal(3, cal.FacilityCalendarInsert(5, newCal))
        Assert.Equal("5", StandIn.Sent("p_obj_planningcalendar_insert")("@FacilityID"))
        Assert.DoesNotContain("_Meta", StandIn.Sent("p_obj_planningcalendar_insert")("@XML"))
        cal.EmployeeCalendarInsert(7, Data(StandIn.MakeTable("PlanningCalendar", "Name", {"Jo"})))
        cal.ProductionWorkStationCalendarInsert(9, Data(StandIn.MakeTable("PlanningCalendar", "Name", {"Saw"})))
        ' Each insert variant sends @username, one owner parameter and @XML. The last call is the
        ' workstation form.
        Assert.Equal({"@username", "@ProductionWorkStationID", "@XML"}, StandIn.Sent("p_obj_planningcalendar_insert").Keys)

        Dim from = New Date(2026, 1, 5), till = New Date(2026, 1, 9)
        ' The result table is renamed PlanningWorkingTime. The trailing 2 is sent as @CalendarID,
        ' and the dates go out as ISO text.
        Assert.Equal("PlanningWorkingTime", cal.GetFacilityWorkingTime(5, from, till, 2).Tables(0).TableName)
        Assert.Equal({"5", "2", "2026-01-05T00:00:00"}, {StandIn.Sent("p_obj_planningcalendar_get_effective")("@FacilityID"),
                     StandIn.Sent("p_obj_planningcalendar_get_effective")("@CalendarID"), StandIn.Sent("p_obj_planningcalendar_get_effective")("@FromDate")})
        cal.GetEmployeeWorkingTime(7, from, till)
        ' The employee form sends no @CalendarID, and its owner parameter comes last.
        Assert.Equal({"@username", "@FromDate", "@ToDate", "@EmployeeID"}, StandIn.Sent("p_obj_planningcalendar_get_effective").Keys)
        Assert.Equal(2, cal.GetProductionWorkStationWorkingTime(9, from, till).Tables(0).Rows.Count)
        Assert.Equal("9", StandIn.Sent("p_obj_planningcalendar_get_effective")("@ProductionWorkStationID"))

        Dim byId = cal.GetByID(2)
        ' GetByID returns the calendar and its _Meta table under those names.
        Assert.Equal({"PlanningCalendar", "PlanningCalendar_Meta"}, names(byId))
        byId.Tables(0).Rows(0)("Name") = "Nights"
        cal.Update(byId)
        Assert.Contains("<Name>Nights</Name>", StandIn.Sent("p_obj_planningcalendar_update")("@XML"))
        cal.Delete(1)
        Assert.Equal("1", StandIn.Sent("p_obj_planningcalendar_deletebyid")("@id"))
        ' The fifteen aggregate tables are renamed in order. For a workstation the first three are
        ' WorkStation, WorkStationCalendar and Calendar.
        Assert.Equal({"WorkStation", "WorkStationCalendar", "Calendar"}, names(cal.GetParentWithCalendars(workStationID:=3)).Take(3))
        ' Tables 13 to 15 are Location, Facility and FacilityCalendar for the workstation form.
        Assert.Equal({"Location", "Facility", "FacilityCalendar"}, names(cal.GetParentWithCalendars(workStationID:=3)).Skip(12))
        Assert.Equal("3", StandIn.Sent("p_obj_planningcalendar_get_calendar_aggregate")("@WorkStationID"))
        ' For an employee the first table is Employee and the thirteenth is Location.
        Assert.Equal({"Employee", "Location"}, {names(cal.GetParentWithCalendars(employeeID:=7))(0), names(cal.GetParentWithCalendars(employeeID:=7))(12)})

        Assert.Equal("PlanningWorkWeek", cal.GetCalendarWorkingWeeks(1).Tables(0).TableName)
        Assert.Equal({"PlanningWorkWeek", "PlanningWorkWeek_Meta", "PlanningTimePeriod", "PlanningTimePeriod_Meta", "PlanningWorkingTime", "PlanningWorkingTime_Meta"},
                     names(cal.CalendarWorkingWeekGetByID(1)))
        ' The calendar ID goes in as @id and the reply gives the new work week ID 1.
        Assert.Equal(1, cal.CalendarWorkingWeekInsert(1, Data(StandIn.MakeTable("PlanningWorkWeek", "Name", {"Mon-Fri"}))))
        Assert.Equal("1", StandIn.Sent("p_obj_planningworkweek_insert")("@id"))
        cal.CalendarWorkingWeekUpdate(Data(StandIn.MakeTable("PlanningWorkWeek", "PlanningWorkWeekID,Name", {1, "Mon-Thu"})))
        ' The work-week update parameter is lowercase @xml, unlike the calendar's @XML.
        Assert.Contains("Mon-Thu", StandIn.Sent("p_obj_planningworkweek_update")("@xml"))
        cal.CalendarWorkingWeekDeleteByID(1)
        Assert.Equal("1", StandIn.Sent("p_obj_planningworkweek_deletebyid")("@id"))

        Assert.Equal("PlanningException", cal.GetCalendarExceptions(1).Tables(0).TableName)
        Assert.Equal({"PlanningException", "PlanningException_Meta", "PlanningWorkingTime", "PlanningWorkingTime_Meta"}, names(cal.CalendarExceptionGetByID(5)))
        ' Exceptions follow the same insert, update and delete-by-ID pattern as work weeks.
        Assert.Equal(1, cal.CalendarExceptionInsert(1, Data(StandIn.MakeTable("PlanningException", "Name", {"Xmas"}))))
        cal.CalendarExceptionUpdate(Data(StandIn.MakeTable("PlanningException", "PlanningExceptionID,Name", {1, "Boxing"})))
        Assert.Contains("Boxing", StandIn.Sent("p_obj_planningexception_update")("@xml"))
        cal.CalendarExceptionDeleteByID(1)
        Assert.Equal("1", StandIn.Sent("p_obj_planningexception_deletebyid")("@id"))

        ' Base calendars come back as PlanningCalendarBase plus its _Meta table.
        Assert.Equal({"PlanningCalendarBase", "PlanningCalendarBase_Meta"}, names(cal.GetCalendarBaseInstances(1)))
        cal.UpdateCalendarBaseInstances(1, Data(StandIn.MakeTable("PlanningCalendarBase", "BaseID", {4})))
        Assert.Equal("1", StandIn.Sent("p_obj_planningcalendar_updatebasecalendars")("@id"))
        ' PlanningCalendar has no owner-less Search; callers must use one of the owner searches
        ' above.
        Assert.Throws(Of NotSupportedException)(Function() cal.Search({10, 0, ""}))
    End Sub

    <Fact>
    Public Sub SET9_CopyTemplateRules_SendsCleanCopyAndReportsFailure()
        StandIn.Reset()
        Dim templates As New SystemSettings.ProductionTemplate(Who, StandIn.Url)
        ' True is sent as @CleanCopy "1".
        templates.CopyRulesToVM(True)
        Assert.Equal("1", StandIn.Sent("p_sup_VMCopyTemplateRules")("@CleanCopy"))
        ' A stub_errors row makes StandIn fail the named procedure with the given message.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_sup_VMCopyTemplateRules", "no VM"}))
        ' The failure reaches the caller with its message unchanged.
        Assert.Equal("no VM", Assert.ThrowsAny(Of Exception)(Sub() templates.CopyRulesToVM(False)).Message)
        ' The failing call was still made, with False sent as "0".
        Assert.Equal("0", StandIn.Sent("p_sup_VMCopyTemplateRules")("@CleanCopy"))
    End Sub

    <Fact>
    Public Sub SET11_ReportBatchByName()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_reportbatch_getbyname", "ReportBatchID,Name", {1, "Monthly"}),
                     StandIn.MakeTable("p_obj_reportbatch_getbyname_2", "ReportID", {4}, {5}))
        Dim batch = New SystemSettings.ReportBatch(Who, StandIn.Url).GetbyName("Monthly")
        ' GetbyName keeps the default table names Table and Table1.
        Assert.Equal({"Table", "Table1"}, batch.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal(2, batch.Tables(1).Rows.Count)
        ' @UserName is the name given to the constructor (Who).
        Assert.Equal({"tester", "Monthly"}, {StandIn.Sent("p_obj_reportbatch_getbyname")("@UserName"), StandIn.Sent("p_obj_reportbatch_getbyname")("@Name")})
    End Sub

    <Fact>
    Public Sub SET12_RoleWithActions_RelatesActionsToObjects()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_role_getbyid", "RoleID,Name", {1, "Planner"}),
                     StandIn.MakeTable("p_obj_role_getbyid_2", "Field", {"Name"}),
                     StandIn.MakeTable("p_obj_role_getbyid_3", "SystemObjectID,Name", {10, "Contract"}, {11, "Stock"}),
                     StandIn.MakeTable("p_obj_role_getbyid_4", "SystemObjectID,Action", {10, "Read"}, {10, "Update"}, {11, "Read"}))
        Dim roles As New SystemSettings.Role(Who, StandIn.Url)
        Dim role = roles.GetByID(1)
        ' Four result sets are renamed Role, Role_Meta, RoleObject and RoleObjectAction.
        Assert.Equal({"Role", "Role_Meta", "RoleObject", "RoleObjectAction"}, role.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' A relation joins actions to objects by SystemObjectID: object 10 has Read and Update, so
        ' 2 child rows.
        Assert.Equal(2, role.Tables("RoleObject").Rows(0).GetChildRows("RoleObjectAction").Length)
        Assert.Equal("1", StandIn.Sent("p_obj_role_getbyid")("@id"))
        ' A role read without its object tables comes back without the relation.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_role_getbyid", "RoleID,Name", {2, "Viewer"}))
        ' With only the first result set present, no relation is added and GetByID still succeeds.
        Assert.Equal(0, roles.GetByID(2).Relations.Count)
    End Sub

    <Fact>
    Public Sub SET13_SystemAdministration_InfoBackupServerAndLicence()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_system_About", "Version", {"7.2"}),
                     StandIn.MakeTable("p_obj_systemtools_backup_database", "Result", {"Backup written"}),
                     StandIn.MakeTable("p_obj_system_details", "Server,Edition", {"db1", "Std"}),
                     StandIn.MakeTable("master..sp_executesql", "name", {"model"}, {"Zeta"}, {"master"}, {"alpha"}, {"tempdb"}, {"msdb"}),
                     StandIn.MakeTable("p_sup_get_installation_log", "Version,HotFix", {"7.2", 1}, {"7.2", 2}),
                     StandIn.MakeTable("p_sup_get_last_installed_version", "Version", {"7.2"}),
                     StandIn.MakeTable("p_sup_get_server_info", "Name", {"db1"}),
                     StandIn.MakeTable("p_sup_get_server_info_2", "Drive,FreeMB", {"C", 100}, {"D", 200}),
                     StandIn.MakeTable("p_obj_Licence_getbyid", "Value,Data", {"Customer", "Test Works  "}),
                     StandIn.MakeTable("p_obj_Licence_getbyid_2", "Value,Data", {"Site", "North"}),
                     StandIn.MakeTable("p_obj_systemobject_get_id_from_name", "ID", {42}))
        Assert.Equal("7.2", New SystemSettings.SystemAbout(Who, StandIn.Url).GetInfo().Tables(0).Rows(0)("Version"))
        Dim tools As New SystemSettings.SystemTools(Who, StandIn.Url)
        Assert.Equal("Backup written", tools.BackupDatabase("C:\backup\db.bak"))
        Dim sent = StandIn.Sent("p_obj_systemtools_backup_database")
        ' @ServerName is the local machine name, not a value the caller passes.
        Assert.Equal({"C:\backup\db.bak", Environment.MachineName}, {sent("@FileName"), sent("@ServerName")})

        ' The licence check stays in force: the stand-in refuses xp_dongle and the refusal reaches the caller.
        For Each check In {Function() tools.ValidateDongleSecurity(1, "guid-1"), Function() tools.WriteDongleSecurity(2, "guid-2")}
            Dim refused = Assert.Throws(Of Exception)(check)
            Assert.Contains("refused", refused.Message)
        Next
        ' Skipping the About and backup calls, each check calls master..sp_help and then
        ' master..xp_dongle.
        Assert.Equal({"master..sp_help", "master..xp_dongle", "master..sp_help", "master..xp_dongle"}, StandIn.Procedures().Skip(2))
        ' The last xp_dongle call comes from WriteDongleSecurity, with 2 as @progid.
        Assert.Equal({"2", "guid-2"}, {StandIn.Sent("master..xp_dongle")("@progid"), StandIn.Sent("master..xp_dongle")("@guid")})

        Dim grades = TempFile("<Grades><Grade>S355</Grade></Grades>")
        ' The grades file text is sent as @XML, with 2 as @RegionID.
        tools.ImportStruCadGrades(grades, 2)
        Assert.Equal({"2", "<Grades><Grade>S355</Grade></Grades>"}, {StandIn.Sent("p_obj_systemtools_import_strucad_grades")("@RegionID"),
                     StandIn.Sent("p_obj_systemtools_import_strucad_grades")("@XML")})
        IO.File.Delete(grades)
        Assert.Equal("db1", tools.GetSystemDetails().Tables(0).Rows(0)("Server"))
        ' The system databases master, model, tempdb and msdb are dropped. The rest are sorted
        ' ignoring case, so "alpha" comes before "Zeta", which an ordinal sort would reverse.
        Assert.Equal({"alpha", "Zeta"}, tools.GetServerDatabases().Rows.Cast(Of DataRow).Select(Function(r) r("name")))
        Assert.Equal("SELECT name FROM master.sys.sysdatabases", StandIn.Sent("master..sp_executesql")("@statement"))
        Assert.Equal("InstallationLog", tools.GetServerInstallationLog().Tables(0).TableName)
        tools.GetServerInstallationLog("7.2")
        ' With only a version given, @HotFixVersion is not sent.
        Assert.Equal({"@Version"}, StandIn.Sent("p_sup_get_installation_log").Keys)
        Assert.Equal(2, tools.GetServerInstallationLog("7.2", 2).Tables("InstallationLog").Rows.Count)
        Assert.Equal("2", StandIn.Sent("p_sup_get_installation_log")("@HotFixVersion"))
        Assert.Equal("LastInstalled", tools.GetLastInstalled().Tables(0).TableName)
        Assert.Equal({"ServerInfo", "FixedDriveInfo"}, tools.GetServerInformation().Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' The key matches the Value column ignoring case, in either result set, and the data comes
        ' back trimmed: "Test Works  " becomes "Test Works".
        Assert.Equal("Test Works", tools.GetLicenceDetails("CUSTOMER"))
        Assert.Equal("North", tools.GetLicenceDetails("site"))
        ' A key found in neither table returns an empty string instead of throwing.
        Assert.Equal("", tools.GetLicenceDetails("Seats"))
        ' Licence reads use @UserName "Admin" and @id 0, not the constructor's user.
        Assert.Equal({"Admin", "0"}, {StandIn.Sent("p_obj_Licence_getbyid")("@UserName"), StandIn.Sent("p_obj_Licence_getbyid")("@id")})
        ' The overload with no key returns both licence result tables.
        Assert.Equal(2, tools.GetLicenceDetails().Tables.Count)
        Assert.Equal(42, tools.GetBusinessObjectIDFromName("Contract", "ContractObject"))
        ' The second argument is sent as @BusinessObjectName, and the ID column of the reply is
        ' returned.
        Assert.Equal("ContractObject", StandIn.Sent("p_obj_systemobject_get_id_from_name")("@BusinessObjectName"))
    End Sub
End Class
