''' <summary>ITEM-6 to ITEM-14: stock records, stock-take, adjustments, transfers and transactions.</summary>
Partial Public Class ItemTests
    <Fact>
    Public Sub StockRecords_SearchGetUpdateAndLookups()
        StandIn.Reset()
        Dim stock As New Item.Inventory("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("ItemInventory", "ItemInventoryID,Name,Notes", {1, "UB 203", "a"}, {2, "UB 254", "b"}),
                     StandIn.MakeTable("p_obj_iteminventory_trans_getparent", "TransactionID", {70}),
                     StandIn.MakeTable("p_obj_ItemInventoryShape_getbyid", "Shape", {"L-shape"}),
                     StandIn.MakeTable("p_obj_iteminventory_SearchAlternateItem", "ItemInventoryID", {3}),
                     StandIn.MakeTable("p_obj_purchaseorder_getitemsupplier", "ItemSupplierID", {8}),
                     StandIn.MakeTable("p_obj_contract_detailedlisting_get_phase_marks", "Mark", {"B1"}, {"B2"}))
        ' The third search value is the name pattern. The loaded ItemInventory table answers both
        ' rows here, and it also supplies the record that GetByID(2) reads below.
        Dim found = stock.Search({10, DBNull.Value, "UB*"})
        Assert.Equal("Inventory", found.Tables(0).TableName)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Dim record = stock.GetByID(2)
        Assert.Equal("InventoryObject", record.DataSetName)
        Assert.Equal("UB 254", record.Tables("Inventory").Rows(0)("Name"))
        ' With ItemInventoryTrackingGuidID and ItemLocationTypeID left unset, GetByID sends "-1"
        ' for both, and it sends no @CancelRecentlyUsed parameter.
        Assert.Equal({"-1", "-1"}, SentValues("p_obj_iteminventory_getbyid", "@ItemInventoryTrackingGuidID", "@ItemLocationTypeID"))
        stock.ItemInventoryTrackingGuidID = 12
        stock.ItemLocationTypeID = 3
        ' After both properties are set, their values go out in place of the "-1" defaults.
        ' Passing True as the second argument adds @CancelRecentlyUsed as "1".
        stock.GetByID(2, True)
        Assert.Equal({"12", "3", "1"}, SentValues("p_obj_iteminventory_getbyid", "@ItemInventoryTrackingGuidID", "@ItemLocationTypeID", "@CancelRecentlyUsed"))
        ' Update writes the record into @XML and sends the description as its own parameter. The
        ' record's Notes value "b" is wrapped in "|~" markers, giving "<Notes>|~b|~</Notes>".
        stock.Update(record, "moved")
        Assert.Contains("<Notes>|~b|~</Notes>", StandIn.Sent("p_obj_iteminventory_update")("@XML"))
        Assert.Equal("moved", StandIn.Sent("p_obj_iteminventory_update")("@TransactionDescription"))

        ' The transaction line ID goes out as @TransActionLineID. The result comes back as a
        ' DataSet named ItemTransactionHeader, whatever the loaded table was called.
        Assert.Equal("ItemTransactionHeader", stock.gettransactionpointer(71).DataSetName)
        Assert.Equal("71", StandIn.Sent("p_obj_iteminventory_trans_getparent")("@TransActionLineID"))
        ' With no second argument, releaselock returns True and sends no tracking parameter. When
        ' a value is passed, it is sent as @ItemInventoryTrackingGuidID.
        Assert.True(stock.releaselock(71))
        Assert.False(StandIn.Sent("p_obj_iteminventory_releaselock").ContainsKey("@ItemInventoryTrackingGuidID"))
        stock.releaselock(71, 12)
        Assert.Equal("12", StandIn.Sent("p_obj_iteminventory_releaselock")("@ItemInventoryTrackingGuidID"))
        ' GetShape returns the first cell of the shape result as a plain value, and it sends the
        ' ID as @ItemInventoryShapeID.
        Assert.Equal("L-shape", stock.GetShape(5))
        Assert.Equal("5", StandIn.Sent("p_obj_ItemInventoryShape_getbyid")("@ItemInventoryShapeID"))
        Dim ignore = StandIn.MakeTable("Ignore", "ItemInventoryID", {1}, {2})
        ' The call is made twice, and only the second call's result and sent parameters are
        ' checked.
        stock.GetAlternateInventory(4, 6000, 0, ignore)
        Dim alternate = stock.GetAlternateInventory(4, 6000, 0, ignore)
        Assert.Equal("ItemSupplierObject", alternate.DataSetName)
        ' With 0 as the third argument, no @FacilityID is sent. The ignore table travels as XML in
        ' @IgnoreInventory, and the result is named ItemSupplierObject.
        Assert.False(StandIn.Sent("p_obj_iteminventory_SearchAlternateItem").ContainsKey("@FacilityID"))
        Assert.StartsWith("<Inventory>", StandIn.Sent("p_obj_iteminventory_SearchAlternateItem")("@IgnoreInventory"))
        Assert.Equal(8, stock.GetItemSupplier(4, 9).Tables(0).Rows(0)("ItemSupplierID"))
        Assert.Equal("9", StandIn.Sent("p_obj_purchaseorder_getitemsupplier")("@SupplierID"))
        ' The two loaded mark rows come back in the first table.
        Assert.Equal(2, stock.GetMarks(6).Tables(0).Rows.Count)
        ' A stub_errors row makes the named procedure fail with the given message. GetMarks turns
        ' that failure into a DataSet with no tables instead of throwing.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_contract_detailedlisting_get_phase_marks", "no phase"}))
        Assert.Equal(0, stock.GetMarks(6).Tables.Count)
    End Sub

    <Fact>
    Public Sub StockRecords_FailedUpdateTakesTheNotesMarkersOffAgain()
        StandIn.Reset()
        Dim stock As New Item.Inventory("tester", StandIn.Url)
        ' The update procedure is set to fail with "locked", so Update must pass that message
        ' through in the exception it raises.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_iteminventory_update", "locked"}))
        ' The record carries a Notes value and a meta table. The next asserts show what the failed
        ' Update leaves behind on each.
        Dim record = Data(StandIn.MakeTable("Inventory", "InventoryID,Notes", {1, "cut"}), StandIn.MakeTable("Inventory_Meta", "Field", {"x"}))
        Assert.Equal("locked", Assert.ThrowsAny(Of Exception)(Sub() stock.Update(record, "x")).Message)
        ' Update puts the "|~" markers around Notes before it sends, so the value reads "cut"
        ' again here only because they are removed after the failure.
        Assert.Equal("cut", record.Tables(0).Rows(0)("Notes"))
        ' The meta table is gone from the caller's DataSet even though the update failed.
        Assert.False(record.Tables.Contains("Inventory_Meta"))
        ' The shape result has a column but no rows, so GetShape returns Nothing instead of
        ' throwing.
        StandIn.Load(StandIn.MakeTable("p_obj_ItemInventoryShape_getbyid", "Shape"))
        Assert.Null(stock.GetShape(5))
    End Sub

    <Fact>
    Public Sub BatchStockChanges_SendOnlyTheGivenProperties()
        StandIn.Reset()
        Dim stock As New Item.Inventory("tester", StandIn.Url)
        Dim ids = Data(StandIn.MakeTable("Inventory", "ItemInventoryID", {1}, {2}))
        ' The change type, the value and the description go out as separate parameters. Every ID
        ' row goes into @XML, so row 2 appears as an element.
        stock.BatchUpdatePricing(ids, 2, 7.5, "rise")
        Dim sent = StandIn.Sent("p_obj_ItemInventory_updatePricing")
        Assert.Equal({"2", "7.5", "rise"}, Values(sent, "@changetype", "@changeValue", "@changeDescription"))
        Assert.Contains("<ItemInventoryID>2</ItemInventoryID>", sent("@XML"))
        ' The four property values run in parameter order CEMark, CastReference, CountryOfOrigin,
        ' MillOrigin. An empty first value is still sent as an empty @CEMark, while Nothing and
        ' the empty country leave their parameters out. The mill value is sent trimmed.
        stock.BatchUpdateItemProperties(ids, "", Nothing, "", " Mill A ")
        sent = StandIn.Sent("p_obj_ItemInventory_BatchUpdate")
        Assert.Equal("", sent("@CEMark"))
        Assert.False(sent.ContainsKey("@CastReference") OrElse sent.ContainsKey("@CountryOfOrigin"))
        Assert.Equal("Mill A", sent("@MillOrigin"))
        ' Here Nothing leaves out @CEMark, and a mill value that is only spaces leaves out
        ' @MillOrigin. The two non-empty values are sent as given.
        stock.BatchUpdateItemProperties(ids, Nothing, "C1", "UK", "  ")
        sent = StandIn.Sent("p_obj_ItemInventory_BatchUpdate")
        Assert.Equal({"C1", "UK"}, Values(sent, "@CastReference", "@CountryOfOrigin"))
        Assert.False(sent.ContainsKey("@CEMark") OrElse sent.ContainsKey("@MillOrigin"))
    End Sub

    <Fact>
    Public Sub StockTake_ParseGetReviseCommitAndRemove()
        StandIn.Reset()
        Dim stock As New Item.Inventory("tester", StandIn.Url)
        Dim session = Guid.NewGuid().ToString()
        ' Each procedure is loaded with three result sets: the base name, then the "_2" and "_3"
        ' suffixes for the second and third tables.
        For Each p In {"p_obj_inventory_reconciliation_get", "p_obj_inventory_reconciliation_get_revisions", "p_obj_inventory_reconciliation_action"}
            StandIn.Load(StandIn.MakeTable(p, "InventoryBarcodeListingID", {1}, {2}), StandIn.MakeTable(p & "_2", "Field", {"Length"}), StandIn.MakeTable(p & "_3", "RecordType,Count", {"Item", 2}))
        Next
        ' The barcode table goes out as XML, together with the interface ID and the session GUID
        ' string.
        stock.InventoryReconciliationParse(Data(StandIn.MakeTable("Barcode", "Code", {"A1"}, {"A2"})), session, 3)
        Assert.Equal({"3", session}, SentValues("p_obj_inventory_reconciliation_parse", "@BarcodeInterfaceID", "@SessionGuid"))
        ' The three returned tables are renamed BarcodeUploads, BarcodeUploads_Meta and
        ' RecordTypeCounts. True is sent as @CheckExistingImports "1".
        Assert.Equal("BarcodeUploads,BarcodeUploads_Meta,RecordTypeCounts", Names(stock.BarcodeListingGet(session, True)))
        Assert.Equal("1", StandIn.Sent("p_obj_inventory_reconciliation_get")("@CheckExistingImports"))

        ' The change row has Name and Weight columns after ItemLocation. The next asserts show
        ' that both are dropped.
        Dim changed = Data(StandIn.MakeTable("Changes", "InventoryBarcodeListingID,Ignore,Length,Width,Area,ItemLocation,Name,Weight", {1, False, 6000, 0, 0, "Bay 1", "UB", 30.0}))
        Assert.Equal("BarcodeRevisions,BarcodeRevisions_Meta,RecordTypeCounts", Names(stock.BarcodeListingGetRevisions(session, False, changed, "Bay 1")))
        ' BarcodeListingGetRevisions removes Name and Weight from the caller's own table, not from
        ' a copy. This is why the sent XML below has no <Name>.
        Assert.Equal("InventoryBarcodeListingID,Ignore,Length,Width,Area,ItemLocation", String.Join(",", changed.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        Assert.DoesNotContain("<Name>", StandIn.Sent("p_obj_inventory_reconciliation_get_revisions")("@XML"))
        ' The three flags come back as "1", "0", "1" under @IgnoreItems, @ReviseItems and
        ' @RemoveItems. Only the first result table is returned, renamed BarcodeRevisionActions.
        Dim actions = stock.BarcodeListingCommit(session, False, changed, True, False, True)
        Assert.Equal("BarcodeRevisionActions", Names(actions))
        Assert.Equal("Item", actions.Tables(0).Rows(0)("RecordType"))
        ' After the commit, the caller's change table is cut down to two columns.
        Assert.Equal(2, changed.Tables(0).Columns.Count)
        Dim sent = StandIn.Sent("p_obj_inventory_reconciliation_action")
        Assert.Equal({"1", "0", "1"}, Values(sent, "@IgnoreItems", "@ReviseItems", "@RemoveItems"))
        ' A Nothing change set sends no @XML parameter at all, rather than an empty document.
        stock.BarcodeListingCommit(session, False, Nothing, False, False, False)
        Assert.False(StandIn.Sent("p_obj_inventory_reconciliation_action").ContainsKey("@XML"))
        stock.RemoveTempWizardRecords(session)
        Assert.Equal(session, StandIn.Sent("p_obj_inventory_reconciliation_delete")("@SessionGUID"))
    End Sub

    <Fact>
    Public Sub StockAdjustments_RecordsAndCustomFields()
        StandIn.Reset()
        Dim adjustments As New Item.ItemAdjustment("tester", StandIn.Url)
        ' Adjustments load four result sets for GetByID and have no delete-by-ID call, so byId is
        ' False.
        Assert.Equal("ItemInventoryAdjustment,ItemInventoryAdjustment_Meta,ItemInventoryAdjustmentItem,ItemInventoryAdjustmentItem_Meta", RunCrud(adjustments, "p_obj_iteminventoryadjustment", 4, byId:=False))
        ' Adjustments send "InventoryTransfer" as the system object name, the same name the
        ' transfer classes send.
        RunUserFields(adjustments, "InventoryTransfer")
        Assert.Equal("ItemInventoryAdjustment", adjustments.GetBusinessObjectName)
    End Sub

    <Fact>
    Public Sub StockTransfers_RecordsLocationAndCustomFields()
        StandIn.Reset()
        Dim transfers As New Item.ItemTransfer("tester", StandIn.Url)
        Assert.Equal("ItemInventoryTransfer,ItemInventoryTransfer_Meta,ItemInventoryTransferLine,ItemInventoryTransferLine_Meta", RunCrud(transfers, "p_obj_iteminventorytransfer", 4))
        RunUserFields(transfers, "InventoryTransfer")
        Assert.Equal("ItemInventoryTransfer", transfers.GetBusinessObjectName)
        ' With nothing loaded for the site-location procedure, GetContractLocation returns 0.
        ' After the load it returns the first ItemLocationID, 14.
        Assert.Equal(0, transfers.GetContractLocation(1, 2, 3))
        StandIn.Load(StandIn.MakeTable("p_obj_contract_getsitelocation", "ItemLocationID", {14}))
        Assert.Equal(14, transfers.GetContractLocation(1, 2, 3))
        Dim sent = StandIn.Sent("p_obj_contract_getsitelocation")
        Assert.Equal({"1", "2", "3"}, Values(sent, "@ContractMarkPhaseLotID", "@ContractMarkPhaseLotItemID", "@ItemReservationID"))
    End Sub

    <Fact>
    Public Sub FacilityTransfers_RecordsCurrenciesAndCustomFields()
        StandIn.Reset()
        Dim transfers As New Item.ItemFacilityTransfer("tester", StandIn.Url)
        ' Facility transfers use their own prefix for the record calls but search through the
        ' plain transfer search procedure. GetByID reads six result sets, the last two named
        ' Addition and Addition_Meta.
        Assert.Equal("ItemInventoryTransfer,ItemInventoryTransfer_Meta,ItemInventoryTransferLine,ItemInventoryTransferLine_Meta,Addition,Addition_Meta", RunCrud(transfers, "p_obj_iteminventoryfacilitytransfer", 6, "p_obj_iteminventorytransfer_search"))
        RunUserFields(transfers, "InventoryTransfer")
        Assert.Equal("FacilityTransfer", transfers.GetBusinessObjectName)
        StandIn.Load(StandIn.MakeTable("p_obj_currencyconversions", "CurrencyID,Rate", {3, 1.2}, {7, 0.9}))
        Dim lines = StandIn.MakeTable("Lines", "CurrencyID,Amount", {3, 1.0}, {3, 2.0}, {7, 3.0})
        ' The three lines hold currency 3 twice and 7 once. The XML below lists 3 and 7 once each,
        ' so GetCurrencies sends distinct currency IDs only.
        Dim rates = transfers.GetCurrencies(lines, 2, New Date(2026, 12, 1))
        Assert.Equal("CurrencyConversions", rates.DataSetName)
        Assert.Equal("CurrencyConversions", rates.Tables(0).TableName)
        Dim sent = StandIn.Sent("p_obj_currencyconversions")
        Assert.Equal("<NewDataSet>  <Currency>    <CurrencyID>3</CurrencyID>  </Currency>  <Currency>    <CurrencyID>7</CurrencyID>  </Currency></NewDataSet>", sent("@XML").Replace(vbCr, "").Replace(vbLf, ""))
        ' The exchange-rate date is sent in sortable date-time form with no offset.
        Assert.Equal({"2", "2026-12-01T00:00:00"}, Values(sent, "@ToFacilityID", "@ExchangeRateDate"))
    End Sub

    <Fact>
    Public Sub ExchangeReservations_RecordsAndCustomFields()
        StandIn.Reset()
        Dim exchanges As New Item.ItemExchangeReservations("tester", StandIn.Url)
        Assert.Equal("ItemInventoryExchange,ItemInventoryExchange_Meta,ItemInventoryExchangeItem,ItemInventoryExchangeItem_Meta", RunCrud(exchanges, "p_obj_ItemInventoryExchange", 4, byId:=False))
        ' Search results for exchanges are renamed ItemInventoryExchangeItem.
        Assert.Equal("ItemInventoryExchangeItem", exchanges.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        ' Reset clears what the record calls loaded and recorded before the custom-field calls
        ' run.
        StandIn.Reset()
        RunUserFields(exchanges, "InventoryTransfer")
        Assert.Equal("ItemInventoryExchange", exchanges.GetBusinessObjectName)
    End Sub

    <Fact>
    Public Sub Transactions_LinesAndSearch()
        StandIn.Reset()
        ' The tracking GUID ID set here goes out on each GetByID call as
        ' @ItemInventoryTrackingGuidID.
        Dim lines As New Item.ItemTransactionLine("tester", StandIn.Url) With {.ItemInventoryTrackingGuidID = 12}
        ' Insert of two new rows returns 1. The second row can then be read back as ID 2 with Qty
        ' 3.
        Assert.Equal(1, lines.Insert(Data(StandIn.MakeTable("TransactionLine", "TransactionLineID,Qty", {0, 2}, {0, 3}))))
        Dim record = lines.GetByID(2)
        Assert.Equal("TransactionLineObject", record.DataSetName)
        Assert.Equal(3, record.Tables("TransactionLine").Rows(0)("Qty"))
        Assert.Equal("12", StandIn.Sent("p_obj_TransactionLine_getbyid")("@ItemInventoryTrackingGuidID"))
        ' Only the copy in the returned record changes here. The store reads 4 afterwards only
        ' because Update sends it.
        record.Tables(0).Rows(0)("Qty") = 4
        lines.Update(record)
        Assert.Equal(4, lines.GetByID(2).Tables(0).Rows(0)("Qty"))
        lines.Delete(record)
        Assert.Equal(0, lines.GetByID(2).Tables(0).Rows.Count)
        ' Search on transaction lines always throws.
        Assert.Throws(Of Exception)(Sub() lines.Search({10, DBNull.Value, ""}))

        Dim search As New Item.ItemTransactionSearch("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_iteminventorytrans_search", "TransactionID,Name", {70, "Receipt"}, {71, "Issue"}),
                     StandIn.MakeTable("p_obj_Item_getbyid", "ItemID", {4}), StandIn.MakeTable("p_obj_Item_getbyid_2", "Field", {"x"}))
        Assert.Equal("InventoryTransactionSearch", search.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        ' The two result tables are renamed InventoryTransaction and InventoryTransaction_Meta.
        Assert.Equal("InventoryTransaction,InventoryTransaction_Meta", Names(search.GetByID(4)))
        search.Delete(70)
        Assert.Equal("70", StandIn.Sent("p_obj_iteminventorytransaction_deletebyid")("@id"))
    End Sub

    <Fact>
    Public Sub ReceiveWorkOrders_LinesWorkOrdersAndCompletion()
        StandIn.Reset()
        Dim receipts As New Item.ReceiveFromWorkOrder("tester", StandIn.Url)
        ' Receipts read two result sets for GetByID and do support delete by ID.
        Assert.Equal("ReceiveFromWorkOrder,ReceiveFromWorkOrder_Meta", RunCrud(receipts, "p_obj_iteminventoryreceivefromworkorder", 2))
        RunUserFields(receipts, "InventoryTransfer")
        Assert.Equal("ReceiveFromWorkOrder", receipts.GetBusinessObjectName)

        Dim p = "p_obj_iteminventoryreceivefromworkorder_"
        StandIn.Load(StandIn.MakeTable(p & "getlines", "LineID", {1}, {2}), StandIn.MakeTable(p & "getlines_2", "Field", {"Qty"}), StandIn.MakeTable(p & "getlines_3", "ProductionWorkOrderID", {100}),
                     StandIn.MakeTable(p & "get_completed_workorders", "ProductionWorkOrderID", {100}, {101}),
                     StandIn.MakeTable(p & "add_line", "LineID", {3}))
        ' With DisplayInstance True, the line fetch sends @DisplayInstance "1".
        receipts.DisplayInstance = True
        ' The three getlines result sets are renamed to the line table, its meta table and
        ' ProductionWorkOrderDetails.
        Assert.Equal("ReceiveFromWorkOrderLines,ReceiveFromWorkOrderLines_Meta,ProductionWorkOrderDetails", Names(receipts.GetInventoryLines(9)))
        Assert.Equal("1", StandIn.Sent(p & "getlines")("@DisplayInstance"))
        Dim lines = Data(StandIn.MakeTable("Line", "LineID,Qty", {1, 2}, {2, 5}))
        receipts.UpdateInventoryLine(lines)
        Assert.Contains("<Qty>5</Qty>", StandIn.Sent(p & "update_line")("@XML"))
        receipts.DeleteInventoryLines(lines)
        Assert.Contains("<LineID>2</LineID>", StandIn.Sent(p & "deletelines")("@XML"))
        ' A 0 second argument leaves out @ID. A 0 contract and an omitted section type both go out
        ' as "-1".
        Assert.Equal(2, receipts.GetCompletedWorkOrders(9, 0, "W*", 0).Tables(0).Rows.Count)
        Dim sent = StandIn.Sent(p & "get_completed_workorders")
        Assert.False(sent.ContainsKey("@ID"))
        Assert.Equal({"9", "W*", "-1", "-1"}, Values(sent, "@TransactionID", "@Name", "@ContractID", "@SectionTypeID"))
        ' Non-zero values replace the defaults: 5 becomes @ID, 3 @ContractID and 4 @SectionTypeID.
        ' The empty name is still sent.
        receipts.GetCompletedWorkOrders(9, 5, "", 3, 4)
        sent = StandIn.Sent(p & "get_completed_workorders")
        Assert.Equal({"5", "3", "4"}, Values(sent, "@ID", "@ContractID", "@SectionTypeID"))
        ' AddWorkOrder always sends @CreationSource "1". Without the optional arguments it sends
        ' no @Quantity.
        Assert.Equal(3, receipts.AddWorkOrder(9, 100).Tables(0).Rows(0)("LineID"))
        sent = StandIn.Sent(p & "add_line")
        Assert.Equal({"9", "100", "1"}, Values(sent, "@TransactionID", "@ProductionWorkOrderID", "@CreationSource"))
        Assert.False(sent.ContainsKey("@Quantity"))
        ' The optional pair goes out as @ProductionWorkOrderContractID "5" and @Quantity "4".
        receipts.AddWorkOrder(9, 100, 5, 4)
        Assert.Equal({"5", "4"}, Values(StandIn.Sent(p & "add_line"), "@ProductionWorkOrderContractID", "@Quantity"))
        receipts.CompleteTransaction(9)
        Assert.Equal("9", StandIn.Sent("p_obj_iteminventorytransaction_complete")("@TransactionID"))
    End Sub
End Class
