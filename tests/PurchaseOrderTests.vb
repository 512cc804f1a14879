' Pending: rename to PurchaseOrderTests.vb once Suppliers/PurchaseOrder.vb and PurchaseOrderItem.vb are back in the build.
Imports VelveTra.Suppliers
Imports VelveTra.Tests.DocumentTests

''' <summary>DOC-15..18: purchase orders and their lines in database mode, run through the database stand-in.</summary>
Public Class PurchaseOrderTests
    ''' <summary>
    ''' Doc15 drives one PurchaseOrder object through insert, read, update, search and both forms of
    ''' delete. It then checks the recorded procedure order, so each step relies on state left by
    ''' the steps before it.
    ''' </summary>
    <Fact>
    Public Sub Doc15_PurchaseOrders()
        ' Reset comes first so the procedure sequence asserted after the deletes starts with this
        ' test's first insert.
        StandIn.Reset()
        Dim orders As New PurchaseOrder("tester", StandIn.Url)
        ' The order row goes in with ID 0 beside a PurchaseOrder_Meta table, and Insert is
        ' expected to return 1 for it.
        Dim first = Data(StandIn.MakeTable("PurchaseOrder", "PurchaseOrderID,Name,Notes", {0, "PO-1", "call first"}), StandIn.MakeTable("PurchaseOrder_Meta", "Field", {"Name"}))
        Assert.Equal(1, orders.Insert(first))
        ' The Notes value in the caller's own row is expected wrapped in "|~" at both ends after
        ' Insert, so the wrapping is written back into the data set that was passed in.
        Assert.Equal("|~call first|~", first.Tables(0).Rows(0)("Notes"))
        ' The GUID set here is expected on the second insert and again on the later update, so it
        ' stays on the object across calls.
        orders.PurchaseOrderAuthorisationGUID = "g-1"
        Dim second = Data(StandIn.MakeTable("PurchaseOrder", "PurchaseOrderID,Name,Order Date", {0, "PO-2", "2026-02-01"}))
        ' The two extra arguments surface as @ModifyValues=1 and @SourceUserFieldPurchaseOrderID=3
        ' in the Expect below, and this insert returns 2.
        Assert.Equal(2, orders.Insert(second, 1, 3))
        ' The column "Order Date" is renamed in place to OrderDate, and the sent XML already uses
        ' the element OrderDate, so the rename happens before the XML is built.
        Assert.Equal("OrderDate", second.Tables(0).Columns(2).ColumnName)
        Expect("p_obj_PurchaseOrder_insert", "@ModifyValues=1;@SourceUserFieldPurchaseOrderID=3;@PurchaseOrderAuthorisationGUID=g-1")
        Assert.Contains("<OrderDate>2026-02-01</OrderDate>", StandIn.Sent("p_obj_PurchaseOrder_insert")("@XML"))

        ' Tables named getbyid_2 to getbyid_5 are further result sets of the one getbyid call. The
        ' item rows carry RelationKey "a" and "b", and both addition rows carry "a".
        StandIn.Load(StandIn.MakeTable("p_obj_PurchaseOrder_getbyid", "PurchaseOrderID,Name", {2, "PO-2"}),
                     StandIn.MakeTable("p_obj_PurchaseOrder_getbyid_2", "Field", {"Name"}),
                     StandIn.MakeTable("p_obj_PurchaseOrder_getbyid_3", "PurchaseOrderItemID,RelationKey", {1, "a"}, {2, "b"}),
                     StandIn.MakeTable("p_obj_PurchaseOrder_getbyid_4", "Field", {"Qty"}),
                     StandIn.MakeTable("p_obj_PurchaseOrder_getbyid_5", "AdditionID,RelationKey", {1, "a"}, {2, "a"}),
                     StandIn.MakeTable("p_obj_purchaseorder_getcontractorders", "PurchaseOrderID", {1}, {2}),
                     StandIn.MakeTable("p_obj_Purchasing_GetEMailDetails", "EMail", {"buyer@steel.example"}))
        Dim held = orders.GetByID(2)
        ' Both addition rows share item 1's RelationKey "a", so that first item row is expected to
        ' reach two child rows through the "Addition" relation present in the GetByID result.
        Assert.Equal(2, held.Tables("PurchaseOrderItem").Rows(0).GetChildRows("Addition").Length)
        ' The edited name is what the wildcard search "PO-2*" must later return as its single row.
        held.Tables("PurchaseOrder").Rows(0)("Name") = "PO-2b"
        orders.Update(held)
        ' Nothing reset the GUID after the second insert, so the update still sends g-1.
        Expect("p_obj_PurchaseOrder_update", "@PurchaseOrderAuthorisationGUID=g-1")
        Assert.Equal("PO-2b", orders.Search({10, DBNull.Value, "PO-2*"}).Tables("PurchaseOrder").Rows.Cast(Of DataRow).Single()("Name"))
        ' Passing the data set and passing a bare ID reach different procedures:
        ' p_obj_PurchaseOrder_delete and p_obj_purchaseorder_deletebyid.
        orders.Delete(held)
        orders.Delete(1)
        ' Each call maps to exactly one procedure, in call order. GetByID is a single entry here
        ' although it produced five tables.
        Assert.Equal({"p_obj_PurchaseOrder_insert", "p_obj_PurchaseOrder_insert", "p_obj_PurchaseOrder_getbyid", "p_obj_PurchaseOrder_update", "p_obj_PurchaseOrder_search", "p_obj_PurchaseOrder_delete", "p_obj_purchaseorder_deletebyid"}, StandIn.Procedures().ToArray())
        Assert.Equal(0, orders.Search({10, DBNull.Value, ""}).Tables(0).Rows.Count)

        ' Supplier 4 and contract 9 map to @SupplierID and @ContractID in that order, and the two
        ' loaded rows come back under the table name ContractOrders.
        Assert.Equal(2, orders.GetContractOrders(4, 9).Tables("ContractOrders").Rows.Count)
        Expect("p_obj_purchaseorder_getcontractorders", "@SupplierID=4;@ContractID=9")
        ' Email details come from the shared p_obj_Purchasing_GetEMailDetails procedure, keyed by
        ' @PurchaseOrderID, with the result table named EMailDetails.
        Assert.Equal("buyer@steel.example", orders.GetEMailDetails(2).Tables("EMailDetails").Rows(0)(0))
        Expect("p_obj_Purchasing_GetEMailDetails", "@PurchaseOrderID=2")
    End Sub

    <Fact>
    Public Sub Doc15_FailedUpdate_TakesTheNotesMarkersOffAgain()
        StandIn.Reset()
        ' The stub_errors row names the procedure that must fail and the message it fails with.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_PurchaseOrder_update", "locked"}))
        Dim order = Data(StandIn.MakeTable("PurchaseOrder", "PurchaseOrderID,Notes", {1, "call first"}))
        ' The procedure's message reaches the caller unchanged through the exception.
        Assert.Equal("locked", Assert.ThrowsAny(Of Exception)(Sub() Call New PurchaseOrder("tester", StandIn.Url).Update(order)).Message)
        ' After the failure the caller's Notes read "call first" again, while the XML that was
        ' sent still held "|~call first|~". Update therefore wraps the notes before sending and
        ' unwraps them when the call fails.
        Assert.Equal("call first", order.Tables(0).Rows(0)("Notes"))
        Assert.Contains("|~call first|~", StandIn.Sent("p_obj_PurchaseOrder_update")("@XML"))
    End Sub

    ''' <summary>
    ''' Doc16 covers moving, reading outstanding and cancelling purchase order lines, all of which
    ''' trim or filter the caller's table in place.
    ''' </summary>
    <Fact>
    Public Sub Doc16_OrderLineMoves()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseorder_get_outstanding_purchaseorderitems", "PurchaseOrderItemID,Outstanding", {1, 2.0}))
        Dim orders As New PurchaseOrder("tester", StandIn.Url)
        Dim moved = Data(StandIn.MakeTable("Lines", "PurchaseOrderItemID,Name,Qty", {1, "UB", 2}, {2, "PFC", 1}))
        ' A primary key is put on Name, which the move then drops. A DataColumnCollection refuses
        ' to remove a primary key column, so the method has to deal with the key before trimming.
        moved.Tables(0).PrimaryKey = {moved.Tables(0).Columns("Name")}
        orders.MovePurchaseOrderItems(moved, 8, True)
        ' After the move only PurchaseOrderItemID is left in the caller's table.
        Assert.Equal({"PurchaseOrderItemID"}, moved.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        ' True goes out as @CopyUserFields=1, and the target order 8 as @PurchaseOrderID.
        Expect("p_obj_purchaseorder_move_purchaseorderitems", "@PurchaseOrderID=8;@CopyUserFields=1")
        Assert.Contains("<PurchaseOrderItemID>2</PurchaseOrderItemID>", StandIn.Sent("p_obj_purchaseorder_move_purchaseorderitems")("@XML"))

        Dim outstanding = Data(StandIn.MakeTable("Lines", "PurchaseOrderItemID,ItemInventoryTrackingGuidID,Name", {1, 5, "UB"}))
        ' The result table is named OutstandingPurchaseOrderItems, and the input is cut from three
        ' columns to two: the ID and ItemInventoryTrackingGuidID.
        Assert.Equal(1, orders.GetOutstandingPurchaseOrderItems(outstanding).Tables("OutstandingPurchaseOrderItems").Rows.Count)
        Assert.Equal(2, outstanding.Tables(0).Columns.Count)

        ' Row 1 has no reservation, row 2 has a reservation and a NestingResultAllocationID, and
        ' row 3 has a reservation but no allocation. Row 3 is sent and row 2 is not, and no
        ' Reservation column reaches the XML.
        Dim cancel = Data(StandIn.MakeTable("Lines", "PurchaseOrderItemID,ItemReservationID,ReservationType,NestingResultAllocationID", {1, DBNull.Value, DBNull.Value, DBNull.Value}, {2, 7, 3, 4}, {3, 8, 5, DBNull.Value}))
        orders.CancelPurchaseOrderItems(cancel)
        Dim sent = StandIn.Sent("p_obj_purchaseorder_cancel_purchaseorderitems")("@XML")
        Assert.Contains("<PurchaseOrderItemID>3</PurchaseOrderItemID>", sent)
        Assert.DoesNotContain("<PurchaseOrderItemID>2</PurchaseOrderItemID>", sent)
        Assert.DoesNotContain("Reservation", sent)
    End Sub

    ''' <summary>
    ''' When the only line has a nesting allocation, the row is removed from the caller's table and
    ''' no procedure is called at all.
    ''' </summary>
    <Fact>
    Public Sub Doc16_OnlyReservedLines_CancelNothing()
        StandIn.Reset()
        Dim cancel = Data(StandIn.MakeTable("Lines", "PurchaseOrderItemID,ItemReservationID,ReservationType,NestingResultAllocationID", {2, 7, 3, 4}))
        Call New PurchaseOrder("tester", StandIn.Url).CancelPurchaseOrderItems(cancel)
        Assert.Empty(StandIn.Procedures())
        Assert.Equal(0, cancel.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub Doc17_Authorisation()
        StandIn.Reset()
        ' The four getbyguid result sets and the authoriser list are loaded before any call.
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseorder_getbyguid", "PurchaseOrderID", {2}),
                     StandIn.MakeTable("p_obj_purchaseorder_getbyguid_2", "PurchaseOrderItemID", {1}, {2}),
                     StandIn.MakeTable("p_obj_purchaseorder_getbyguid_3", "CostCodeID,Limit", {1, 500.0}),
                     StandIn.MakeTable("p_obj_purchaseorder_getbyguid_4", "UserID", {3}),
                     StandIn.MakeTable("p_obj_purchaseorder_authoriselist", "UserID", {3}, {4}))
        Dim orders As New PurchaseOrder("tester", StandIn.Url)
        ' The GUID and the authoriser user both go to getbyguid, and the second and fourth result
        ' sets come back as PurchaseOrderItem and Authorisers.
        Dim order = orders.GetByGuid("g-1", 3)
        Assert.Equal(2, order.Tables("PurchaseOrderItem").Rows.Count)
        Assert.Equal(3, order.Tables("Authorisers").Rows(0)(0))
        Expect("p_obj_purchaseorder_getbyguid", "@PurchaseOrderAuthorisationGUID=g-1;@AuthoriserUserID=3")
        ' The arguments map in order to the GUID, @PurchaseOrderID and @UserID.
        orders.RequestAuthorisation("g-1", 2, 3)
        Expect("p_obj_purchaseorder_requestauthorisation", "@PurchaseOrderAuthorisationGUID=g-1;@PurchaseOrderID=2;@UserID=3")
        Assert.Equal(2, orders.AuthoriseList(2).Tables(0).Rows.Count)
        Expect("p_obj_purchaseorder_authoriselist", "@PurchaseOrderID=2")
        orders.PurchaseOrderAuthorisationGUID = "g-1"
        orders.Update(Data(StandIn.MakeTable("PurchaseOrder", "PurchaseOrderID", {2})))
        Expect("p_obj_PurchaseOrder_update", "@PurchaseOrderAuthorisationGUID=g-1")
        ' An empty GUID leaves @PurchaseOrderAuthorisationGUID out of the update entirely rather
        ' than sending it empty.
        orders.PurchaseOrderAuthorisationGUID = ""
        orders.Update(Data(StandIn.MakeTable("PurchaseOrder", "PurchaseOrderID", {2})))
        Assert.False(StandIn.Sent("p_obj_PurchaseOrder_update").ContainsKey("@PurchaseOrderAuthorisationGUID"))
    End Sub

    <Fact>
    Public Sub Doc18_OrderLines()
        StandIn.Reset()
        ' Insert's result carries tracking ID 40 and ExcessLineCreated False. Update's result
        ' carries 41 and reports the excess line through NewExcessLineCreated True.
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseorderitem_insert", "PurchaseOrderItemID,ItemInventoryTrackingGUIDID,ExcessLineCreated", {1, 40, False}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_update", "PurchaseOrderItemID,ItemInventoryTrackingGuidID,NewExcessLineCreated", {1, 41, True}),
                     StandIn.MakeTable("p_obj_purchaseorder_getitemsupplier", "ItemID", {6}),
                     StandIn.MakeTable("p_obj_rollreference_getlist", "RollReferenceID", {1}, {2}),
                     StandIn.MakeTable("p_obj_rollreference_getallcommon", "RollReferenceID", {1}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_GetOpenOrderLinesForExchange", "PurchaseOrderItemID", {9}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_getreservationtype", "ReservationType", {5}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_getreservationtype_2", "Field", {"Qty"}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_getreservationtype_3", "AdditionID", {2}))
        Dim lines As New PurchaseOrderItem("tester", StandIn.Url)
        Dim line = Data(StandIn.MakeTable("PurchaseOrderItem", "PurchaseOrderItemID,Name,Notes", {0, "UB", "cut"}))
        ' Insert returns the new ID 1 and wraps Notes in the caller's row, as the order insert
        ' does.
        Assert.Equal(1, lines.Insert(line))
        Assert.Equal("|~cut|~", line.Tables(0).Rows(0)("Notes"))
        Assert.Equal(40, lines.ItemInventoryTrackingGuidID)
        Dim held = lines.GetByID(1)
        Assert.Equal("UB", held.Tables("PurchaseOrderItem").Rows(0)("Name"))
        ' GetByID sends the tracking ID 40 stored by the earlier Insert, so it depends on Insert
        ' having run first.
        Expect("p_obj_purchaseorderitem_getbyid", "@id=1;@ItemInventoryTrackingGuidID=40")
        lines.Update(held)
        ' Update overwrites the stored tracking ID with 41 and sets ExcessLineCreated from
        ' NewExcessLineCreated.
        Assert.Equal(41, lines.ItemInventoryTrackingGuidID)
        Assert.True(lines.ExcessLineCreated)
        lines.Delete(held)
        lines.Delete(1)
        Assert.Equal({"p_obj_purchaseorderitem_insert", "p_obj_purchaseorderitem_getbyid", "p_obj_purchaseorderitem_update", "p_obj_purchaseorderitem_delete", "p_obj_purchaseorderitem_deletebyid"}, StandIn.Procedures().ToArray())

        ' Item 6, supplier 4, rate 1.25 and contract 9 map in order to @id, @SupplierID,
        ' @ExchangeRate and @ContractID.
        Assert.Equal("ItemSupplierObject", lines.GetItemSupplier(6, 4, 1.25, 9).DataSetName)
        Expect("p_obj_purchaseorder_getitemsupplier", "@id=6;@SupplierID=4;@ExchangeRate=1.25;@ContractID=9")
        ' The item comes first in the argument list but goes out after the supplier:
        ' @SupplierID=4;@ItemID=6.
        Assert.Equal(2, lines.GetRollReferences(6, 4).Tables(0).Rows.Count)
        Expect("p_obj_rollreference_getlist", "@SupplierID=4;@ItemID=6")
        ' The overload that takes a data set sends the items as XML in @ItemIDs to getallcommon
        ' and names its result RollDates.
        Assert.Equal("RollDates", lines.GetRollReferences(Data(StandIn.MakeTable("Item", "ItemID", {6}, {7}))).DataSetName)
        Assert.Contains("<ItemID>7</ItemID>", StandIn.Sent("p_obj_rollreference_getallcommon")("@ItemIDs"))
        ' The first argument is 0, so PurchaseOrderItemID is left out while Width 0 is still sent.
        ' The keys here carry no "@" prefix.
        Assert.Equal(9, lines.GetOpenOrderLinesForExchange(0, 2, 6, 6000, 0).Tables(0).Rows(0)(0))
        Expect("p_obj_purchaseorderitem_GetOpenOrderLinesForExchange", "FacilityID=2;ItemID=6;Length=6000;Width=0")
        Assert.False(StandIn.Sent("p_obj_purchaseorderitem_GetOpenOrderLinesForExchange").ContainsKey("PurchaseOrderItemID"))
        ' Result sets one and three come back as PurchaseOrderItem and Addition.
        Dim types = lines.GetReservationTypes(1)
        Assert.Equal(5, types.Tables("PurchaseOrderItem").Rows(0)(0))
        Assert.Equal(2, types.Tables("Addition").Rows(0)(0))

        lines.PurchaseOrderDataSet = Data(StandIn.MakeTable("PurchaseOrderItem", "PurchaseOrderItemID,LineNumber", {-1, 20}, {-2, 10}))
        Dim saved = Data(StandIn.MakeTable("PurchaseOrderItem", "PurchaseOrderItemID,LineNumber", {71, 10}, {72, 20}))
        Dim id = -1
        lines.UpdateBusinessObject(id, saved)
        Assert.Equal(72, id)
        Assert.Same(saved, lines.PurchaseOrderDataSet)
        id = 71
        lines.UpdateBusinessObject(id, Data(StandIn.MakeTable("PurchaseOrderItem", "PurchaseOrderItemID,LineNumber", {99, 10})))
        Assert.Equal(71, id)
    End Sub
End Class
