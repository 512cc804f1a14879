Imports VelveTra.Suppliers
Imports VelveTra.Tests.DocumentTests

''' <summary>DOC jobs of src/Suppliers (purchase orders and their lines aside), run through the database stand-in.</summary>
Public Class SupplierTests
    <Fact>
    Public Sub Doc13_Suppliers()
        ' Resetting first clears both the tables and the command record, so the procedure list
        ' checked below holds only this test's calls.
        StandIn.Reset()
        Dim suppliers As New Supplier("tester", StandIn.Url)
        ' Two rows are sent yet 1 is expected, so Insert's result is not the number of rows given.
        Assert.Equal(1, suppliers.Insert(Data(StandIn.MakeTable("Supplier", "SupplierID,Name", {0, "Steel Co"}, {0, "Bolt Co"}))))
        ' Each table is named after the procedure GetByID calls, with _2 to _5 for its later
        ' result sets: suppliers, then addresses, then contacts, each followed by a one-column
        ' Field table.
        StandIn.Load(StandIn.MakeTable("p_obj_Supplier_getbyid", "SupplierID,Name", {1, "Steel Co"}),
                     StandIn.MakeTable("p_obj_Supplier_getbyid_2", "Field", {"Name"}),
                     StandIn.MakeTable("p_obj_Supplier_getbyid_3", "AddressID,SupplierID", {5, 1}, {6, 1}),
                     StandIn.MakeTable("p_obj_Supplier_getbyid_4", "Field", {"Town"}),
                     StandIn.MakeTable("p_obj_Supplier_getbyid_5", "ContactID,AddressID", {7, 5}, {8, 5}))
        Dim held = suppliers.GetByID(1)
        ' Address 5 owns contacts 7 and 8. The Address-to-Contact relation must therefore be keyed
        ' on AddressID for the first address row to have two children.
        Assert.Equal(2, held.Tables("Address").Rows(0).GetChildRows("Contact").Length)
        held.Tables("Supplier").Rows(0)("Name") = "Steel Ltd"
        suppliers.Update(held)
        ' Update sends the held DataSet as XML, and that XML must not contain _Meta.
        Assert.DoesNotContain("_Meta", StandIn.Sent("p_obj_Supplier_update")("@XML"))
        ' The search must find exactly one supplier carrying the renamed Name, so the update has
        ' to reach the stub before this call.
        Assert.Equal("Steel Ltd", suppliers.Search({10, DBNull.Value, "Steel*"}).Tables("Supplier").Rows.Cast(Of DataRow).Single()("Name"))
        suppliers.Delete(held)
        suppliers.Delete(2)
        ' Procedures returns names as received, and Assert.Equal compares them case-sensitively,
        ' so the lowercase delete-by-id name is checked exactly as written. The stub_load call
        ' made by StandIn.Load is expected not to appear.
        Assert.Equal({"p_obj_Supplier_insert", "p_obj_Supplier_getbyid", "p_obj_Supplier_update", "p_obj_Supplier_search", "p_obj_Supplier_delete", "p_obj_supplier_deletebyid"}, StandIn.Procedures().ToArray())
        ImportExport(suppliers, "Supplier", "p_obj_Supplier")

        StandIn.Reset()
        ' Clone copies only the schema, so each unique_ check reads back an empty result. The
        ' asserts below treat that as a reference no other supplier holds.
        StandIn.Load(StandIn.MakeTable("p_obj_lookup_search", "ID,Name", {1, "Steel Co"}, {2, "Bolt Co"}),
                     StandIn.MakeTable("p_obj_supplier_unique_edireference", "SupplierID").Clone(),
                     StandIn.MakeTable("p_obj_supplier_unique_rollrefedireference", "SupplierID").Clone(),
                     StandIn.MakeTable("p_obj_supplier_unique_purchaseorderedireference", "SupplierID").Clone(),
                     StandIn.MakeTable("p_obj_supplier_getby_ediemail", "SupplierID", {1}),
                     StandIn.MakeTable("p_obj_supplier_getbyrollreference_ediemail", "SupplierID", {2}),
                     StandIn.MakeTable("p_obj_supplier_getbypurchaseorder_ediemail", "SupplierID", {3}),
                     StandIn.MakeTable("p_obj_supplier_getbyedireference", "SupplierID,Name", {1, "Steel Co"}))
        ' The lookup rows come back in a table renamed SUPPLIERS.
        Assert.Equal(2, suppliers.GetSuppliersList().Tables("SUPPLIERS").Rows.Count)
        Expect("p_obj_lookup_search", "@rows=0;@name=SUPPLIER")
        Assert.True(suppliers.UniqueEDIReference(1, "EDI-1"))
        Expect("p_obj_supplier_unique_edireference", "@SupplierID=1;@EDIReference=EDI-1")
        Assert.True(suppliers.UniqueRollRefEDIReference(1, "EDI-2"))
        Expect("p_obj_supplier_unique_rollrefedireference", "@SupplierID=1;@EDIReference=EDI-2")
        ' The third argument True is expected as @Return=1, while the next test passes False.
        Assert.True(suppliers.UniquePOEDIReference(1, "EDI-3", True))
        Expect("p_obj_supplier_unique_purchaseorderedireference", "@SupplierID=1;@EDIReference=EDI-3;@Return=1")
        ' Each EDI-email lookup returns the loaded table as it is, so its first cell is the
        ' SupplierID loaded for that procedure: 1, 2 and 3.
        Assert.Equal(1, suppliers.GetByEDIEmail("a@steel.example").Tables(0).Rows(0)(0))
        Expect("p_obj_supplier_getby_ediemail", "@Email=a@steel.example")
        Assert.Equal(2, suppliers.GetByRollReferenceEDIEmail("b@steel.example").Tables(0).Rows(0)(0))
        Assert.Equal(3, suppliers.GetByPurchaseOrderEDIEmail("c@steel.example").Tables(0).Rows(0)(0))
        Expect("p_obj_supplier_getbypurchaseorder_ediemail", "@Email=c@steel.example")
        ' Unlike the email lookups, this call returns the Name of the matched row rather than a
        ' DataSet.
        Assert.Equal("Steel Co", suppliers.GetByEDIReference("EDI-1"))
        Expect("p_obj_supplier_getbyedireference", "@EDIReference=EDI-1")
    End Sub

    <Fact>
    Public Sub Doc13_ReferenceInUse_IsNotUnique()
        StandIn.Reset()
        ' Each check now finds supplier 2 while asking about supplier 1, so the reference counts
        ' as taken and every call returns False.
        StandIn.Load(StandIn.MakeTable("p_obj_supplier_unique_edireference", "SupplierID", {2}),
                     StandIn.MakeTable("p_obj_supplier_unique_rollrefedireference", "SupplierID", {2}),
                     StandIn.MakeTable("p_obj_supplier_unique_purchaseorderedireference", "SupplierID", {2}))
        Dim suppliers As New Supplier("tester", StandIn.Url)
        Assert.False(suppliers.UniqueEDIReference(1, "EDI-1"))
        Assert.False(suppliers.UniqueRollRefEDIReference(1, "EDI-1"))
        Assert.False(suppliers.UniquePOEDIReference(1, "EDI-1", False))
    End Sub

    <Fact>
    Public Sub Doc14_PaymentTermsAndTemplates()
        Crud(New PaymentTerms("tester", StandIn.Url), "PaymentTerms", "p_obj_PaymentTerms")
        Dim templates As New AdditionTemplate("tester", StandIn.Url)
        Crud(templates, "AdditionTemplate", "p_obj_additiontemplate")
        ' The new ID comes from the procedure's ID column: 12 is expected even though the template
        ' sent had ID 3.
        StandIn.Load(StandIn.MakeTable("p_obj_additiontemplate_save_as_new", "ID", {12}))
        Assert.Equal(12, templates.SaveAsNew(Data(StandIn.MakeTable("AdditionTemplate", "AdditionTemplateID,Name", {3, "Galvanise"}))))
        Assert.Contains("<Name>Galvanise</Name>", StandIn.Sent("p_obj_additiontemplate_save_as_new")("@XML"))
    End Sub

    <Fact>
    Public Sub Doc19_GoodsReceipts()
        StandIn.Reset()
        Dim receipts As New PurchaseOrderReceipt("tester", StandIn.Url)
        Assert.Equal(1, receipts.Insert(Data(StandIn.MakeTable("PurchaseOrderReceipt", "PurchaseOrderReceiptID,Name", {0, "GRN-1"}))))
        ' Items and additions are joined on RelationKey. Item a has no additions and item b has
        ' both, which is why Rows(1) is expected to have two children.
        StandIn.Load(StandIn.MakeTable("p_obj_PurchaseOrderReceipt_getbyid", "PurchaseOrderReceiptID,Name", {1, "GRN-1"}),
                     StandIn.MakeTable("p_obj_PurchaseOrderReceipt_getbyid_2", "Field", {"Name"}),
                     StandIn.MakeTable("p_obj_PurchaseOrderReceipt_getbyid_3", "PurchaseOrderReceiptItemID,RelationKey", {1, "a"}, {2, "b"}),
                     StandIn.MakeTable("p_obj_PurchaseOrderReceipt_getbyid_4", "Field", {"Qty"}),
                     StandIn.MakeTable("p_obj_PurchaseOrderReceipt_getbyid_5", "AdditionID,RelationKey", {1, "b"}, {2, "b"}),
                     StandIn.MakeTable("p_obj_currencyconversions", "CurrencyID,Rate", {2, 1.1}, {5, 0.9}),
                     StandIn.MakeTable("p_obj_purchaseorder_getpobysupplier", "PurchaseOrderID", {30}, {31}),
                     StandIn.MakeTable("p_obj_purchaseorder_receipt_prefill", "PurchaseOrderItemID", {301}),
                     StandIn.MakeTable("p_obj_purchaseorder_receipt_prefill_2", "AdditionID", {9}))
        Dim held = receipts.GetByID(1)
        Assert.Equal(2, held.Tables("PurchaseOrderReceiptItem").Rows(1).GetChildRows("Addition").Length)
        receipts.Update(held)
        ' An empty name filter still returns the single receipt.
        Assert.Equal(1, receipts.Search({10, DBNull.Value, ""}).Tables("PurchaseOrderReceipt").Rows.Count)
        receipts.Delete(held)
        receipts.Delete(1)
        Assert.Equal({"p_obj_PurchaseOrderReceipt_insert", "p_obj_PurchaseOrderReceipt_getbyid", "p_obj_PurchaseOrderReceipt_update", "p_obj_PurchaseOrderReceipt_search", "p_obj_PurchaseOrderReceipt_delete", "p_obj_purchaseorderreceipt_deletebyid"}, StandIn.Procedures().ToArray())

        ' The lines name currency 2 twice and currency 5 once. Only the distinct IDs 2 and 5 are
        ' expected in the XML sent, in first-seen order, and the facility and date travel as
        ' separate parameters.
        Dim rates = receipts.GetCurrencies(StandIn.MakeTable("Lines", "CurrencyID,Qty", {2, 1}, {2, 4}, {5, 3}), 7, #2026-02-01#)
        Assert.Equal(2, rates.Tables("CurrencyConversions").Rows.Count)
        Expect("p_obj_currencyconversions", "@ToFacilityID=7;@ExchangeRateDate=2026-02-01T00:00:00")
        Dim sentIds = XElement.Parse(StandIn.Sent("p_obj_currencyconversions")("@XML")).Elements("Currency").Select(Function(c) CStr(c.Element("CurrencyID")))
        Assert.Equal({"2", "5"}, sentIds.ToArray())
        ' GetSupplierPOList sends only @SupplierID. SearchReceivabletitems below calls the same
        ' procedure with @FacilityID added.
        Assert.Equal("Purchaseorders", receipts.GetSupplierPOList(4).DataSetName)
        Expect("p_obj_purchaseorder_getpobysupplier", "@SupplierID=4")
        ' The prefill procedure's second result set becomes the Addition table, and this
        ' two-argument call sends no @DeliveryLineFacility parameter.
        Dim prefill = receipts.PrefillReceipt(30, 2)
        Assert.Equal(9, prefill.Tables("Addition").Rows(0)(0))
        Expect("p_obj_purchaseorder_receipt_prefill", "@id=30;@FacilityID=2")
        Assert.False(StandIn.Sent("p_obj_purchaseorder_receipt_prefill").ContainsKey("@DeliveryLineFacility"))
        ' Sent builds its dictionary with a case-insensitive comparer, so "@xml" here and "@XML"
        ' elsewhere both find the parameter.
        receipts.ReverseLines(Data(StandIn.MakeTable("Lines", "TransactionLineID", {1}, {2})))
        Assert.Contains("<TransactionLineID>2</TransactionLineID>", StandIn.Sent("p_obj_iteminventory_trans_reverse")("@xml"))
        Udfs(receipts, "InventoryTransfer", "PurchaseOrderReceipt")

        Dim items As New PurchaseOrderReceiptItem("tester", StandIn.Url)
        Crud(items, "PurchaseOrderReceiptItem", "p_obj_purchaseorderreceiptitem", search:=False, byId:=False)
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseorderreceipt_prefillfromorder", "PurchaseOrderItemID", {301}),
                     StandIn.MakeTable("p_obj_purchaseorderitem_receiving_search", "PurchaseOrderItemID", {301}, {302}))
        ' This two-argument GetByID reads the prefill-from-order procedure rather than a getbyid
        ' one, and it names its table PurchaseOrderReceiptItem.
        Assert.Equal("PurchaseOrderReceiptItem", items.GetByID(301, 0).Tables(0).TableName)
        Expect("p_obj_purchaseorderreceipt_prefillfromorder", "@PurchaseOrderItemID=301")
        ' The expected parameters pair the arguments by position: 4 as @id, PO* as @name, 30 as
        ' @p1, the first date as @p5, "203" as @p10, 2 as @p11 and the last date as @p12.
        Dim found = items.SearchReceiptitems(0, 4, "PO*", 30, 0, "", "", #2026-01-01#, #2026-02-01#, "", "", 1, "203", 2, #2026-02-02#)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Expect("p_obj_purchaseorderitem_receiving_search", "@id=4;@name=PO*;@p1=30;@p5=2026-01-01T00:00:00;@p10=203;@p11=2;@p12=2026-02-02T00:00:00")
        ' Sent reads the last call of a procedure, so the Expect below checks this call and not
        ' the earlier GetSupplierPOList one.
        Assert.Equal("PurchaseordersItems", items.SearchReceivabletitems(4, 2).DataSetName)
        Expect("p_obj_purchaseorder_getpobysupplier", "@SupplierID=4;@FacilityID=2")
    End Sub

    <Fact>
    Public Sub Doc19_NoSupplier_ReturnsNothingWithoutACall()
        StandIn.Reset()
        Dim items As New PurchaseOrderReceiptItem("tester", StandIn.Url)
        ' Supplier 0 makes both searches return Nothing before any procedure is called, so the
        ' command record stays empty after the reset.
        Assert.Null(items.SearchReceiptitems(0, 0, "", 0, 0, "", "", Today, Today, "", "", 0, ""))
        Assert.Null(items.SearchReceivabletitems(0))
        Assert.Empty(StandIn.Procedures())
    End Sub

    <Fact>
    Public Sub Doc20_SupplierReturns()
        Dim returns As New PurchaseOrderReturn("tester", StandIn.Url)
        Crud(returns, "PurchaseOrderReturn", "p_obj_PurchaseOrderReturn")
        ' The four arguments map in order to @ID, @InventoryID, @Quantity and
        ' @ItemInventoryTrackingGuidID. The quantity 2.5 is expected unrounded.
        returns.AddReturnLine(3, 40, 2.5, 6)
        Expect("p_obj_purchaseorderreturn_item_add", "@ID=3;@InventoryID=40;@Quantity=2.5;@ItemInventoryTrackingGuidID=6")
        Udfs(returns, "InventoryTransfer", "PurchaseOrderReturn")
    End Sub

    <Fact>
    Public Sub Doc21_PurchaseInvoices()
        Dim invoices As New PurchaseInvoice("tester", StandIn.Url)
        Crud(invoices, "PurchaseInvoice", "p_obj_purchaseinvoice")
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseinvoice_getitems", "PurchaseInvoiceItemID", {1}, {2}),
                     StandIn.MakeTable("p_obj_purchaseinvoice_getitems_2", "PurchaseInvoiceCreditID", {5}),
                     StandIn.MakeTable("p_obj_purchaseinvoiceitem_get_receipts", "TransactionLineID", {11}),
                     StandIn.MakeTable("p_obj_purchaseinvoiceitem_get_additions", "AdditionID", {21}))
        Dim lines = StandIn.MakeTable("Lines", "TransactionLineID,Qty", {11, 2}, {12, 1})
        ' The DataTable overload sends all the lines as XML in one call. The overload below sends
        ' a single line as scalars, with the contract list "9,10" passed as one string.
        invoices.AddReceipt(lines)
        Assert.Contains("<ReceiptLines>", StandIn.Sent("p_obj_purchaseinvoiceitem_add_receipts")("@xml"))
        invoices.AddReceipt(11, 2.5, 3, "9,10")
        Expect("p_obj_purchaseinvoiceitem_add_receipts", "@id=11;@qty=2.5;@PurchaseInvoiceID=3;@ContractID=9,10")
        ' The items procedure's second result set becomes the PurchaseInvoiceCredit table.
        Dim items = invoices.GetPurchaseInvoiceItems(3)
        Assert.Equal(2, items.Tables("PurchaseInvoiceItem").Rows.Count)
        Assert.Equal(5, items.Tables("PurchaseInvoiceCredit").Rows(0)(0))
        Assert.Equal("Receipts", invoices.GetReceipt(4, 2).DataSetName)
        Expect("p_obj_purchaseinvoiceitem_get_receipts", "@id=4;@FacilityID=2")
        ' A FacilityID of 0 is left out of this call, and AddAddition below leaves out an empty
        ' contract string. SearchCreditableInvoices, by contrast, sends @FacilityID=0.
        Assert.Equal(21, invoices.GetPurchaseInvoiceAdditions(4, 0).Tables(0).Rows(0)(0))
        Assert.False(StandIn.Sent("p_obj_purchaseinvoiceitem_get_additions").ContainsKey("@FacilityID"))
        invoices.AddAddition(21, 3, 1.5, "")
        Expect("p_obj_purchaseinvoiceitem_add_additions", "@id=21;@qty=1.5;@PurchaseInvoiceID=3")
        Assert.False(StandIn.Sent("p_obj_purchaseinvoiceitem_add_additions").ContainsKey("@ContractID"))

        Dim invoiceItems As New PurchaseInvoiceItem("tester", StandIn.Url)
        Crud(invoiceItems, "PurchaseInvoiceItem", "p_obj_purchaseinvoiceitem", search:=False)
        invoiceItems.DeletePurchaseInvoiceItemByID(8)
        Expect("p_obj_purchaseinvoiceitem_deletebyid", "@id=8")
        ' Deleting through a DataSet sends every row in one XML parameter, so row 9 appears
        ' alongside row 8.
        invoiceItems.DeletePurchaseInvoiceItem(Data(StandIn.MakeTable("PurchaseInvoiceItem", "PurchaseInvoiceItemID", {8}, {9})))
        Assert.Contains("<PurchaseInvoiceItemID>9</PurchaseInvoiceItemID>", StandIn.Sent("p_obj_purchaseinvoiceitem_delete")("@XML"))

        Dim credits As New PurchaseInvoiceCredit("tester", StandIn.Url)
        Crud(credits, "PurchaseInvoiceCredit", "p_obj_purchaseinvoicecredit", search:=False)
        StandIn.Load(StandIn.MakeTable("p_obj_purchaseinvoicecredit_getinvoices", "PurchaseInvoiceID", {3}),
                     StandIn.MakeTable("p_obj_purchaseinvoicecredit_invoiceitem_search", "PurchaseInvoiceItemID", {1}, {2}))
        Assert.Equal(3, credits.SearchCreditableInvoices(4, 0).Tables("PurchaseInvoice").Rows(0)(0))
        Expect("p_obj_purchaseinvoicecredit_getinvoices", "@SupplierID=4;@FacilityID=0")
        ' The arguments map to rows 50, credit 5, supplier 4, facility 2 and filters p1 to p6. The
        ' zero filters p2 and p3 and the single-space p5 are dropped, which the exact key list
        ' below confirms, with @username first.
        Assert.Equal(2, credits.SearchCreditableInvoicesItems(50, 5, 4, 2, 9, 0, 0, 1, " ", "UB*").Tables("PurchaseInvoiceItem").Rows.Count)
        Expect("p_obj_purchaseinvoicecredit_invoiceitem_search", "@rows=50;@SupplierID=4;@FacilityID=2;@PurchaseInvoiceCreditID=5;@p1=9;@p4=1;@p6=UB*")
        Assert.Equal({"@username", "@rows", "@SupplierID", "@FacilityID", "@PurchaseInvoiceCreditID", "@p1", "@p4", "@p6"}, StandIn.Sent("p_obj_purchaseinvoicecredit_invoiceitem_search").Keys.ToArray())
    End Sub

    <Fact>
    Public Sub Doc22_RollReferences()
        Dim rolls As New RollReference("tester", StandIn.Url)
        Crud(rolls, "RollReference", "p_obj_rollreference")
        StandIn.Load(StandIn.MakeTable("p_obj_ItemSupplier_Search", "ItemID", {1}, {2}),
                     StandIn.MakeTable("p_obj_rollreference_get_for_nesting", "RollReferenceID", {6}))
        ' The supplier items come back in a table named SUPPLIERITEMS, and the parameter names use
        ' an upper-case P.
        Assert.Equal(2, rolls.GetSupplierItems(10, 4, "UB*", 1, "203", 0).Tables("SUPPLIERITEMS").Rows.Count)
        Expect("p_obj_ItemSupplier_Search", "@rows=10;@id=4;@name=UB*;@P1=1;@P2=203;@P3=0")
        ' The rows passed are sent as XML, and 1 is sent as @GetRollRef. The result table is named
        ' RollingReferences.
        Dim nesting = rolls.GetForNesting(Data(StandIn.MakeTable("RollReference", "RollReferenceID", {6}, {7})), 1)
        Assert.Equal(6, nesting.Tables("RollingReferences").Rows(0)(0))
        Expect("p_obj_rollreference_get_for_nesting", "@GetRollRef=1")
        Assert.Contains("<RollReferenceID>7</RollReferenceID>", StandIn.Sent("p_obj_rollreference_get_for_nesting")("@xml"))
    End Sub
End Class
