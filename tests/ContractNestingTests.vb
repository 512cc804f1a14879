''' <summary>CON nesting jobs: nest results, wizards, manual cutting and uncutting.</summary>
Partial Public Class ContractTests
    ''' <summary>
    ''' This parses the XML a class posted back into tables, so checks can look at the table names,
    ''' columns and values actually sent.
    ''' </summary>
    Private Shared Function ReadSent(xml As String) As DataSet
        Dim data As New DataSet()
        data.ReadXml(New IO.StringReader(xml))
        Return data
    End Function

    ''' <summary>
    ''' Values come back as strings in row order, and a DBNull value becomes an empty string through
    ''' ToString.
    ''' </summary>
    Private Shared Function Column(table As DataTable, name As String) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()).ToArray()
    End Function

    ''' <summary>Nest results as the nesting screen hands them to ContractNestingSave.</summary>
    Private Shared Function NestResults() As DataSet
        ' There are two stock bars, 7 and 5, each with a zero unit price and a supplier price.
        ' Only the first carries a cutting-plan drawing, so exactly one upload is expected.
        Dim covered = T("CoveredAvailableLength", "StockID,LinkID,ItemID,AvailableLengthsID,Accept,UnitPrice,SupplierUnitPrice,Item,Cost,Weight,Area,PurchaseOrder,Source,SourceType,WasteDivider,YardReference,TrackingNumber,CastReference,CEMark,CuttingPlanDXF,OffcutDXF",
            {7, 1, 20, 30, False, 0.0, 4.5, "UB", 1.0, 1.0, 1.0, "", "", "", 1, "", "", "", "", "dxf-a", Nothing},
            {5, 2, 21, 31, False, 0.0, 6.5, "UC", 1.0, 1.0, 1.0, "", "", "", 1, "", "", "", "", Nothing, Nothing})
        ' This grouped table accepts LinkID 1 only. LinkID 2 has no grouped row.
        Dim grouped = T("GroupedCoveredAvailableLength", "LinkID,Accept", {1, True})
        Dim data = Ds(covered, grouped,
            T("CoveredMarkItem", "ItemID,StockID,AvailableLengthsID,ItemGroupID,Contract,Drawing,ParentMark,Mark,MarkItem,Quantity,Phase,Lot,ItemTypeID,ItemListingID",
              {20, 7, 30, 1, "C", "D", "P", "M1", "M1a", 1, "1", "1", 1, 100}, {21, 5, 31, 1, "C", "D", "P", "M2", "M2a", 1, "1", "1", 1, 101}),
            T("GroupedCoveredMarkItem", "X", {1}),
            T("UnCoveredMarkItem", "Contract,Drawing,ParentMark,Mark,MarkItem,Phase,Lot,Item,ItemTypeID,ItemListingID,Quantity", {"C", "D", "P", "M3", "M3a", "1", "1", "UB", 1, 102, 2}),
            T("GroupedUnCoveredMarkItem", "X", {1}),
            T("RollingReferences", "Reference", {"R1"}))
        ' The relation is added with constraints off, because covered LinkID 2 has no grouped
        ' parent and a constrained relation would reject it.
        data.Relations.Add("ItemSource", grouped.Columns("LinkID"), covered.Columns("LinkID"), False)
        Return data
    End Function

    ''' <summary>
    ''' The arguments that vary between tests are the source flag, material source, delivery address
    ''' and date. Everything else is fixed.
    ''' </summary>
    Private Shared Function SaveNest(source As Byte, materialSource As Byte, deliveryAddressID As Integer, deliveryDate As Date?, results As DataSet) As DataSet
        Dim nesting As New ContractManagement.ContractNesting("tester", StandIn.Url)
        Return nesting.ContractNestingSave(results, Ds(T("Settings", "Name,MillsValueChanged,NestingID,CreatePO", {"Default", False, 4, True})),
            Ds(T("RequiredItems", "ItemID", {20}), T("ItemSource", "SourceID", {1}), T("ItemLengths", "Length", {6000.0})),
            5, 6, materialSource, True, 1, True, False, True, "Nest A", "first", 3, 1, source, True, False, "3,7", 9, deliveryAddressID, deliveryDate,
            True, False, "dxf", False, 1, True, False)
    End Function

    ' CON-12
    <Fact>
    Public Sub NestResults_SaveRetrievePricesShapesOffcuts()
        StandIn.Reset()
        ' The drawing upload answers ID 11, which the saved bar must carry instead of the drawing
        ' text.
        Answers(N & "upload_dxf", T("", "ID", {11}))
        ' Three answered tables, with source 3, come back named PurchaseOrders, SalesOrder and
        ' NestingResult.
        Answers(N & "Save", T("", "PurchaseOrderID", {1}), T("", "SalesOrderID", {2}), T("", "NestingResultID", {3}))
        Dim results = NestResults()
        Dim saved = SaveNest(3, 2, 0, Nothing, results)
        Assert.Equal({"PurchaseOrders", "SalesOrder", "NestingResult"}, saved.Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
        Assert.Equal("dxf-a", Sent(N & "upload_dxf")("@DxfFile"))
        Dim xml = Sent(N & "Save")("@XML")
        Dim posted = ReadSent(xml)
        Dim lengths = posted.Tables("CoveredAvailableLength")
        ' Stock IDs 7 and 5 are expected to go out as 8 and 9. The covered mark items expect the
        ' same 8 and 9, so both tables keep pointing at the same bars.
        Assert.Equal({"8", "9"}, Column(lengths, "StockID"))
        ' Both covered rows start with Accept False. LinkID 1 takes True from its grouped parent,
        ' while LinkID 2 has no parent and stays false.
        Assert.Equal({"true", "false"}, Column(lengths, "Accept"))
        ' The zero unit prices are replaced by the supplier prices, 4.5 and 6.5.
        Assert.Equal({"4.5", "6.5"}, Column(lengths, "UnitPrice"))
        Assert.Equal("11", lengths.Rows(0)("uploadCuttingPlanDXF_Id"))
        ' After a successful upload, the raw drawing text must not appear anywhere in the posted
        ' XML.
        Assert.DoesNotContain("dxf-a", xml)
        Assert.False(lengths.Columns.Contains("Item"))
        Assert.Equal({"8", "9"}, Column(posted.Tables("CoveredMarkItem"), "StockID"))
        ' Each covered mark item's ItemListingID, 100 and 101, reappears as
        ' ContractMarkPhaseLotItemID.
        Assert.Equal({"100", "101"}, Column(posted.Tables("CoveredMarkItem"), "ContractMarkPhaseLotItemID"))
        Assert.False(posted.Tables("UnCoveredMarkItem").Columns.Contains("Mark"))
        Assert.False(posted.Tables.Contains("GroupedCoveredAvailableLength"))
        Dim options = posted.Tables("NestingOptions").Rows(0)
        ' The options row combines the nest name, the facility 9 and the batch 5 from the
        ' arguments with CreatePO taken from the settings row. The settings Name column is
        ' dropped.
        Assert.Equal({"Nest A", "9", "5", "true"}, {options("SavedNestName"), options("POFacilityID"), options("ContractBatchID"), options("CreatePO")})
        Assert.Contains("R1", options("RollingReferences").ToString())
        Assert.False(posted.Tables("NestingOptions").Columns.Contains("Name"))
        ' The three tables of required data follow the five result tables, in their original
        ' order.
        Assert.Equal({"RequiredItems", "ItemSource", "ItemLengths"}, posted.Tables.Cast(Of DataTable).Skip(5).Take(3).Select(Function(x) x.TableName))
        ' The location list "3,7" is expected as XML in which 7 appears as an InventoryLocationID.
        Assert.Contains("<InventoryLocationID>7</InventoryLocationID>", Sent(N & "Save")("@InventoryLocations"))
        ' The caller's results keep their original stock IDs and grouped table, so all reshaping
        ' must happen on a copy.
        Assert.Equal(7, results.Tables("CoveredAvailableLength").Rows(0)("StockID"))
        Assert.True(results.Tables.Contains("GroupedCoveredAvailableLength"))

        Dim tables As New List(Of DataTable)
        ' Thirteen single-column tables are built. The seventh is then replaced by a row holding
        ' the inventory-location XML.
        For i = 0 To 12
            tables.Add(T("", "N", {i}))
        Next
        tables(6) = T("", "NestingID,InventoryLocations", {1, "<NewDataSet><InventoryLocations><InventoryLocationID>3</InventoryLocationID></InventoryLocations><InventoryLocations><InventoryLocationID>7</InventoryLocationID></InventoryLocations></NewDataSet>"})
        Answers(N & "getbyid", tables.ToArray())
        Dim nesting As New ContractManagement.ContractNesting("tester", StandIn.Url)
        Dim retrieved = nesting.ContractNestingRetrieve(4)
        ' The retrieve returns fourteen tables, the thirteen answered plus InventoryLocations at
        ' index 13. That last table is parsed from the XML and holds the two locations.
        Assert.Equal({"RequiredItems", "Messages", "PrelimMapping", "InventoryLocations"}, {retrieved.Tables(0).TableName, retrieved.Tables(11).TableName, retrieved.Tables(12).TableName, retrieved.Tables(13).TableName})
        Assert.Equal(2, retrieved.Tables("InventoryLocations").Rows.Count)
        Assert.Equal("4", Sent(N & "getbyid")("@id"))

        Answers(N & "UpdatePrices", T("", "Price", {1.5}, {2.5}))
        Assert.Equal(2, nesting.UpdatePrices(Ds(T("Items", "ItemID", {1})), 3).Tables(0).Rows.Count)
        Assert.Equal({"3", "2"}, SentValues(N & "UpdatePrices", "@Mode", "@ListingTypeID"))
        Answers(N & "get_weldedbar_priceunit", T("", "PriceUnitID", {2}))
        Dim welded = T("WeldedBars", "PriceUnitID,Length,Weight,Area,Cost,ContractCurrencyID,SupplierCurrencyID,Name", {1, 6.0, 2.0, 1.0, 9.0, 1, 2, "bar"}, {2, 3.0, 1.0, 0.5, 4.0, 1, 2, "bar2"})
        Assert.Equal(2, nesting.GetWeldedBarPriceUnit(welded, 1).Tables(0).Rows(0)(0))
        ' The welded bars are posted as SourceItems with one row per bar, and the Name column is
        ' removed.
        Dim units = ReadSent(Sent(N & "get_weldedbar_priceunit")("@XML")).Tables("SourceItems")
        Assert.Equal(2, units.Rows.Count)
        Assert.False(units.Columns.Contains("Name"))
        Answers("p_obj_nesting_getshapedata", T("", "Shape", {"s"}))
        Dim shapes = Ds(T("Ids", "NestingResultItemDesignID", {1}, {2}))
        ' The shape lookup returns the answered table and posts the IDs under
        ' NestingResultItemDesign.
        Assert.Equal("s", nesting.GetNestedShapeData(shapes).Tables(0).Rows(0)(0))
        Assert.Contains("<NestingResultItemDesign>", Sent("p_obj_nesting_getshapedata")("@XML"))
        Answers(N & "get_offcut_markitems", T("", "MarkItemID", {1}, {2}))
        Assert.Equal(2, nesting.GetSavedNestOffcutBarMarkItems(4, 3, True).Tables(0).Rows.Count)
        ' The saved-nest overload sends its first argument as @NewNestingResultID, and its True as
        ' @IncludeCAM "1".
        Assert.Equal({"4", "1"}, SentValues(N & "get_offcut_markitems", "@NewNestingResultID", "@IncludeCAM"))
        nesting.GetOffcutBarMarkItems("5,6", 3, False, True)
        ' The list overload passes the allocation IDs through unchanged, and its last True appears
        ' as @DisplayInstances "1".
        Assert.Equal({"5,6", "1"}, SentValues(N & "get_offcut_markitems", "@NestingResultAllocationIDs", "@DisplayInstances"))
    End Sub

    ' CON-12 rule: an estimate nest keeps its mark columns and goes to the estimate procedure; a
    ' failed drawing upload keeps the drawing text; delivery values are set when given.
    <Fact>
    Public Sub NestResults_EstimateSaveKeepsColumnsAndFailedUploadKeepsDrawing()
        StandIn.Reset()
        ' This makes the drawing upload fail, so the save must go ahead without an uploaded ID.
        StandIn.Load(T("stub_errors", "Procedure,Message", {N & "upload_dxf", "disk full"}))
        Answers("p_obj_estimate_nesting_save", T("", "PurchaseOrderID", {1}), T("", "NestingResultID", {3}))
        ' Source 1 routes the save to the estimate procedure. With two answered tables, the second
        ' is named NestingResult because there is no sales order.
        Dim saved = SaveNest(1, 1, 4, #2026-12-01#, NestResults())
        Assert.Equal("NestingResult", saved.Tables(1).TableName)
        Dim posted = ReadSent(Sent("p_obj_estimate_nesting_save")("@XML"))
        ' After the failed upload, the cutting-plan text stays on the posted bar.
        Assert.Equal("dxf-a", posted.Tables("CoveredAvailableLength").Rows(0)("CuttingPlanDXF"))
        Assert.Equal({"M1", "M2"}, Column(posted.Tables("CoveredMarkItem"), "Mark"))
        ' Unlike the contract save, the estimate save keeps Mark and ItemListingID instead of
        ' moving the ID into ContractMarkPhaseLotItemID.
        Assert.Equal({"100", "101"}, Column(posted.Tables("CoveredMarkItem"), "ItemListingID"))
        Dim options = posted.Tables("NestingOptions").Rows(0)
        ' The given delivery address and date are written into the options row.
        Assert.Equal("4", options("DeliveryAddressID"))
        Assert.StartsWith("2026-12-01", options("DeliveryDate").ToString())
        ' Rolling references must either be absent here or be null.
        Assert.False(posted.Tables("NestingOptions").Columns.Contains("RollingReferences") AndAlso Not IsDBNull(options("RollingReferences")))
    End Sub

    ''' <summary>
    ''' This builds count tables, each with a single row holding its index. A caller can then check
    ''' table names by position.
    ''' </summary>
    Private Shared Function Numbered(count As Integer) As DataTable()
        Return Enumerable.Range(0, count).Select(Function(i) T("", "N", {i})).ToArray()
    End Function

    ' CON-13
    <Fact>
    Public Sub NestingWizards_WizardsAndAllocateAndOrder()
        StandIn.Reset()
        Dim source = Ds(T("SourceItems", "ItemID", {1}, {2}))
        Dim facilities = T("Sites", "FacilityID", {1}, {2})
        Answers(N & "getcustomerwizard", Numbered(7))
        Answers(N & "allocate_and_order", T("", "Result", {"ok"}))
        Dim customer As New ContractManagement.Customer.ContractNesting("tester", StandIn.Url)
        ' Seven answered tables let the seventh be checked for its AlternateItems name.
        Assert.Equal("AlternateItems", customer.GetCustomerWizard(source, "3,4", 5, 1, 1, True, False, False, facilities, 2, "3,7", 1, 2, 3, 4, 5, 6, True, 8).Tables(6).TableName)
        Dim args = Sent(N & "getcustomerwizard")
        ' The five checked parameters include @MaterialSource "4" and @ContractCurrencyID "8" from
        ' the last argument.
        Assert.Equal({"3,4", "4", "2", "1", "8"}, Pick(args, "@ContractIDs", "@MaterialSource", "@PrelimAllocations", "@DisplayInstance", "@ContractCurrencyID"))
        Assert.Contains("<Facilities>", args("@Facilities"))
        ' The facilities go out wrapped in Facilities elements, but the caller's table keeps its
        ' name Sites.
        Assert.Equal("Sites", facilities.TableName)
        Assert.Equal("ok", customer.AllocateandOrder(4, source, True, False, True, 2).Tables(0).Rows(0)(0))
        args = Sent(N & "allocate_and_order")
        ' The Boolean flags go out as 1, 0, 1 and the mode as 2.
        Assert.Equal({"1", "0", "1", "2"}, Pick(args, "@CreatePO", "@AutoReleasePO", "@AllocateStock", "@Mode"))

        Answers(N & "getdetailedwizard", Numbered(9))
        Dim detailed As New ContractManagement.Detailed.ContractDetailedNesting("tester", StandIn.Url)
        ' Nine answered tables let the last two be checked for their mapping names.
        Dim wizard = detailed.GetDetailedWizard(source, "3,4", 5, 2, True, 1, True, False, True, True, facilities, 2, "3,7", 1, 2, 3, 4, 5, 6, 4, False, 8, True, False)
        Assert.Equal({"PrelimMapping", "LengthsMapping"}, {wizard.Tables(7).TableName, wizard.Tables(8).TableName})
        args = Sent(N & "getdetailedwizard")
        Assert.Equal({"2", "1", "0", "4", "1"}, Pick(args, "@MaterialSource", "@PrelimAllocations", "@DisplayInstance", "@ProductionWorkstationID", "@TheoreticalOffcuts"))
        Assert.Contains("<InventoryLocationID>7</InventoryLocationID>", args("@InventoryLocations"))
        detailed.GetDetailedWizard(source, "3,4", 5, 2, True, 1, True, False, True, True, facilities, 2, "", 1, 2, 3, 4, 5, 6, 4, False, 8, True, False)
        ' An empty location list still sends @InventoryLocations, but with no location elements.
        Assert.DoesNotContain("<InventoryLocationID>", Sent(N & "getdetailedwizard")("@InventoryLocations"))
        Assert.Equal("Cutting Plans", detailed.GetDetailedWizard_Old(source, 3, True, False, True, False, True, True, 0).Tables(8).TableName)
        ' The old wizard sends no @BatchID and names its ninth table Cutting Plans.
        Assert.False(Sent(N & "getdetailedwizard").ContainsKey("@BatchID"))
        detailed.AllocateandOrder(4, source, False, True, False)
        Assert.Equal({"0", "1"}, SentValues(N & "allocate_and_order", "@CreatePO", "@AutoReleasePO"))

        Answers(N & "getprelimwizard", Numbered(7))
        Answers(N & "getprelimwizard_Old", Numbered(7))
        Dim prelim As New ContractManagement.Preliminary.ContractNesting("tester", StandIn.Url)
        ' Seven tables are answered, and the fifth is expected back as SourceItems.
        Assert.Equal("SourceItems", prelim.GetPrelimWizard(source, "3", 5, 2, 1, True, False, False, facilities, 2, "3,7", 1, 2, 3, 4, 5, 6, True, 8, False, True).Tables(4).TableName)
        args = Sent(N & "getprelimwizard")
        Assert.Equal({"4", "1", "1", "1"}, Pick(args, "@MaterialSource", "@PrelimAllocations", "@DisplayInstance", "@ContractOffcutsOnly"))
        ' The old preliminary wizard names its seventh table Price Unit and sends @GetMills "1".
        Assert.Equal("Price Unit", prelim.GetPrelimWizard_Old(source, 3, True, False, True, False).Tables(6).TableName)
        Assert.Equal("1", Sent(N & "getprelimwizard_Old")("@GetMills"))
        prelim.AllocateandOrder(4, source, True, True, True)
        Assert.Equal("1", Sent(N & "allocate_and_order")("@AllocateStock"))
    End Sub

    ' CON-13 rule: the inventory lookup must be a list of integers, checked before any call.
    <Fact>
    Public Sub NestingWizards_BadInventoryListFailsBeforeTheCall()
        StandIn.Reset()
        Dim prelim As New ContractManagement.Preliminary.ContractNesting("tester", StandIn.Url)
        ' The entry "x" in the location list cannot be converted to an integer, so the wizard
        ' throws before any call is recorded.
        Assert.ThrowsAny(Of InvalidCastException)(Function() prelim.GetPrelimWizard(Ds(T("S", "A", {1})), "3", 5, 2, 1, True, False, True, T("F", "A", {1}), 2, "3,x,7", 1, 2, 3, 4, 5, 6, True, 8, False, True))
        Assert.Empty(StandIn.Procedures())
    End Sub

    ' CON-14
    <Fact>
    Public Sub ManualCutting_GetInsertUpdateDeleteUncut()
        StandIn.Reset()
        Dim cut As New ContractManagement.ContractManualCutting("tester", StandIn.Url)
        Dim items = Ds(T("Items", "ItemID", {20}, {21}))
        Answers(N & "manualcut_getbyid", Numbered(5))
        ' The detailed source type makes the read send @IsDetailed "1" alongside the listing, item
        ' and session.
        Assert.Equal("ItemListing", cut.GetByID(ContractManagement.ContractManualCutting.enuNestSourceType.DetailListing, 4, 20, items, 1, "S1").Tables(4).TableName)
        Dim args = Sent(N & "manualcut_getbyid")
        Assert.Equal({"4", "20", "S1", "1"}, Pick(args, "@id", "@ItemID", "@SessionID", "@IsDetailed"))
        ' The named sequence argument becomes @ReqSequenceID 12. No link ID is given, so
        ' @NewLinkID is left out.
        cut.Insert("S1", 20, 6, items, True, 1, pSequenceID:=12)
        args = Sent(N & "manualcut_insert")
        Assert.Equal({"12", "1", "6"}, Pick(args, "@ReqSequenceID", "@IgnoreChecks", "@NestResultID"))
        Assert.False(args.ContainsKey("@NewLinkID"))
        ' The preliminary source type sends @IsDetailed "0", and the True argument sends @Cancel
        ' "1".
        cut.Update(ContractManagement.ContractManualCutting.enuNestSourceType.PrelimListing, "S1", 20, 6, True, 1)
        Assert.Equal({"1", "0"}, SentValues(N & "manualcut_update", "@Cancel", "@IsDetailed"))
        ' A stock ID of 0 is still sent. Without an allocation ID, that parameter is left out.
        cut.Delete("S1", False, 1, pStockID:=0)
        args = Sent(N & "manualcut_deletebyid")
        Assert.Equal({"0", "0"}, Pick(args, "@StockID", "@IgnoreChecks"))
        Assert.False(args.ContainsKey("@NestingResultAllocationID"))
        Answers(N & "manualcut_getuncut", Numbered(4))
        ' Four answered tables let the last be checked for its Items name.
        Assert.Equal("Items", cut.GetUncut(ContractManagement.ContractManualCutting.enuNestSourceType.DetailListing, items, 1).Tables(3).TableName)
        Answers(N & "manualcut_getuncutresults", T("", "NestingResultAllocationID", {31}, {32}))
        cut.UpdateUncut(ContractManagement.ContractManualCutting.enuNestSourceType.DetailListing, items, 20, "S1", 1)
        ' After the reset, the five earlier calls run first: read, insert, update, delete and
        ' uncut read. UpdateUncut must then call the results read and the uncut procedure, in that
        ' order.
        Assert.Equal({N & "manualcut_getuncutresults", N & "uncut"}, StandIn.Procedures().Skip(5))
        ' The second call posts the allocation IDs from the first call's answer, so 32 must appear
        ' in its XML.
        Assert.Contains("<NestingResultAllocationID>32</NestingResultAllocationID>", Sent(N & "uncut")("@XML"))
    End Sub

    ' CON-14 rule: a failing second call of UpdateUncut surfaces, after the first has run.
    <Fact>
    Public Sub ManualCutting_UncutFailureSurfacesAfterTheFirstCall()
        StandIn.Reset()
        ' This makes only the uncut procedure fail, so the first call runs before the error
        ' surfaces.
        StandIn.Load(T("stub_errors", "Procedure,Message", {N & "uncut", "bar issued"}))
        Dim cut As New ContractManagement.ContractManualCutting("tester", StandIn.Url)
        Dim failure = Assert.ThrowsAny(Of Exception)(Sub() cut.UpdateUncut(ContractManagement.ContractManualCutting.enuNestSourceType.PrelimListing, Ds(T("I", "A", {1})), 20, "S1", 1))
        Assert.Contains("bar issued", failure.Message)
        ' Both procedures are recorded, which proves the failure came from the second call and not
        ' from a check made earlier.
        Assert.Equal({N & "manualcut_getuncutresults", N & "uncut"}, StandIn.Procedures())
        Assert.Equal("0", Sent(N & "manualcut_getuncutresults")("@IsDetailed"))
    End Sub

    Private Shared Sub LoadCuttingPlans()
        ' Allocation 10 has quantity 1 and allocation 11 has quantity 2. Item listings 1 and 2
        ' link to them, and item listing 3 points at the unknown allocation 99.
        Answers(N & "uncutting_getcuttingplans",
            T("", "NestingResultAllocationID,Quantity,Length", {10, 1, 6000.0}, {11, 2, 5000.0}),
            T("", "NestingResultItemListingID,NestingResultAllocationID", {1, 10}, {2, 11}, {3, 99}),
            T("", "NestingResultID", {4}), T("", "ItemID", {20}))
    End Sub

    ' CON-15
    <Fact>
    Public Sub UncutNests_GetCuttingPlansAndUncut()
        StandIn.Reset()
        LoadCuttingPlans()
        Dim uncut As New ContractManagement.ContractNestingUnCut("tester", StandIn.Url)
        ' Row 0 has no lot-item ID, so the key falls to SequenceID. TransactionID is sent as well,
        ' and CuttingPlanID and Name are dropped.
        Dim source = Ds(T("Picked", "ContractMarkPhaseLotItemID,SequenceID,CuttingPlanID,TransactionID,Name", {Nothing, 12, 7, 3, "a"}, {5, 13, 8, 4, "b"}))
        Dim plans = uncut.GetCuttingPlans(source)
        Dim posted = ReadSent(Sent(N & "uncutting_getcuttingplans")("@XML")).Tables("Table")
        Assert.Equal({"SequenceID", "TransactionID"}, posted.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The caller's source table still has all five columns after the reduced copy has been
        ' posted.
        Assert.Equal(5, source.Tables(0).Columns.Count)
        Assert.Equal({"NestingResultAllocation", "NestingResultItemListing", "NestingResult", "ItemProperties"}, plans.Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
        ' Each allocation gains an Uncut column that starts false.
        Assert.Equal({False, False}, plans.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Uncut"))))
        ' Allocation 11 has one item listing, 2. Item listing 3 has no parent, so the relation
        ' must tolerate it.
        Assert.Single(plans.Tables(0).Rows(1).GetChildRows("ItemSource"))

        plans.Tables(0).Rows(0)("Uncut") = True
        plans.Tables(0).Rows(1)("Uncut") = True
        ' The required data describes bar 11's saw waste and its item on the bar, which the
        ' part-cut XML draws on.
        Dim required = Ds(T("StockListing", "AvailableLengthsID,SawWasteLength,Grade", {11, 5.0, "S355"}),
                          T("ItemListing", "AvailableLengthsID,ItemListingID,SequenceOnBar,Mark", {11, 2, 1, "M1"}))
        uncut.Uncut(plans, required, 1, 2, True, False, True, 3)
        Dim args = Sent(N & "uncutting_uncut")
        ' The flags go out in order as 1, 2, 1, 0, 1, 3, with the Booleans written as 1 or 0.
        Assert.Equal({"1", "2", "1", "0", "1", "3"}, Pick(args, "@RecoveryOption", "@RecoverCompleteBar", "@UnIssueMarkItems", "@RemoveFromReleasedOrder", "@ForceUnIssuePartCut", "@SheetRecoveryOption"))
        Dim complete = ReadSent(args("@CompleteCutBars")).Tables("NestingResultAllocation")
        ' Although both allocations are marked uncut, only 10 is expected in the complete-cut
        ' list, carrying just its ID and quantity.
        Assert.Equal({"10"}, Column(complete, "NestingResultAllocationID"))
        Assert.Equal({"NestingResultAllocationID", "Quantity"}, complete.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Dim part = ReadSent(args("@PartCutBars"))
        ' The part-cut tables gain NestingResultAllocationID. The stock table is reduced to saw
        ' waste, and the item table to the item-listing ID and position on the bar.
        Assert.Equal({"NestingResultAllocationID", "SawWasteLength"}, part.Tables("StockListing").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"NestingResultAllocationID", "NestingResultItemListingID", "SequenceOnBar"}, part.Tables("ItemListing").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The caller's required tables keep their three columns, so the reshaping works on copies.
        Assert.Equal(3, required.Tables("StockListing").Columns.Count)
    End Sub

    ' CON-15 rule: the ID is picked from row 0 in a fixed order; with no ID value, or no rows, every column goes.
    <Fact>
    Public Sub UncutNests_KeyPickOrderAndFallbacks()
        StandIn.Reset()
        LoadCuttingPlans()
        Dim uncut As New ContractManagement.ContractNestingUnCut("tester", StandIn.Url)
        ' The lambda runs the plan read on a source and returns the column names found in the
        ' posted table, so each case below is a single line.
        Dim sentColumns = Function(source As DataSet) As String()
                              uncut.GetCuttingPlans(source)
                              Dim xml = Sent(N & "uncutting_getcuttingplans")("@XML")
                              Return ReadSent(xml).Tables("Table").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
                          End Function
        ' Row 0 has a lot-item ID, so that column is chosen and ContractBundleID travels with it.
        Assert.Equal({"ContractMarkPhaseLotItemID", "ContractBundleID"}, sentColumns(Ds(T("A", "ContractMarkPhaseLotItemID,SequenceID,ContractBundleID,Name", {5, 12, 2, "a"}))))
        ' SequenceID and MarkItemID are empty in row 0, so the pick moves on to ItemReservationID,
        ' which is sent alone.
        Assert.Equal({"ItemReservationID"}, sentColumns(Ds(T("A", "SequenceID,MarkItemID,ItemReservationID,Name", {Nothing, Nothing, 9, "a"}))))
        ' Row 0's SequenceID is empty, and no later key column exists, so every column is sent.
        Assert.Equal({"Name", "SequenceID"}, sentColumns(Ds(T("A", "Name,SequenceID", {"a", Nothing}, {"b", 4}))))
    End Sub
End Class
