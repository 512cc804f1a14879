''' <summary>CON detailed-listing jobs: CAD import, reports, edits, marks, drawings and CAM.</summary>
Partial Public Class ContractTests
    ''' <summary>
    ''' Procedure names in these tests are built by appending suffixes to this prefix; TrimEnd
    ''' removes only the final underscore to give the bare listing name.
    ''' </summary>
    Private Const D As String = "p_obj_contract_detailedlisting_"

    ' CON-18
    <Fact>
    Public Sub DetailedListing_CrudCadImportAndRevisions()
        Dim listing As New ContractManagement.Detailed.ContractListing("tester", StandIn.Url)
        ' The CRUD pass receives the bare prefix, three expected table names and the six
        ' operations; everything after it runs on a fresh recording.
        Crud(listing, D.TrimEnd("_"c), "ContractListing,ContractListing_Meta,ContractListing", "insert,update,delete,search,getbyid,deletebyid")

        ' The reset matters for the ordered check further down. After it, exactly five calls come
        ' before the mark load: the parse, two reads, the delete and the revalidation. Skip(5)
        ' depends on that count.
        StandIn.Reset()
        ' The parse answer is two tables. The first row of the first gives the returned ID 9, and
        ' the second carries the warning text that the ByRef argument must bring back.
        Answers(D & "cadlisting_parse", T("", "ContractListingID", {9}), T("", "WarningMessage", {"2 marks renamed"}))
        ' Three unnamed tables come back. The listing is expected to rename them, so the second
        ' one surfaces as ContractDetailedCADListing_Meta.
        Answers(D & "cadlisting_get", Numbered(3))
        Answers(D & "cadlisting_load_markitems", T("", "MarkItemID", {1}, {2}))
        Answers(D & "cadlisting_load_update_totals", T("", "BatchID", {14}))
        Answers(D & "cadlisting_revised_items_get_prepare", T("", "ID", {2}))
        Answers("p_obj_userfield_get", T("", "String1Label"))
        Dim items = Ds(T("CADListing", "Mark", {"A1"}, {"A2"}))
        Dim warning = ""
        Assert.Equal(9, listing.CADListingParse(items, 3, 4, "g", warning))
        Assert.Equal("2 marks renamed", warning)
        Assert.Equal("ContractDetailedCADListing_Meta", listing.CADListingGet(3, "g").Tables(1).TableName)
        ' With the trailing True, the same procedure is expected to produce the integer 0 instead
        ' of a data set.
        Assert.Equal(0, listing.CADListingGet(3, "g", True))
        listing.CADListingDelete("g", 5, True)
        ' The Boolean True for the "new" flag reaches the procedure as the text "1", beside the ID
        ' 5.
        Assert.Equal({"5", "1"}, SentValues(D & "cadlisting_delete", "@ID", "@New"))
        listing.CADListingRevalidateMarks("g", 3, items, True, Nothing)
        ' The revalidation posts the mark rows as XML, so the second mark, A2, must appear as an
        ' element.
        Assert.Contains("<Mark>A2</Mark>", Sent(D & "cadlisting_revalidatemark")("@XML"))
        ' The database object goes in by reference. The NotSame check proves the mark load swaps
        ' it for another instance, and every later call receives that replacement.
        Dim first As New Support.Database("p_first", StandIn.Url)
        Dim db = first
        listing.CADListingLoadMarks(3, "g", Nothing, False, False, False, False, 1, db)
        Assert.NotSame(first, db)
        ' With Nothing in place of revision data, the load must leave out the @XML parameter
        ' entirely rather than send an empty document.
        Assert.False(Sent(D & "cadlisting_load_marks").ContainsKey("@XML"))
        ' A single table answered for the mark-item load is renamed SourceItems. The second test
        ' shows that several tables keep their default names.
        Assert.Equal("SourceItems", listing.CADListingLoadMarkItems(3, "g", True, False, db).Tables(0).TableName)
        listing.CADListingLoadPhaseLots(3, "g", db)
        ' The totals load returns the BatchID from the first answered row, here 14.
        Assert.Equal(14, listing.CADListingLoadUpdateTotals(3, "g", 1, 0, db))
        Assert.Equal(2, listing.CADListingGetRevisions_Prepare(3, "g"))
        listing.CADListingGetRevisions_NewItems(3, "g")
        listing.CADListingGetRevisions_ChangeItems(3, "g")
        listing.CADListingGetRevisions_RemoveItems(3, "g")
        listing.CADListingGetRevisions_Status(3, "g")
        listing.CADListingRemoveMarkItems(3, "g", True, False, db)
        ' This is set just before the revise call, and that call is then expected to send
        ' @PersistCrossReferences as 1.
        listing.CadinterfaceDebugMode = True
        listing.CADListingReviseMarkItems(3, "g", True, True, db)
        ' Every procedure from the mark load through to the revise must appear in exactly this
        ' order. A reordered or extra call shifts the sequence and fails the check.
        Assert.Equal({"load_marks", "load_markitems", "load_phase_lots", "load_update_totals", "revised_items_get_prepare", "revised_items_get_new_items", "revised_items_get_change_items", "revised_items_get_remove_items", "revised_items_get_status_items", "revised_items_remove", "revised_items_revise"}.Select(Function(p) D & "cadlisting_" & p), StandIn.Procedures().Skip(5))
        ' The two Boolean arguments of the remove call map in order to these parameters, giving
        ' True as "1" and False as "0".
        Assert.Equal({"1", "0"}, SentValues(D & "cadlisting_revised_items_remove", "@HoldMarkItems", "@HoldRemovedSiblingMarkItems"))
        Assert.Equal("1", Sent(D & "cadlisting_revised_items_revise")("@PersistCrossReferences"))
        listing.GetUserFields()
        ' User fields are read under a fixed system object name, independent of the listing's own
        ' procedure prefix.
        Assert.Equal("ContractDetailedListing", Sent("p_obj_userfield_get")("@SystemObjectName"))
        Assert.Equal("ContractListingObject", listing.GetDrawings(3).DataSetName)
    End Sub

    ' CON-18 rule: the mark load sends only ignored rows outside the ignored categories, pruned to
    ' two columns; revision results relate work orders; several mark-item sets keep their names.
    <Fact>
    Public Sub DetailedListing_LoadMarksFiltersRowsAndResultsRelate()
        ' The answers below are set up before the listing is created, so the listing sees them on
        ' its first calls.
        StandIn.Reset()
        ' The fourth table holds work orders 1 and 2. The fifth holds items pointing at work
        ' orders 2 and 9. The item for 9 has no parent, so a constrained relation would reject it.
        ' Work order 2 therefore ends with exactly one child.
        Answers(D & "cadlisting_revised_items_get_result_items", T("", "A", {1}), T("", "B", {2}), T("", "C", {3}), T("", "ProductionWorkOrderID", {1}, {2}), T("", "ProductionWorkOrderID,ContractID", {2, 3}, {9, 4}))
        ' Two answered tables here, unlike the single one in the previous test, are expected to
        ' keep the names Table and Table1.
        Answers(D & "cadlisting_load_markitems", T("", "A", {1}), T("", "B", {2}))
        Dim listing As New ContractManagement.Detailed.ContractListing("tester", StandIn.Url)
        Dim db As New Support.Database("p_first", StandIn.Url)
        ' Rows 1 to 3 are marked Ignore with statuses 0, 1 and 2, and row 4 is not ignored. With
        ' only the change flag on, row 2 drops out and row 4 is excluded by Ignore 0. That leaves
        ' IDs 1 and 3.
        Dim revisions = Ds(T("Revisions", "ContractDetailedCADListingID,Ignore,RevisionStatus,Mark", {1, 1, 0, "A"}, {2, 1, 1, "B"}, {3, 1, 2, "C"}, {4, 0, 0, "D"}))
        ' The four flags after the revision data appear in the @Ignore... and
        ' @RemoveInvalidRevisedMarks check as 0, 1, 0, 1.
        listing.CADListingLoadMarks(3, "g", revisions, False, True, False, True, 1, db)
        Dim args = Sent(D & "cadlisting_load_marks")
        Dim posted = ReadSent(args("@XML")).Tables(0)
        Assert.Equal({"1", "3"}, Column(posted, "ContractDetailedCADListingID"))
        ' The posted table is pruned to the ID and Ignore columns, so RevisionStatus and Mark
        ' never reach the procedure.
        Assert.Equal({"ContractDetailedCADListingID", "Ignore"}, posted.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"0", "1", "0", "1"}, Pick(args, "@IgnoreNewItems", "@IgnoreChangeItems", "@IgnoreRemoveItems", "@RemoveInvalidRevisedMarks"))
        ' The filtering must leave the caller's data set with no pending changes.
        Assert.Null(revisions.GetChanges())
        Dim results = listing.CADListingGetRevisions_Results(3, "g")
        ' Row index 1 is work order 2, which links only to the item carrying work order 2.
        Assert.Single(results.Tables("ProductionWorkOrder").Rows(1).GetChildRows("ItemSource"))
        Assert.Equal({"Table", "Table1"}, listing.CADListingLoadMarkItems(3, "g", True, False, db).Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
    End Sub

    ' CON-19
    <Fact>
    Public Sub DetailedReports_EachReadReachesItsProcedure()
        ' Each read below sets its own answer just before it runs, so one reset is enough for the
        ' whole table.
        StandIn.Reset()
        Dim l As New ContractManagement.Detailed.ContractListing("tester", StandIn.Url)
        Dim g = Guid.NewGuid()
        ' Each key is "procedure|parameter=expected value" and maps to the call that should reach
        ' that procedure. GetListingTotals sends @id for an Integer argument and @ContractID for a
        ' Long one. Several procedures appear twice with different parameters, which is why the
        ' answer is set inside the loop.
        Dim reads As New Dictionary(Of String, Func(Of DataSet)) From {
            {D & "get_drawings|@id=3", Function() l.GetDrawings(3)},
            {D & "get_marks|@DisplayBlackFlagInstances=1", Function() l.GetMarks(3, 4, True, False, True)},
            {D & "get_markitems|@MarkGUID=" & g.ToString(), Function() l.GetMarkItems(5, g)},
            {D & "get_all_listed_markitems|@id=3", Function() l.GetAllListedMarkItems(3)},
            {D & "get_totals|@id=3", Function() l.GetListingTotals(3)},
            {D & "get_totals|@ContractID=4", Function() l.GetListingTotals(4L)},
            {D & "get_contractitems|@ItemTypeID=2", Function() l.GetContractItems(3, 2)},
            {D & "marks_at_site|@DisplayInstances=1", Function() l.GetCompletedContractListingInventoryAtSite(3, True)},
            {D & "allocated_items_in_inventory|@DisplayInstances=0", Function() l.GetContractListingAllocatedInventory(3)},
            {D & "cadlisting_get_marks_onhold|@id=3", Function() l.GetMarksOnHold(3)},
            {"p_obj_salesinvoice_getcontractmarks|@id=6", Function() l.GetMarksInvoiced(6)},
            {D & "markitem_at_units|@Type=2", Function() l.GetMarkItemsByUnit(3, 2)},
            {D & "get_marks_on_delivery_notes|@DisplayInstances=0", Function() l.GetMarksBySiteDeliveryNote(3)},
            {D & "marks_at_production_stage|@DisplayInstances=1", Function() l.GetMarksAtProductionStage(3, True)},
            {D & "markitems_at_production_stage|@id=3", Function() l.GetMarkItemsAtProductionStage(3)},
            {D & "marks_at_production_process|@id=3", Function() l.GetMarksAtProductionProcess(3)},
            {D & "markitems_at_production_process|@DisplayInstances=1", Function() l.GetMarkItemsAtProductionProcess(3, True)},
            {D & "get_production_locations|@WorkOrderTypeID=2", Function() l.GetMarksAtProductionLocation(3, True)},
            {D & "get_production_locations|@WorkOrderTypeID=3", Function() l.GetMarkItemsAtProductionLocation(3)},
            {D & "get_document_status|@ListingTypeID=1", Function() l.GetMarksByDocumentDrawingStatus(3)},
            {D & "get_document_status|@ListingTypeID=2", Function() l.GetMarkItemsByDocumentDrawingStatus(3)}}
        For Each read In reads
            ' The key is split twice: first on the bar into procedure and pair, then on the equals
            ' sign into parameter name and expected text.
            Dim procedure = read.Key.Split("|"c)(0), pair = read.Key.Split("|"c)(1).Split("="c)
            Answers(procedure, T("", "ID", {1}, {2}))
            ' Two rows must come back, proving the read returns the answered table rather than
            ' building its own.
            Assert.Equal(2, read.Value.Invoke().Tables(0).Rows.Count)
            ' Last() makes sure this read was the most recent call and that no follow-up procedure
            ' ran after it.
            Assert.Equal(procedure, StandIn.Procedures().Last())
            Assert.Equal(pair(1), Sent(procedure)(pair(0)))
        Next
        ' The short overload names its table Marks and its data set ContractListingObject. The
        ' call is made twice here, once per value.
        Assert.Equal({"Marks", "ContractListingObject"}, {l.GetMarks(3).Tables(0).TableName, l.GetMarks(3).DataSetName})
        ' The short overload must not send @DisplayPhases at all.
        Assert.False(Sent(D & "get_marks").ContainsKey("@DisplayPhases"))
        ' In the second table, two child rows point at MarkItemID 2. Row index 1 of the first
        ' table is that item, so the ChildMarkItems relation yields both of them.
        Answers(D & "get_markitems_all", T("", "MarkItemID", {1}, {2}), T("", "MarkItemID,ChildID", {2, 7}, {2, 8}))
        Dim all = l.GetAllMarkItems(3, 1, 2, 3, 4, "", True, False, True, False)
        Assert.Equal(2, all.Tables("MarkItems").Rows(1).GetChildRows("ChildMarkItems").Length)
        ' An empty section size is left out rather than sent as an empty string.
        Assert.False(Sent(D & "get_markitems_all").ContainsKey("@SectionSize"))
        l.GetAllMarkItems(3, 1, 2, 3, 4, "UB 203", True, False, True, False)
        ' A non-empty section size is sent as given. The third Boolean argument appears as
        ' @ShowCombinedMarkItems "1".
        Assert.Equal({"UB 203", "1"}, SentValues(D & "get_markitems_all", "@SectionSize", "@ShowCombinedMarkItems"))
    End Sub

    ' CON-20
    <Fact>
    Public Sub DetailedEdits_CopyImportCombineSplitBatches()
        StandIn.Reset()
        Answers(D & "copy_drawing_search", T("", "DrawingID", {1}, {2}))
        Answers(D & "import_prelim_search", T("", "SequenceID", {1}))
        Answers(D & "split_markitems_prepare", T("", "Id,MarkItemID", {1, 10}, {2, 11}), T("", "Id,Quantity", {1, 2.0}, {1, 3.0}))
        Answers(D & "get_batches_for_contracts", T("", "BatchID", {1}), T("", "BundleID", {2}))
        Dim l As New ContractManagement.Detailed.ContractListing("tester", StandIn.Url)
        ' The caller's table is named Picked. After the copy it must still carry that name even
        ' though the XML is posted under Drawings.
        Dim drawings = T("Picked", "DrawingID", {1}, {2})
        l.CopyMark(drawings, 4)
        Assert.Contains("<Drawings>", Sent(D & "copy_mark_XML")("@xml"))
        ' The target listing ID 4 travels as text alongside the posted drawings.
        Assert.Equal({"Picked", "4"}, {drawings.TableName, Sent(D & "copy_mark_XML")("@ToContractListingID")})
        Assert.Equal(2, l.CopyDrawingsSearch(3, 4, "D1*").Tables(0).Rows.Count)
        Assert.Equal("D1*", Sent(D & "copy_drawing_search")("@DrawingName"))
        Assert.Equal("ContractListingObject", l.PrelimImportSearch(3, "P1").DataSetName)
        Assert.Equal("P1", Sent(D & "import_prelim_search")("@PrelimMark"))
        Dim sequences = T("Seq", "SequenceID,Mark", {1, "A"}, {2, "B"})
        ' Only SequenceID should survive in the posted table, which is renamed
        ' ContractPrelimMarkSequence. The caller's two-column table stays intact.
        l.PrelimImport(3, sequences)
        Dim posted = ReadSent(Sent(D & "import_prelim")("@XML"))
        Assert.Equal({"1", "2"}, Column(posted.Tables("ContractPrelimMarkSequence"), "SequenceID"))
        Assert.Single(posted.Tables(0).Columns)
        Assert.Equal(2, sequences.Columns.Count)
        ' Grade is dropped from the bars. TotalLength and Mark are dropped from the items, which
        ' keep only the five key and quantity columns.
        l.CombineMarkItems(3, T("Bars", "bId,ContractItemID,TotalLength,Name,Grade", {1, 5, 12000.0, "B1", "S355"}), T("Items", "bId,MarkItemID,PhaseID,LotID,Quantity,TotalLength,Mark", {1, 10, 1, 1, 2, 6000.0, "A"}, {1, 11, 1, 1, 1, 6000.0, "B"}))
        posted = ReadSent(Sent(D & "combine_mark_items")("@XML"))
        Assert.Equal({"bId", "ContractItemID", "TotalLength", "Name"}, posted.Tables("CombinedBars").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"bId", "MarkItemID", "PhaseID", "LotID", "Quantity"}, posted.Tables("CombinedMarkItems").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The answer's first table holds items 1 and 2. The second holds two quantities, both for
        ' Id 1. The first MarkItems row therefore relates to two SplitMarkItems, and the Mark
        ' column is kept out of the sent XML.
        Dim prepared = l.PrepareSplitMarkItem(3, T("M", "MarkID,PhaseID,ContractItemID,Quantity,PhaseQuantity,PhaseSplitQuantity,Mark", {1, 1, 5, 2, 2, 1, "A"}))
        Assert.Equal(2, prepared.Tables("MarkItems").Rows(0).GetChildRows("SplitMarkItems").Length)
        Assert.DoesNotContain("<Mark>", Sent(D & "split_markitems_prepare")("@XML"))
        ' The two tables go out renamed Marks and MarkItems in that order, and the Extra column is
        ' stripped from both.
        l.SplitMarkItems(3, Ds(T("A", "PhaseID,MarkItemID,Quantity,Extra", {1, 10, 1, "x"}), T("B", "PhaseID,MarkItemID,MarkItem,Length,Extra", {1, 10, "A-1", 6000.0, "y"})))
        posted = ReadSent(Sent(D & "split_markitems")("@XML"))
        Assert.Equal({"Marks", "MarkItems"}, posted.Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
        Assert.DoesNotContain("Extra", Sent(D & "split_markitems")("@XML"))
        Dim batches = l.GetBatchesForContracts("3,4")
        ' The two answered tables come back named Batches and Bundles, and the contract list is
        ' passed through unchanged as text.
        Assert.Equal({"Batches", "Bundles"}, batches.Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
        Assert.Equal("3,4", Sent(D & "get_batches_for_contracts")("@contracts"))
    End Sub

    ' CON-20 rule: combined mark items must carry TotalLength; without it nothing is sent.
    <Fact>
    Public Sub DetailedEdits_CombineNeedsTotalLength()
        StandIn.Reset()
        Dim l As New ContractManagement.Detailed.ContractListing("tester", StandIn.Url)
        ' Neither table has TotalLength, so the argument check throws before anything is posted.
        ' The following assertion confirms no procedure ran.
        Assert.Throws(Of ArgumentException)(Sub() l.CombineMarkItems(3, T("Bars", "bId", {1}), T("Items", "bId,MarkItemID", {1, 10})))
        Assert.Empty(StandIn.Procedures())
    End Sub

    ''' <summary>The five status tables of a mark, keyed as GetMarkStatus relates them.</summary>
    Private Shared Function MarkStatus() As DataTable()
        ' The five tables link in a chain: one mark, phases 2 and 3, lot 4 under phase 3, lot item
        ' 5, and purchase orders 6 and 7 under item 5. The relation checks count children against
        ' these links.
        Return {T("", "MarkID", {1}), T("", "ContractMarkPhaseID,MarkID", {2, 1}, {3, 1}), T("", "ContractMarkPhaseLotID,ContractMarkPhaseID", {4, 3}),
                T("", "ContractMarkPhaseLotItemID,ContractMarkPhaseLotID", {5, 4}), T("", "PurchaseOrderID,ContractMarkPhaseLotItemID", {6, 5}, {7, 5})}
    End Function

    ' CON-21
    <Fact>
    Public Sub MarksAndMarkItems_CrudHoldFlagStatusBatch()
        Dim mark As New ContractManagement.Detailed.ContractMark("tester", StandIn.Url)
        Crud(mark, D & "mark", "ContractMark,ContractMark_Meta", "insert,update,delete,getbyid,deletebyid")
        ' Before MarkGUID is assigned, the by-ID read must not send @MarkGUID.
        Assert.False(Sent(D & "mark_getbyid").ContainsKey("@MarkGUID"))
        Dim item As New ContractManagement.Detailed.ContractMarkItem("tester", StandIn.Url)
        Crud(item, D & "markitem", "ContractMarkItem,ContractMarkItem_Meta", "insert,update,delete,getbyid,deletebyid")
        ' By default a mark-item update sends @RecalculateUnits as "1".
        Assert.Equal("1", Sent(D & "markitem_update")("@RecalculateUnits"))
        Crud(New ContractManagement.Detailed.ContractItem("tester", StandIn.Url), D & "contractitem", "ContractItem,ContractItem_Meta", "getbyid")

        StandIn.Reset()
        Dim g = Guid.NewGuid()
        ' Once the GUID is set, the next by-ID read is expected to send it beside
        ' @CancelRecentlyUsed "1".
        mark.MarkGUID = g
        ' Six answered tables let the fifth be checked for its ContractRevision name.
        Answers(D & "mark_getbyid", Numbered(6))
        Answers(D & "mark_get_parentmarks", T("", "MarkID", {1}, {2}))
        Answers(D & "mark_save_as_new", T("", "ID", {21}))
        Answers(D & "rephase_marks", T("", "ID", {22}))
        Answers("p_obj_contract_get_marks", T("", "MarkID", {1}))
        Answers(D & "mark_blackflag", T("", "Result", {0}))
        Answers("p_tekla_get_mark_status", T("", "Status", {"ok"}))
        Answers(D & "mark_status", MarkStatus())
        Assert.Equal("ContractRevision", mark.GetByID(4, True).Tables(4).TableName)
        Assert.Equal({g.ToString(), "1"}, SentValues(D & "mark_getbyid", "@MarkGUID", "@CancelRecentlyUsed"))
        Assert.Equal(2, mark.GetAssemblyMarks(4).Tables(0).Rows.Count)
        ' Copying returns the ID from the save-as-new answer, 21.
        Assert.Equal(21, mark.CopyMark(Ds(T("ContractMark", "ContractMarkID", {4}))))
        Assert.Equal(22, mark.RephaseMarks(5, 6, 2))
        Assert.Equal({"5", "6", "2"}, SentValues(D & "rephase_marks", "@id", "@PhaseID", "@Quantity"))
        Assert.Equal("ContractMarkObject", mark.GetContractMarks(3).DataSetName)
        mark.HoldMark(4, "wait")
        Assert.Equal("wait", Sent(D & "mark_hold")("@OnHoldNotes"))
        mark.UnHoldMark(4)
        ' A single zero Result row is answered, and BlackFlagMark is expected to return True with
        ' @ListingType "2". The mark-item version sends "3".
        Assert.True(mark.BlackFlagMark(3, Ds(T("Marks", "MarkGUID", {g.ToString()}))))
        Assert.Equal("2", Sent(D & "mark_blackflag")("@ListingType"))
        Assert.Equal("ok", mark.GetMarkStatusForTekla(3, 2, "<x/>").Tables(0).Rows(0)(0))
        ' The integer overload sends no @username, while the string overload sends @Contract with
        ' the listing type.
        Assert.False(Sent("p_tekla_get_mark_status").ContainsKey("@username"))
        mark.GetMarkStatusForTekla("C1", 2, "<x/>")
        Assert.Equal({"C1", "2"}, SentValues("p_tekla_get_mark_status", "@Contract", "@ListingTypeID"))
        mark.BatchUpdate(4, 1, True, "n", False, "Red", 5, 6)
        ' The bundle argument 6 is sent as @NewContractBundleID. Parameters not taken from the
        ' call go out as "0" and an empty GUID string.
        Assert.Equal({"0", "", "6"}, SentValues(D & "mark_batchupdate", "@ExecutionClassId", "@AssemblyMarkGUID", "@NewContractBundleID"))
        Dim status = mark.GetMarkStatus(1, 3, "A1")
        ' Lot item 5 has purchase orders 6 and 7, and phase 3 at row index 1 has the single lot 4.
        Assert.Equal(2, status.Tables("MarkPhaseLotItem").Rows(0).GetChildRows("MarkPhaseLotItemPurchaseOrder").Length)
        Assert.Single(status.Tables("MarkPhase").Rows(1).GetChildRows("MarkPhaseLot"))
        Assert.Equal("A1", Sent(D & "mark_status")("@MarkName"))
        ' The GUID variant relates the same answered tables, so the one mark has both phases as
        ' children. It must not send @id.
        Assert.Equal(2, mark.GetMarkStatusForGuid(3, g).Tables("Mark").Rows(0).GetChildRows("MarkPhase").Length)
        Assert.False(Sent(D & "mark_status").ContainsKey("@id"))

        Answers(D & "markitem_getall", T("", "MarkItemID", {1}, {2}))
        Answers(D & "markitem_check_exists", T("", "MarkItemID", {3}))
        Answers(D & "get_contractitems", T("", "ContractItemID", {4}))
        Answers(D & "get_contractitems_prodcon", T("", "ContractItemID", {5}))
        Assert.Equal(2, item.GetByIDWithNull().Tables(0).Rows.Count)
        Assert.Equal(3, item.GetExistingMarkItem(7).Tables(0).Rows(0)(0))
        Assert.Equal(4, item.GetContractItems(3, 2).Tables(0).Rows(0)(0))
        Assert.Equal(5, item.GetContractItemsProdCon(3, 2).Tables(0).Rows(0)(0))
        Assert.Equal("2", Sent(D & "get_contractitems_prodcon")("@ItemTypeID"))
        item.HoldMarkItem(4, "n")
        ' When no contract item is given, the hold sends @ContractItemID as "-1".
        Assert.Equal("-1", Sent(D & "markitem_hold")("@ContractItemID"))
        item.UnHoldMarkItem(4)
        Assert.True(item.BlackFlagMarkItem(3, Ds(T("Items", "MarkItemGUID", {g.ToString()}))))
        Assert.Equal("3", Sent(D & "mark_blackflag")("@ListingType"))
        item.BatchUpdate(Ds(T("Items", "MarkItemID", {1}, {2})), 1, 2, 3, 1, "n", True, "Red", 6)
        ' The mark-item batch update is checked only for these three parameters out of its many
        ' arguments.
        Assert.Equal({"2", "1", "1"}, SentValues(D & "markitem_batchupdate", "@BackFlush", "@ApplyToAllMarkItems", "@AppendNotes"))
        Dim lots As New ContractManagement.Detailed.ContractSequenceLott("tester", StandIn.Url)
        lots.UpdateEx(Ds(T("ContractSequenceLott", "LotID", {1})), 3)
        ' The listing ID argument 3 arrives as @ContractListingID on the sequence-lot update.
        Assert.Equal("3", Sent("p_obj_contract_sequencelott_updateex")("@ContractListingID"))
    End Sub

    ' CON-21 rule: a mark item's note goes wrapped with the unit flag; the markers come off again
    ' after the update, failed or not.
    <Fact>
    Public Sub MarkItems_FailedUpdateTakesTheNoteMarkersOff()
        StandIn.Reset()
        ' Turning off RecalculateUnits must send "0" instead of the default "1".
        Dim item As New ContractManagement.Detailed.ContractMarkItem("tester", StandIn.Url) With {.RecalculateUnits = False}
        ' The second table's _Meta name must keep it out of the posted XML.
        Dim data = Ds(T("ContractMarkItem", "ContractMarkItemID,Notes", {4, "cut short"}, {5, "b"}), T("ContractMarkItem_Meta", "F", {"x"}))
        item.Update(data)
        Dim args = Sent(D & "markitem_update")
        ' Each note travels wrapped in |~ markers inside the XML.
        Assert.Contains("<Notes>|~cut short|~</Notes>", args("@XML"))
        Assert.DoesNotContain("_Meta", args("@XML"))
        Assert.Equal("0", args("@RecalculateUnits"))
        ' After a successful update, the caller's note reads "cut short" again without markers.
        Assert.Equal("cut short", data.Tables(0).Rows(0)("Notes"))
        ' Loading this row makes the next mark-item update fail with "locked".
        StandIn.Load(T("stub_errors", "Procedure,Message", {D & "markitem_update", "locked"}))
        data.Tables(0).Rows(0)("Notes") = "again"
        Assert.Throws(Of Exception)(Sub() item.Update(data))
        ' The note must come back unwrapped even though the update threw.
        Assert.Equal("again", data.Tables(0).Rows(0)("Notes"))
    End Sub

    ' CON-22
    <Fact>
    Public Sub DrawingsAndCam_CrudCopyLatestInsertChecks()
        Dim drawing As New ContractManagement.Detailed.ContractDrawing("tester", StandIn.Url)
        ' Both the drawing and the CAM classes go through the same five CRUD operations under
        ' their own prefixes.
        Crud(drawing, D & "drawing", "ContractDrawing,ContractDrawing_Meta", "insert,update,delete,getbyid,deletebyid")
        Dim cam As New ContractManagement.Detailed.ContractItemCAM("tester", StandIn.Url)
        Crud(cam, "p_obj_contractitemcam", "ContractItemCAM,ContractItemCAM_Meta", "insert,update,delete,getbyid,deletebyid")

        StandIn.Reset()
        Answers(D & "drawing_save_as_new", T("", "ID", {31}))
        ' Two unnamed tables are renamed ContractItemCAM and ContractItemCAM_Meta inside a data
        ' set named ContractItemCAMObject.
        Answers("p_obj_contractitemcam_getlatest", T("", "CAM", {"x"}), T("", "M", {1}))
        Answers("p_obj_contractitemcam_getbyid", T("", "CAM", {"y"}, {"z"}))
        Answers(D & "get_contractitemcam", T("", "CAM", {"w"}))
        Answers("p_obj_contractitemcam_getitemdetails", T("", "ItemID", {5}))
        Assert.Equal(31, drawing.CopyDrawing(Ds(T("ContractDrawing", "ContractDrawingID", {1}))))
        Dim latest = cam.GetLatest(5, 6, 7, True)
        Assert.Equal({"ContractItemCAMObject", "ContractItemCAM", "ContractItemCAM_Meta"}, {latest.DataSetName, latest.Tables(0).TableName, latest.Tables(1).TableName})
        Dim args = Sent("p_obj_contractitemcam_getlatest")
        ' The first argument goes out as @id, True and False go out as the two CAM flags, and an
        ' unset instance ID is sent as "-1".
        Assert.Equal({"5", "1", "0", "-1"}, Pick(args, "@id", "@NestedCAM", "@WorkOrderCAM", "@ContractMarkItemInstanceID"))
        Dim cams = Ds(T("ContractItemCAM", "ContractItemCAMID,CAM", {0, "a"}, {0, "b"}))
        cam.ContractItemCamInsert(cams)
        ' The overload with two integers sends them as the process and workstation IDs. The
        ' Boolean overload checked next sends the nested and work-order flags.
        cam.ContractItemCamInsert(cams, 6, 7)
        Assert.Equal({"6", "7"}, SentValues("p_obj_contractitemcam_insert", "@ProductionProcessID", "@WorkstationID"))
        cam.ContractItemCamInsert(cams, True, False)
        Assert.Equal({"1", "0"}, SentValues("p_obj_contractitemcam_insert", "@NestedCAM", "@WorkOrderCAM"))
        Assert.Contains("<CAM>b</CAM>", Sent("p_obj_contractitemcam_insert")("@XML"))
        Assert.Equal(2, cam.CheckForNonMasterCAM(5, 8).Tables("ContractItemCAM").Rows.Count)
        ' The non-master check sends @MasterCAMOnly "0" with the instance ID 8, and must return
        ' both answered rows under ContractItemCAM.
        Assert.Equal({"0", "8"}, SentValues("p_obj_contractitemcam_getbyid", "@MasterCAMOnly", "@ContractMarkItemInstanceID"))
        Assert.Equal("w", cam.CheckForNonMasterCAMForContract(3).Tables("ContractItemCAM").Rows(0)(0))
        Assert.Equal("1", Sent(D & "get_contractitemcam")("@NonMasterCAM"))
        Assert.Equal("ContractItemCAM", cam.GetContractItemDetails(contractListingID:=3).Tables(0).TableName)
        ' Only the named listing argument is given, so the item ID goes out as "-1".
        Assert.Equal({"-1", "3"}, SentValues("p_obj_contractitemcam_getitemdetails", "@contractItemID", "@contractListingID"))
    End Sub
End Class
