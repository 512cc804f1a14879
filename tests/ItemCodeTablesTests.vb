''' <summary>ITEM-15 to ITEM-19: storage locations, location rules, code tables, section types and the section wizard.</summary>
Partial Public Class ItemTests
    ''' <summary>Import of two elements one at a time, then Export of one ID re-indented.</summary>
    Private Shared Sub RunImportExport(target As Base.BaseBusinessObject, importProc As String, exportProc As String, element As String)
        ' The import procedure answers Status 0 with an empty Message. The export procedure
        ' answers with one element, which Export then re-indents.
        StandIn.Load(StandIn.MakeTable(importProc, "Status,Message", {0, ""}), StandIn.MakeTable(exportProc, "Xml", {"<" & element & "><ID>1</ID></" & element & ">"}))
        ' Two elements are expected to become two separate import calls, and the next assert
        ' counts them regardless of case.
        target.Import(ImportFile("<" & element & "><ID>1</ID></" & element & ">", "<" & element & "><ID>2</ID></" & element & ">"))
        Assert.Equal(2, StandIn.Procedures().Where(Function(p) p.Equals(importProc, StringComparison.OrdinalIgnoreCase)).Count())
        ' Sent keeps only the parameters of the last call, so only the second element is seen,
        ' wrapped in an Import root.
        Assert.Equal("<Import><" & element & "><ID>2</ID></" & element & "></Import>", StandIn.Sent(importProc)("@XML"))
        ' Removing carriage returns makes the check independent of line-ending style. What remains
        ' is a line feed followed by the element indented two spaces.
        Assert.Contains(vbLf & "  <" & element & ">", target.Export("3").Replace(vbCr, ""))
        Assert.Equal("3", StandIn.Sent(exportProc)("@ID"))
    End Sub

    <Fact>
    Public Sub StorageLocations_RecordsRulesAndLists()
        ' Reset clears the loaded tables and the recorded calls, so each test starts empty.
        StandIn.Reset()
        Dim locations As New Item.ItemLocation("tester", StandIn.Url)
        Dim p = "p_obj_ItemLocation_getbyid"
        ' Tables named p, p_2 up to p_6 are served as the six result sets of one getbyid call.
        ' Each data table is followed by a one-column Field table, and the expected names call
        ' these the _Meta tables.
        StandIn.Load(StandIn.MakeTable(p, "ItemLocationID,Name", {2, "Bay 2"}), StandIn.MakeTable(p & "_2", "Field", {"Name"}),
                     StandIn.MakeTable(p & "_3", "AddressID,Street", {5, "Main"}), StandIn.MakeTable(p & "_4", "Field", {"Street"}),
                     StandIn.MakeTable(p & "_5", "ContactID,AddressID", {1, 5}, {2, 5}), StandIn.MakeTable(p & "_6", "Field", {"Phone"}))
        Assert.Equal("ItemLocation,ItemLocation_Meta,Address,Address_Meta,Contact,Contact_Meta", RunCrud(locations, "p_obj_ItemLocation", 0))
        ' Both contact rows carry AddressID 5, so the relation from Address to Contact gives that
        ' one address row two child rows.
        Assert.Equal(2, locations.GetByID(2).Tables("Address").Rows(0).GetChildRows("Contact").Length)

        StandIn.Load(StandIn.MakeTable("p_sup_itemlocation_getbyid", "ItemLocationID,Name", {2, "Bay 2"}),
                     StandIn.MakeTable("p_obj_itemlocation_getrules", "ItemLocationRuleID", {1}, {2}),
                     StandIn.MakeTable("p_objVM_itemlocation_getrules", "ItemLocationRuleID,SortOrder", {1, 2}, {2, 1}),
                     StandIn.MakeTable("p_objVM_itemlocation_getrules_2", "ItemLocationRuleID,Parameter", {1, "Length"}),
                     StandIn.MakeTable("p_obj_itemlocation_save_as_new", "ID", {9}),
                     StandIn.MakeTable("p_objVM_itemlocation_save_as_new", "ID", {10}))
        ' GetByIDLight calls the p_sup procedure with @id and keeps only the ItemLocation table,
        ' without meta or child tables.
        Assert.Equal("ItemLocation", Names(locations.GetByIDLight(2)))
        Assert.Equal("2", StandIn.Sent("p_sup_itemlocation_getbyid")("@id"))
        ' Nothing is loaded yet for p_obj_itemlocation_list, so the call returns a data set with
        ' no tables.
        Assert.Equal(0, locations.GetLocationList().Tables.Count)
        StandIn.Load(StandIn.MakeTable("p_obj_itemlocation_list", "ItemLocationID,Name", {4, "Yard"}, {5, "Bay 5"}))
        ' Rows.Find throws unless the table has a primary key, so the returned list is expected to
        ' be keyed. Key 5 selects the Bay 5 row.
        Assert.Equal("Bay 5", locations.GetLocationList(3).Tables(0).Rows.Find(5)("Name"))
        Assert.Equal("3", StandIn.Sent("p_obj_itemlocation_list")("@LocationTypeID"))
        Dim copy = Data(StandIn.MakeTable("ItemLocation", "ItemLocationID,Name", {2, "Bay 2 copy"}))
        ' SaveAsNew and SaveAsNewVM call different procedures and return each procedure's ID, 9
        ' and 10, so the two results can be told apart.
        Assert.Equal(9, locations.SaveAsNew(copy))
        Assert.Equal(10, locations.SaveAsNewVM(copy))
        Assert.Contains("Bay 2 copy", StandIn.Sent("p_objVM_itemlocation_save_as_new")("@XML"))
        Dim rules = locations.GetRules(2)
        ' GetRules names both the data set and its one table ItemLocationRule.
        Assert.Equal({"ItemLocationRule", "ItemLocationRule"}, {rules.DataSetName, Names(rules)})
        ' The VM variant adds a parameter table, built from the procedure's second result set.
        Dim rulesVM = locations.GetRulesVM(2)
        Assert.Equal("ItemLocationRule,ItemLocationRuleParameter", Names(rulesVM))
        ' UpdateSortOrder serializes the whole VM data set into @xml. The text starts at a rule
        ' element and also carries the parameter rows, such as Length.
        locations.UpdateSortOrder(rulesVM)
        Assert.StartsWith("<ItemLocationRule>", StandIn.Sent("p_objVM_itemlocationrule_updatesortorder")("@xml"))
        Assert.Contains("<Parameter>Length</Parameter>", StandIn.Sent("p_objVM_itemlocationrule_updatesortorder")("@xml"))
    End Sub

    <Fact>
    Public Sub LocationRules_RecordsImportExportAndSearch()
        StandIn.Reset()
        Dim rules As New Item.ItemLocationRule("tester", StandIn.Url)
        Assert.Equal("ItemLocationRule,ItemLocationRule_Meta,ItemLocationRuleItem,ItemLocationRuleItem_Meta", RunCrud(rules, "p_obj_itemlocationrule", 4))
        ' Search on a rule object is expected to return a first table named ItemLocation.
        Assert.Equal("ItemLocation", rules.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        RunImportExport(rules, "p_obj_itemlocationrule_import", "p_obj_itemlocationrule_export", "ItemLocationRule")
        StandIn.Load(StandIn.MakeTable("p_obj_itemlocationrule_SectionsorItems_search", "ItemID", {4}, {5}))
        ' The arguments do not map in order: 20 goes to @rows, 2 to @p1, 4 to @id, 3 to @p2 and
        ' "203x133" to @p3, as the expected values below show.
        Dim found = rules.SearchSectionsandItems(20, 2, 4, 3, "203x133")
        Assert.Equal("ItemLocationInventory", found.DataSetName)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_itemlocationrule_SectionsorItems_search")
        Assert.Equal({"20", "4", "2", "3", "203x133"}, Values(sent, "@rows", "@id", "@p1", "@p2", "@p3"))

        StandIn.Reset()
        Dim machineRules As New Item.ItemLocationRuleVoortman("tester", StandIn.Url)
        ' The machine variant uses the objVM procedures and pairs rules with a parameter table
        ' instead of an item table.
        Assert.Equal("ItemLocationRule,ItemLocationRule_Meta,ItemLocationRuleParameter,ItemLocationRuleParameter_Meta", RunCrud(machineRules, "p_objVM_itemlocationrule", 4, "-"))
    End Sub

    <Fact>
    Public Sub ItemCodeTables_RecordsImportAndExport()
        ' Each case holds the object, its procedure prefix, its expected comma-separated table
        ' names, and the byId flag handed to RunCrud.
        Dim cases = {
            New Object() {New Item.ItemMinQty("tester", StandIn.Url), "p_obj_MinQuantity", "MinimumQuantity,Item,MinimumQuantity_Meta", True},
            New Object() {New Item.ItemClassification("tester", StandIn.Url), "p_obj_itemclassification", "ItemClassification,ItemClassification_Meta", True},
            New Object() {New Item.SectionSize("tester", StandIn.Url), "p_obj_SectionSize", "SectionSize,SectionSize_Meta", False},
            New Object() {New Item.ItemPriceUnit("tester", StandIn.Url), "p_obj_ItemPriceUnit", "ItemPriceUnit,ItemPriceUnit_Meta", True},
            New Object() {New Item.Region("tester", StandIn.Url), "p_obj_Region", "Region,Region_Meta", True},
            New Object() {New Items.Grade("tester", StandIn.Url), "p_obj_Grade", "Grade,Grade_Meta,GradeCrossReference,GradeCrossReference_Meta", True}}
        For Each c In cases
            StandIn.Reset()
            Dim target = CType(c(0), Base.BaseBusinessObject)
            Dim aliases = CStr(c(2))
            ' The number of expected names, for example 3 for the minimum-quantity case, is passed
            ' as the table count.
            Assert.Equal(aliases, RunCrud(target, CStr(c(1)), aliases.Split(","c).Length, byId:=CBool(c(3))))
            Assert.Equal(aliases.Split(","c)(0), target.Search({1, DBNull.Value, ""}).Tables(0).TableName)
            ' The minimum-quantity, classification and section-size objects get no import and
            ' export round trip; their Export is expected to throw instead.
            If Not TypeOf target Is Item.ItemMinQty AndAlso Not TypeOf target Is Item.ItemClassification AndAlso Not TypeOf target Is Item.SectionSize Then
                RunImportExport(target, CStr(c(1)) & "_import", CStr(c(1)) & "_export", aliases.Split(","c)(0))
            Else
                ' xUnit's Assert.Throws needs the exact type, so Export must raise a plain
                ' Exception and not a subclass.
                Assert.Throws(Of Exception)(Function() target.Export())
            End If
        Next

        StandIn.Reset()
        Dim rollTypes As New Items.SectionRollType("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_sectionrolltype_getbyid", "SectionRollTypeID,Name", {2, "Hot"}), StandIn.MakeTable("p_obj_sectionrolltype_getbyid_2", "Field", {"Name"}))
        ' SectionRollType reads a record and its meta table like the other code tables.
        Dim record = rollTypes.GetByID(2)
        Assert.Equal("SectionRollType,SectionRollType_Meta", Names(record))
        record.Tables(0).Rows(0)("Name") = "Cold"
        ' After Name is edited in the row, Update must send the new value in @XML.
        rollTypes.Update(record)
        Assert.Contains("<Name>Cold</Name>", StandIn.Sent("p_obj_sectionrolltype_update")("@XML"))
        ' Insert on this type is expected to raise exactly Exception.
        Assert.Throws(Of Exception)(Function() rollTypes.Insert(record))
    End Sub

    <Fact>
    Public Sub SectionTypes_RecordsFilesAndBatchUpdate()
        StandIn.Reset()
        Dim types As New Item.SectionType("tester", StandIn.Url)
        Assert.Equal("SectionType,SectionType_Meta,SectionTypeGrade,SectionTypeGrade_Meta,SectionParameters,ItemShortcutCode,ItemShortcutCode_Meta", RunCrud(types, "p_obj_sectiontype", 7))
        StandIn.Load(StandIn.MakeTable("p_obj_sectiontype_import", "Status", {0}),
                     StandIn.MakeTable("p_obj_sectiontype_export", "Xml", {"<SectionType><ID>1</ID></SectionType>"}),
                     StandIn.MakeTable("p_obj_sectiontype_getbyid_ex", "SectionTypeID,Shape", {3, "I"}),
                     StandIn.MakeTable("p_obj_lookup_search", "LookupValue", {1}, {2}))
        ' The file holds three SectionRegion elements, one nested inside A, plus a SectionType
        ' element. With 2 passed, the test expects two import calls and the last call holding only
        ' R3.
        types.Import(ImportFile("<SectionRegion R=""1""/>", "<A><SectionRegion R=""2""/></A>", "<SectionRegion R=""3""/>", "<SectionType/>"), 2, {"x", DBNull.Value, ""})
        Assert.Equal(2, StandIn.Procedures().Where(Function(n) n = "p_obj_sectiontype_import").Count())
        Dim sent = StandIn.Sent("p_obj_sectiontype_import")
        Assert.Equal("<Import><SectionRegion R=""3"" /></Import>", sent("@XML"))
        ' The search array maps "x" to @p1 and the empty string to "*" in @p3. DBNull.Value is not
        ' sent at all, which the next assert checks.
        Assert.Equal({"x", "*"}, Values(sent, "@p1", "@p3"))
        Assert.False(sent.ContainsKey("@p2"))
        Assert.Contains(vbLf & "  <SectionType>", types.Export().Replace(vbCr, ""))
        Assert.Equal("I", types.GetExtended(3).Tables(0).Rows(0)("Shape"))
        ' Arguments left out reach the procedure as 0, the price unit arrives as 6, and True for
        ' back-flush arrives as "1".
        types.BatchUpdate(Data(StandIn.MakeTable("SectionType", "SectionTypeID", {1}, {2})), 4, tintPriceUnitID:=6, tblnBackFlush:=True)
        sent = StandIn.Sent("p_obj_sectiontype_batchupdate")
        Assert.Equal({"4", "0", "6", "1", "0", "0"}, Values(sent, "@SectionRollTypeID", "@WeightCalcTypeID", "@PriceUnitID", "@BackFlush", "@ApplyToBackFlush", "@ApplyDisplayFlatInNestWizard"))
        Assert.Equal(2, types.GetLinearWeightCalcWithEach().Tables(0).Rows.Count)
        ' Each weight-calc getter calls the shared lookup search and passes a fixed upper-case
        ' name.
        Assert.Equal("LINEARWEIGHTCALCTYPEWITHEACH", StandIn.Sent("p_obj_lookup_search")("@name"))
        types.GetNonLinearWeightCalcWithEach()
        Assert.Equal("NONLINEARWEIGHTCALCTYPEWITHEACH", StandIn.Sent("p_obj_lookup_search")("@name"))
    End Sub

    <Fact>
    Public Sub SectionTypes_ImportLogsErrorAndDuplicateBatches()
        StandIn.Reset()
        Dim types As New Item.SectionType("tester", StandIn.Url)
        ' Import writes its duplicate and error logs to a DataportLog folder under local
        ' application data.
        Dim folder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"
        Dim file = ImportFile("<SectionRegion R=""1""/>", "<SectionRegion R=""2""/>")
        ' Status 2 makes Import write the elements of the batch into the Duplicates file; both
        ' elements land there because they travel in one call.
        StandIn.Load(StandIn.MakeTable("p_obj_sectiontype_import", "Status", {2}))
        types.Import(file)
        Assert.Equal("<Duplicates><SectionRegion R=""1"" /><SectionRegion R=""2"" /></Duplicates>", IO.File.ReadAllText(folder & "Import_SectionType_Duplicates.xml"))
        ' Status 3 sends the same two elements to the Errors file instead.
        StandIn.Load(StandIn.MakeTable("p_obj_sectiontype_import", "Status", {3}))
        types.Import(file, 2)
        Assert.Equal("<Errors><SectionRegion R=""1"" /><SectionRegion R=""2"" /></Errors>", IO.File.ReadAllText(folder & "Import_SectionType_Errors.xml"))
        ' A path that does not exist makes Import raise exactly Exception with the message
        ' "Invalid file format".
        Assert.Equal("Invalid file format", Assert.Throws(Of Exception)(Function() types.Import(file & ".missing")).Message)
    End Sub

    <Fact>
    Public Sub SectionWizard_ExportsMergedImportAndSectionData()
        StandIn.Reset()
        Dim wizard As New Item.SectionWizard("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_sectiontype_search", "SectionTypeID,Name", {1, "UB"}, {2, "UC"}),
                     StandIn.MakeTable("p_obj_sectionlibrary_export", "Xml", {"<SectionLibrary><Region RID=""7""><SectionType Name=""UB""/></Region></SectionLibrary>"}),
                     StandIn.MakeTable("p_obj_sectionlibrary_import", "Result", {True}),
                     StandIn.MakeTable("p_obj_sectionwizard_process", "Changed", {3}))
        ' Export is expected to search section types, call the library export once for each of the
        ' two found, and merge the results under one root.
        Dim exported = wizard.Export()
        Dim merged As New XmlDocument()
        merged.LoadXml(exported)
        ' Both exports return Region RID 7, and the merge keeps one Region with both SectionType
        ' children instead of two Regions.
        Assert.Equal(2, merged.SelectNodes("/root/SectionLibrary/Region[@RID='7']/SectionType").Count)
        Assert.Equal(1, merged.SelectNodes("/root/SectionLibrary/Region").Count)
        ' The library export runs once per search row, and its last call carries the second ID, 2.
        Assert.Equal({"p_obj_sectiontype_search", "p_obj_sectionlibrary_export", "p_obj_sectionlibrary_export"}, StandIn.Procedures())
        Assert.Equal("2", StandIn.Sent("p_obj_sectionlibrary_export")("@SectionTypeID"))

        Dim file = ImportFile("<SectionLibrary><Region RID=""7""/></SectionLibrary>")
        Assert.True(wizard.Import(file))
        ' Import wraps the file's content in a Root element before sending it.
        Assert.Equal("<Root><SectionLibrary><Region RID=""7"" /></SectionLibrary></Root>", StandIn.Sent("p_obj_sectionlibrary_import")("@XML"))
        ' Two result sets keep the default names Table and Table1, while four result sets get
        ' domain names, so naming depends on how many sets come back.
        Assert.Equal("Table,Table1", Names(DataWith(wizard, 2)))
        Assert.Equal("SectionType,SectionTypeGrade,Section,SectionGrade", Names(DataWith(wizard, 4)))
        Assert.Equal("7", StandIn.Sent("p_obj_sectionwizard_get_all_data")("@RegionID"))
        Assert.Equal(3, wizard.UpdateAllSectionData("<Updated/>", True, False).Tables(0).Rows(0)(0))
        Dim sent = StandIn.Sent("p_obj_sectionwizard_process")
        ' The two booleans arrive as "1" and "0".
        Assert.Equal({"<Updated/>", "1", "0"}, Values(sent, "@UpdatedData", "@ApplyMaskToNewData", "@RemoveEmptyParents"))
    End Sub

    Private Shared Function DataWith(wizard As Item.SectionWizard, count As Integer) As DataSet
        Dim p = "p_obj_sectionwizard_get_all_data"
        ' Builds count tables named p, p_2 and onward, each holding only its own index, for a
        ' single GetAllSectionData call.
        StandIn.Load(Enumerable.Range(1, count).Select(Function(i) StandIn.MakeTable(p & If(i = 1, "", "_" & i), "ID", {i})).ToArray())
        Return wizard.GetAllSectionData(7)
    End Function
End Class
