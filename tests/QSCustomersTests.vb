''' <summary>EST jobs of QS, Customers and Contact, and the rules and branches the EST jobs rest on.</summary>
Partial Public Class EstimatingTests
    ''' <summary>
    ''' Each Crud call pairs an object with its procedure prefix and its comma-separated table list.
    ''' The rule class passes "QSCategory" as the fourth argument, not its own name, and only the
    ''' category passes True.
    ''' </summary>
    <Fact>
    Public Sub Est18_QSMasterData()
        Crud(New QS.QSCategoryRule("tester", StandIn.Url), "p_obj_qs_category_rule", "QSCategoryRule,QSCategoryRule_Meta", "QSCategory")
        Crud(New QS.QSCategorySet("tester", StandIn.Url), "p_obj_qs_category_set", "QSCategorySet,QSCategorySet_Meta", "QSCategorySet")
        Dim category As New QS.QSCategory("tester", StandIn.Url)
        Crud(category, "p_obj_qs_category", "QSCategory,QSCategory_Meta", "QSCategory", True)

        StandIn.Load(StandIn.MakeTable("p_obj_qs_category_getrules", "RuleID", {1}, {2}), StandIn.MakeTable("p_obj_qs_category_save_as_new", "ID", {51}))
        Dim rules = category.Getrules(3)
        ' Both the data set and its first table are named QSCategoryRules. The sent parameters are
        ' compared as text, so category 3 is checked as "3".
        Assert.Equal("QSCategoryRules|QSCategoryRules|2", rules.DataSetName & "|" & rules.Tables(0).TableName & "|" & rules.Tables(0).Rows.Count)
        Assert.Equal("3", StandIn.Sent("p_obj_qs_category_getrules")("@id"))
        ' SaveAsNew returns the 51 from the save_as_new result and sends the row as XML.
        Assert.Equal(51, category.SaveAsNew(Data("QSCategory", "QSCategoryID,Name", {3, "Beams"})))
        Assert.Contains("<Name>Beams</Name>", StandIn.Sent("p_obj_qs_category_save_as_new")("@XML"))
    End Sub

    <Fact>
    Public Sub Est19_QSAnalyses()
        Crud(New QS.QSAnalysisCategoryRule("tester", StandIn.Url), "p_obj_qs_analysis_category_rule", "QSAnalysisCategoryRule,QSAnalysisCategoryRule_Meta", "QSAnalysisCategory")
        Dim category As New QS.QSAnalysisCategory("tester", StandIn.Url)
        Crud(category, "p_obj_qs_analysis_category", "QSAnalysisCategory,QSAnalysisCategory_Meta", "QSAnalysisCategory")
        Dim analysis As New QS.QSAnalysis("tester", StandIn.Url)
        Crud(analysis, "p_obj_qs_analysis", "QSAnalysis,QSAnalysis_Meta", "QSAnalysis")

        StandIn.Load(StandIn.MakeTable("p_obj_qs_analysis_get_categories", "QSAnalysisCategoryID", {1}, {2}), StandIn.MakeTable("p_obj_qs_analysis_get_categories_2", "Node", {"root"}),
                     StandIn.MakeTable("p_obj_qs_analysis_get_categories_listings", "ListingID", {4}),
                     StandIn.MakeTable("p_obj_qs_analysis_get_categories_unassigned_listings", "ListingID", {5}),
                     StandIn.MakeTable("p_obj_qs_analysis_get_revised_listings", "MarkItemID", {6}),
                     StandIn.MakeTable("p_obj_qs_analysis_category_add", "ID", {61}), StandIn.MakeTable("p_obj_qs_analysis_category_set_add", "ID", {62}),
                     StandIn.MakeTable("p_obj_qs_analysis_category_copy", "ID", {63}), StandIn.MakeTable("p_obj_qs_analysis_category_delete_itemlistings", "ID", {1}),
                     StandIn.MakeTable("p_obj_qs_analysis_category_save_as_new", "ID", {64}), StandIn.MakeTable("p_obj_qs_analysis_category_getrules", "RuleID", {1}))
        ' The two result sets are renamed QSAnalysisCategories and QSAnalysisTreeData.
        Dim categories = analysis.GetCategories(3)
        Assert.Equal({"QSAnalysisCategories", "QSAnalysisTreeData"}, Names(categories))
        ' The second argument, not the analysis ID, is what goes out as @QSAnalysisCategoryID.
        Assert.Equal("QSAnalysisCategoriesListings", analysis.GetCategoriesListings(3, 1).Tables(0).TableName)
        Assert.Equal("1", StandIn.Sent("p_obj_qs_analysis_get_categories_listings")("@QSAnalysisCategoryID"))
        Assert.Equal(5, analysis.GetCategoriesUnassignedListings(3).Tables("QSAnalysisCategoriesUnassignedListings").Rows(0)("ListingID"))
        Assert.Equal(6, analysis.GetCategoriesRevisedListingItems(3).Tables("QSAnalysisCategoriesRevisedListingItems").Rows(0)("MarkItemID"))
        ' The method calls p_obj_qs_analysis_get_itemlistings, whose name differs from the
        ' method's. True and False go out as "1" and "0".
        analysis.ImportItemListings(1, "Phase 1", "Lot A", True, False)
        Dim sent = StandIn.Sent("p_obj_qs_analysis_get_itemlistings")
        Assert.Equal({"1", "Phase 1", "Lot A", "1", "0"}, {sent("@QSAnalysisCategoryID"), sent("@PhaseName"), sent("@LotName"), sent("@RemoveManualListedItems"), sent("@IncludeFittings")})
        analysis.Calculate(1)
        Assert.Equal("1", StandIn.Sent("p_obj_qs_analysis_calculate")("@QSAnalysisCategoryID"))
        ' The first ID is the target category and the second the source. The listing rows travel
        ' as XML in @Listings.
        analysis.MoveItems(2, 1, Data("Listing", "ListingID", {4}, {5}))
        sent = StandIn.Sent("p_obj_qs_analysis_move_items")
        Assert.Equal("2|1", sent("@QSToAnalysisCategoryID") & "|" & sent("@QSFromAnalysisCategoryID"))
        Assert.Contains("<ListingID>5</ListingID>", sent("@Listings"))
        analysis.DeleteCategory(2)
        Assert.Equal("2", StandIn.Sent("p_obj_qs_analysis_category_delete")("@QSAnalysisCategoryID"))
        ' Only the mark item 6 is checked among the sent values.
        analysis.DeleteRevisedListingItem(3, 6)
        Assert.Equal("6", StandIn.Sent("p_obj_qs_analysis_revised_listing_delete")("@MarkItemID"))

        ' AddExistingCategory returns 61 from the add result, and its four arguments map in order
        ' to the analysis, category, name and description parameters.
        Assert.Equal(61, category.AddExistingCategory(3, 7, "Beams", "All beams"))
        sent = StandIn.Sent("p_obj_qs_analysis_category_add")
        Assert.Equal({"3", "7", "Beams", "All beams"}, {sent("@QSAnalysisID"), sent("@QSCategoryID"), sent("@QSAnalysisCategoryName"), sent("@QSAnalysisCategoryDescription")})
        Assert.Equal(62, category.AddExistingCategorySet(3, 8))
        Assert.Equal("8", StandIn.Sent("p_obj_qs_analysis_category_set_add")("@QSCategorySetID"))
        ' The categories to copy go as XML in @QSAnalysisCategories, and 63 comes back.
        Assert.Equal(63, category.CopyCategory(3, Data("QSAnalysisCategory", "QSAnalysisCategoryID", {1}, {2})))
        Assert.Contains("<QSAnalysisCategoryID>2</QSAnalysisCategoryID>", StandIn.Sent("p_obj_qs_analysis_category_copy")("@QSAnalysisCategories"))
        ' The listing ID is sent as @QSAnalysisListingID, and the 1 returned comes from the
        ' result's ID column.
        Assert.Equal(1, category.DeleteItemListing(4))
        Assert.Equal("4", StandIn.Sent("p_obj_qs_analysis_category_delete_itemlistings")("@QSAnalysisListingID"))
        Assert.Equal(64, category.SaveAsNew(Data("QSAnalysisCategory", "QSAnalysisCategoryID", {1})))
        Assert.Equal("QSAnalysisCategoryRules", category.GetRules(1).Tables(0).TableName)
    End Sub

    <Fact>
    Public Sub Est20_Customers()
        Dim customer As New Customers.Customer("tester", StandIn.Url)
        ' Addresses 5 (Leeds) and 6 (York) belong to customer 2, and contact Ann points at
        ' AddressID 6.
        Dim children = {StandIn.MakeTable("CustomerMeta", "CustomerID,Note", {2, "m"}), StandIn.MakeTable("Address", "CustomerID,AddressID,Town", {2, 5, "Leeds"}, {2, 6, "York"}),
                        StandIn.MakeTable("AddressMeta", "CustomerID,Note", {2, "m"}), StandIn.MakeTable("Contact", "CustomerID,AddressID,Name", {2, 6, "Ann"})}
        ' Crud takes the child tables through the children argument and expects five tables in the
        ' customer set.
        Crud(customer, "p_obj_customer", "Customer,Customer_Meta,Address,Address_Meta,Contact", "Customer", True, children:=children)
        StandIn.Load(children)
        StandIn.Load(StandIn.MakeTable("Customer", "CustomerID,Name", {2, "Beta"}))
        Dim found = customer.GetByID(2)
        ' The chain starts at address 6, goes down to its single Contact child, then back up
        ' through GetParentRow("Contact") and lands on Town "York". The relation named Contact
        ' therefore joins Address to Contact on AddressID.
        Assert.Equal("York", found.Tables("Address").Select("AddressID = 6")(0).GetChildRows("Contact").Single().GetParentRow("Contact")("Town"))

        ' The unique_edireference table is loaded with no rows for the first check.
        StandIn.Load(StandIn.MakeTable("p_obj_customer_unique_edireference", "CustomerID"),
                     StandIn.MakeTable("p_obj_customer_getbyedireference", "CustomerID,Name", {2, "Beta"}),
                     StandIn.MakeTable("p_obj_customer_getby_ediemail", "CustomerID", {2}, {3}))
        ' An empty result counts as unique. Once a row with CustomerID 3 is loaded, the same check
        ' returns False.
        Assert.True(customer.UniqueEDIReference(2, "EDI-1"))
        Assert.Equal("2|EDI-1", StandIn.Sent("p_obj_customer_unique_edireference")("@CustomerID") & "|" & StandIn.Sent("p_obj_customer_unique_edireference")("@EDIReference"))
        StandIn.Load(StandIn.MakeTable("p_obj_customer_unique_edireference", "CustomerID", {3}))
        Assert.False(customer.UniqueEDIReference(2, "EDI-1"))
        Assert.Equal("Beta", customer.GetByEDIReference("EDI-1").Tables(0).Rows(0)("Name"))
        ' The email address goes out as @Email, and both loaded customers come back.
        Assert.Equal(2, customer.GetByEDIEmail("orders@example.com").Tables(0).Rows.Count)
        Assert.Equal("orders@example.com", StandIn.Sent("p_obj_customer_getby_ediemail")("@Email"))
    End Sub

    <Fact>
    Public Sub Est21_SalesOrders()
        ' The item class passes Nothing where the order passes "SalesOrder".
        Crud(New Customers.SalesOrderItem("tester", StandIn.Url), "p_obj_salesorderitem", "SalesOrderItem,SalesOrderItem_Meta", Nothing)
        Dim order As New Customers.SalesOrder("tester", StandIn.Url)
        Crud(order, "p_obj_salesorder", "SalesOrder,SalesOrder_Meta", "SalesOrder")

        StandIn.Load(StandIn.MakeTable("p_obj_salesorder_getlines", "SalesOrderItemID", {1}, {2}), StandIn.MakeTable("p_obj_salesorder_getlines_2", "ColumnName", {"Qty"}),
                     StandIn.MakeTable("p_obj_Purchasing_GetEMailDetails", "Email", {"a@example.com"}),
                     StandIn.MakeTable("p_obj_sales_order_check_unprofitable_bars", "Count", {2}),
                     StandIn.MakeTable("p_obj_salesorder_getitemcustomer", "ItemID,Price", {7, 12.5}),
                     StandIn.MakeTable("p_obj_contract_select_milestone", "MilestoneID", {1}, {2}),
                     StandIn.MakeTable("p_obj_sales_order_item_contract_invoice_schedule", "ID", {71}))
        Dim lines = order.GetSalesOrderLines(4)
        Assert.Equal({"SalesOrderItem", "SalesOrderItem_Meta"}, Names(lines))
        ' The sales order's own GetSalesOrderLines leaves @UndeliveredOnly out, unlike the
        ' delivery's version further down.
        Assert.Equal("4|False", StandIn.Sent("p_obj_salesorder_getlines")("@SalesOrderID") & "|" & StandIn.Sent("p_obj_salesorder_getlines").ContainsKey("@UndeliveredOnly"))
        ' The order reuses p_obj_Purchasing_GetEMailDetails but keys it by @SalesOrderID, and
        ' names the result EMailDetails.
        Assert.Equal("EMailDetails", order.GetEMailDetails(4).Tables(0).TableName)
        Assert.Equal("4", StandIn.Sent("p_obj_Purchasing_GetEMailDetails")("@SalesOrderID"))
        ' The count 2 comes back from the result, and contract 9 is sent as @ContractID.
        Assert.Equal(2, order.CheckUnprofitableBars(9))
        Assert.Equal("9", StandIn.Sent("p_obj_sales_order_check_unprofitable_bars")("@ContractID"))
        Dim item As New Customers.SalesOrderItem("tester", StandIn.Url)
        ' Item 7, customer 2 and rate 1.25 map to @id, @CustomerID and @ExchangeRate. The set is
        ' named ItemCustomerObject and its table ItemCustomer.
        Dim prices = item.GetItemCustomer(7, 2, 1.25)
        Assert.Equal("ItemCustomerObject|ItemCustomer", prices.DataSetName & "|" & prices.Tables(0).TableName)
        Assert.Equal("7|2|1.25", String.Join("|", {"@id", "@CustomerID", "@ExchangeRate"}.Select(Function(k) StandIn.Sent("p_obj_salesorder_getitemcustomer")(k))))
        Assert.Equal(2, item.GetContractMilestones(9).Tables(0).Rows.Count)
        ' The schedule insert returns 71, and the value 1500.75 is sent as the text "1500.75".
        Assert.Equal(71, item.InsertContractMilestoneSchedule(4, 3, 1500.75))
        Dim sent = StandIn.Sent("p_obj_sales_order_item_contract_invoice_schedule")
        Assert.Equal({"4", "3", "1500.75"}, {sent("@SalesOrderID"), sent("@ContractInvoiceScheduleID"), sent("@ActualInvoiceValue")})
    End Sub

    <Fact>
    Public Sub Est22_Deliveries()
        Dim delivery As New Customers.SalesOrderDelivery("tester", StandIn.Url)
        ' Deliveries are inserted through p_obj_salesorder_createdelivery instead of a
        ' prefix-named insert procedure.
        Crud(delivery, "p_obj_salesorderdelivery", "SalesOrderDelivery,SalesOrderDelivery_Meta", "SalesOrderDelivery", insertProc:="p_obj_salesorder_createdelivery")

        StandIn.Load(StandIn.MakeTable("p_obj_salesorder_deliver_and_invoice", "SalesOrderDeliveryID", {1}), StandIn.MakeTable("p_obj_salesorder_deliver_and_invoice_2", "SalesInvoiceID", {8}),
                     StandIn.MakeTable("p_obj_salesorderdelivery_createinvoicexml", "Xml", {"<Invoice/>"}),
                     StandIn.MakeTable("p_obj_salesorderdelivery_add_inventoryline", "ID", {81}),
                     StandIn.MakeTable("p_obj_salesorderdelivery_getlines", "SalesOrderItemID", {1}), StandIn.MakeTable("p_obj_salesorderdelivery_getlines_2", "ItemInventoryID", {5}, {6}),
                     StandIn.MakeTable("p_obj_salesorder_getlines", "SalesOrderItemID", {1}), StandIn.MakeTable("p_obj_salesorder_getlines_2", "ColumnName", {"Qty"}),
                     StandIn.MakeTable("p_obj_userfield_get", "String1Label"), StandIn.MakeTable("p_obj_userfield_data_get", "String1Active"))
        Dim lines = Data("SalesOrderItem", "SalesOrderItemID,Quantity", {1, 2}, {2, 3})
        ' Only the delivery ID is checked, as @ID. The lines passed in are not inspected.
        delivery.AutomaticallyAllocateInventory(1, lines)
        Assert.Equal("1", StandIn.Sent("p_obj_salesorderdelivery_automatic_inventory_allocation")("@ID"))
        ' Both result sets are renamed here; the Renames test shows that only SalesOrderDelivery
        ' is named when a single set comes back.
        Assert.Equal({"SalesOrderDelivery", "SalesInvoice"}, Names(delivery.DeliverAndInvoice(lines)))
        Assert.Equal("<Invoice/>", delivery.CreateInvoiceXML(lines).Tables(0).Rows(0)(0))
        delivery.UpdateQtyToDeliverToZero(2, 77)
        Assert.Equal("2|77", StandIn.Sent("p_obj_salesorderitem_update_qty_to_deliver_to_zero")("@SalesOrderItemID") & "|" & StandIn.Sent("p_obj_salesorderitem_update_qty_to_deliver_to_zero")("@TransactionID"))
        delivery.UpdateQty(lines, 77)
        Assert.Contains("<Quantity>3</Quantity>", StandIn.Sent("p_obj_salesorderitem_update_quantity")("@XML"))
        ' The fourth argument 0 keeps @ItemInventoryTrackingGuidID off, 2.5 goes out as @Quantity,
        ' and 81 is returned.
        Assert.Equal(81, delivery.AddToInventory(1, 2, 5, 0, 2.5))
        Dim sent = StandIn.Sent("p_obj_salesorderdelivery_add_inventoryline")
        Assert.Equal("1|2|5|2.5|False", String.Join("|", {sent("@SalesOrderDeliveryID"), sent("@SalesOrderItemID"), sent("@ItemInventoryID"), sent("@Quantity"), sent.ContainsKey("@ItemInventoryTrackingGuidID")}))
        ' With 0 the tracking parameter is omitted; the OptionalParameters test shows a 9 being
        ' sent.
        delivery.DeleteFromInventory(81, 0)
        Assert.Equal("81|False", StandIn.Sent("p_obj_salesorderdelivery_delete_inventoryline")("@ID") & "|" & StandIn.Sent("p_obj_salesorderdelivery_delete_inventoryline").ContainsKey("@ItemInventoryTrackingGuidID"))
        ' Without the flag, @DisplayInstances is not sent.
        Assert.Equal({"SalesOrderItem", "Inventory"}, Names(delivery.GetSalesOrderDeliveryLines(1)))
        Assert.False(StandIn.Sent("p_obj_salesorderdelivery_getlines").ContainsKey("@DisplayInstances"))
        Assert.Equal({"SalesOrderItem", "SalesOrderItem_Meta"}, Names(delivery.GetSalesOrderLines(4)))
        ' The delivery's version of GetSalesOrderLines sends @UndeliveredOnly=1.
        Assert.Equal("1", StandIn.Sent("p_obj_salesorder_getlines")("@UndeliveredOnly"))

        Dim fields = delivery.GetUserFields()
        ' Forty rows are expected, although the loaded userfield_get table holds no rows.
        Assert.Equal(40, fields.Tables(0).Rows.Count)
        delivery.UpdateUserFields(fields)
        Assert.Equal(0, delivery.GetUserFieldData(1).Tables(0).Rows.Count)
        ' The row with ColumnName String1 and value "Bay 4" reaches the XML as the element
        ' String1, so each row's ColumnName becomes an element name.
        delivery.UpdateUserFieldData(1, Data("UserFieldData", "ColumnName,Value", {"String1", "Bay 4"}))
        ' All four user-field procedures send the same @SystemObjectName, "InventoryTransfer".
        Assert.Equal({"InventoryTransfer"}, {"p_obj_userfield_get", "p_obj_userfield_update", "p_obj_userfield_data_get", "p_obj_userfield_data_update"}.Select(Function(p) StandIn.Sent(p)("@SystemObjectName")).Distinct())
        Assert.Contains("<String1>Bay 4</String1>", StandIn.Sent("p_obj_userfield_data_update")("@XML"))
    End Sub

    <Fact>
    Public Sub Est23_SalesInvoices()
        Crud(New Customers.SalesInvoiceItem("tester", StandIn.Url), "p_obj_salesinvoiceitem", "SalesInvoiceItem,SalesInvoiceItem_Meta", Nothing)
        Dim invoice As New Customers.SalesInvoice("tester", StandIn.Url)
        ' Invoices are inserted through p_obj_salesorderdelivery_createinvoice.
        Crud(invoice, "p_obj_salesinvoice", "SalesInvoice,SalesInvoice_Meta", "SalesInvoice", insertProc:="p_obj_salesorderdelivery_createinvoice")
        ' The update XML carries the SalesInvoice_Meta table as well as the invoice.
        Assert.Contains("<SalesInvoice_Meta>", StandIn.Sent("p_obj_salesinvoice_update")("@XML"))

        StandIn.Load(StandIn.MakeTable("p_obj_salesinvoice_getlines", "SalesInvoiceItemID", {1}, {2}), StandIn.MakeTable("p_obj_salesinvoice_getlines_2", "ColumnName", {"Qty"}),
                     StandIn.MakeTable("p_obj_salesinvoice_getcontractmarks", "MarkID", {1}, {2}),
                     StandIn.MakeTable("p_obj_salesinvoice_getqsanalysismarks", "MarkID", {3}))
        Assert.Equal({"SalesInvoiceItem", "SalesInvoiceItem_Meta"}, Names(invoice.GetSalesInvoiceLines(1)))
        Assert.Equal("1", StandIn.Sent("p_obj_salesinvoice_getlines")("@SalesInvoiceID"))
        ' Schedule 0 leaves @ContractInvoiceScheduleID out, while contract 9 and invoice 1 go out
        ' as @ID and @SalesInvoiceID.
        Dim marks = invoice.GetContractMarks(9, 1, 0)
        Assert.Equal("ContractMarks|2", marks.Tables(0).TableName & "|" & marks.Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_salesinvoice_getcontractmarks")
        Assert.Equal("9|1|False", sent("@ID") & "|" & sent("@SalesInvoiceID") & "|" & sent.ContainsKey("@ContractInvoiceScheduleID"))
        ' Invoice 1, analysis 3 and schedule 4 are sent as plain parameters, and the category rows
        ' go as XML in @QSAnalysisCategories.
        Assert.Equal(3, invoice.GetQSAnalysisMarks(1, 3, Data("QSAnalysisCategory", "QSAnalysisCategoryID", {1}, {2}), 4).Tables(0).Rows(0)("MarkID"))
        sent = StandIn.Sent("p_obj_salesinvoice_getqsanalysismarks")
        Assert.Equal("1|3|4", sent("@SalesInvoiceID") & "|" & sent("@QSAnalysisID") & "|" & sent("@ContractInvoiceScheduleID"))
        Assert.Contains("<QSAnalysisCategoryID>2</QSAnalysisCategoryID>", sent("@QSAnalysisCategories"))
        Dim item As New Customers.SalesInvoiceItem("tester", StandIn.Url)
        ' InsertMarks goes to p_obj_salesinvoice_insertcontractmarks with the marks as XML and the
        ' invoice as @SalesInvoiceID.
        item.InsertMarks(Data("Mark", "MarkID", {1}, {2}), 1)
        Assert.Contains("<MarkID>2</MarkID>", StandIn.Sent("p_obj_salesinvoice_insertcontractmarks")("@XML"))
        Assert.Equal("1", StandIn.Sent("p_obj_salesinvoice_insertcontractmarks")("@SalesInvoiceID"))
    End Sub

    <Fact>
    Public Sub Est24_Contacts()
        Dim contact As New Contact.Contact("tester", StandIn.Url)
        Crud(contact, "p_obj_contact", "Contact,Contact_Meta", "Contact")

        StandIn.Load(StandIn.MakeTable("p_obj_contact_get_emailsize", "Size", {10.5}),
                     StandIn.MakeTable("p_obj_contact_address_picklist", "AddressID,ContactID", {1, 2}, {1, 3}))
        Dim contacts = Data("Contact", "ContactID,Email", {2, "a@example.com"}, {3, "b@example.com"})
        ' GetMaxEmailSize returns the 10.5 from the result, after sending the contacts as XML.
        Assert.Equal(10.5, contact.GetMaxEmailSize(contacts))
        Assert.Contains("b@example.com", StandIn.Sent("p_obj_contact_get_emailsize")("@XML"))
        ' False is sent as @ActiveState "0" and 3 as @id, so the argument order differs from the
        ' check order.
        contact.BatchUpdate(False, 3)
        Assert.Equal("3|0", StandIn.Sent("p_obj_contact_batchupdate")("@id") & "|" & StandIn.Sent("p_obj_contact_batchupdate")("@ActiveState"))
        ' The arguments map to @ID, @TypeID and @Contact, with True sent as "1".
        Assert.Equal(2, contact.GetAddressContactPickList(4, 1, True).Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_contact_address_picklist")
        Assert.Equal({"4", "1", "1"}, {sent("@ID"), sent("@TypeID"), sent("@Contact")})
        contact.OutlookImport(contacts, 1, 2, 3)
        sent = StandIn.Sent("p_obj_contact_outlook_import")
        ' The three options go out in order under lower-case names, and the contacts go as @xml.
        Assert.Equal({"1", "2", "3"}, {sent("@companyoption"), sent("@addressoption"), sent("@contactoption")})
        Assert.Contains("a@example.com", sent("@xml"))
    End Sub

    ' ---- Rules, branches and error paths the EST jobs rest on ----

    <Fact>
    Public Sub NextName_WithoutANameDefaultIsEmpty()
        ' The estimate's Name default is DBNull, and the enquiry has no Name row at all. Both
        ' cases give an empty next name.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_getbyid", "EstimateID", {0}), StandIn.MakeTable("p_obj_estimate_getbyid_2", "ColumnName,Default", {"Name", DBNull.Value}, {"Notes", "x"}),
                     StandIn.MakeTable("p_obj_enquiry_getbyid", "EnquiryID", {0}), StandIn.MakeTable("p_obj_enquiry_getbyid_2", "ColumnName,Default", {"Status", "Open"}))
        Assert.Equal("", New Estimating.Estimate("tester", StandIn.Url).GetNextEstimateName())
        Assert.Equal("", New Estimating.Enquiry("tester", StandIn.Url).GetNextName())
    End Sub

    <Fact>
    Public Sub EnquiryNotes_GoApartUnwrappedAndNullAsEmpty()
        StandIn.Reset()
        Dim enquiry As New Estimating.Enquiry("tester", StandIn.Url)
        Dim rows = Data("Enquiry", "EnquiryID,Name,Notes", {0, "Depot", DBNull.Value}, {0, "Yard", "second"})
        ' Two rows are inserted, and the first row's null Notes is sent as "" in its own @Notes
        ' parameter.
        Assert.Equal(1, enquiry.Insert(rows))
        Assert.Equal("", StandIn.Sent("p_obj_enquiry_insert")("@Notes"))
        rows.Tables(0).Rows(0)("Notes") = "call back"
        enquiry.Update(rows)
        ' Enquiry notes go out unwrapped, without the "|~" markers that purchase order notes get,
        ' and the caller's row keeps its plain text.
        Assert.Equal("call back", StandIn.Sent("p_obj_enquiry_update")("@Notes"))
        Assert.Equal("call back", rows.Tables(0).Rows(0)("Notes"))
    End Sub

    <Fact>
    Public Sub SinglePicks_GiveNothingUnlessExactlyOneTableOrRow()
        StandIn.Reset()
        ' Two summary rows, two usage tables, an empty supplier table and two percentage rows are
        ' loaded. The other calls have nothing loaded, and every pick below should come back as
        ' Nothing.
        StandIn.Load(StandIn.MakeTable("p_obj_estimate_getbyid_summary", "EstimateID", {4}, {4}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getitemusages", "ItemUsageID", {1}), StandIn.MakeTable("p_obj_estimate_itemlisting_getitemusages_2", "X", {1}),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getsupplier", "SupplierID"),
                     StandIn.MakeTable("p_obj_estimate_itemlisting_getusagefittingpercentages", "Percentage", {1.0}, {2.0}))
        Dim listing As New Estimating.EstimateItemListing("tester", StandIn.Url)
        Assert.Null(New Estimating.Estimate("tester", StandIn.Url).GetByID_Summary(4))
        Assert.Null(listing.ItemGetItemUsages(7))
        Assert.Null(New Estimating.EstimateAssemblyItem("tester", StandIn.Url).GetItemUsages(7))
        Assert.Null(listing.GetItemUsageProcesses(1, 7, 100, 50))
        Assert.Null(listing.ItemGetEstimateSupplier(7, 1))
        Assert.Null(listing.GetFittingProperties(1, 100))
    End Sub

    <Fact>
    Public Sub OptionalParameters_SentOnlyWhenGiven()
        StandIn.Reset()
        ' Seven result sets are loaded: the first unsuffixed, the rest suffixed _2 to _7.
        StandIn.Load(Enumerable.Range(1, 7).Select(Function(i) StandIn.MakeTable("p_obj_contractnesting_getestimatewizard" & If(i = 1, "", "_" & i), "N", {i})).ToArray())
        StandIn.Load(StandIn.MakeTable("p_obj_itempricematrix_getbyid", "Price", {1.0}), StandIn.MakeTable("p_obj_itemusage_search_ex", "ItemUsageID", {1}),
                     StandIn.MakeTable("p_obj_salesinvoice_getcontractmarks", "MarkID", {1}),
                     StandIn.MakeTable("p_obj_salesorderdelivery_getlines", "A", {1}), StandIn.MakeTable("p_obj_salesorderdelivery_getlines_2", "B", {1}))
        ' The fourth argument, 2, is what is expected as @MaterialSource.
        Call New Estimating.Estimate("tester", StandIn.Url).GetEstimateNestingWizard(Data("Item", "ItemID", {5}), "1", 3, 2, 1, True, True, True, Data("F", "FacilityID", {1}).Tables(0), 1, "3", 0, 0, 0, 0, 0, 0, 1)
        Assert.Equal("2", StandIn.Sent("p_obj_contractnesting_getestimatewizard")("@MaterialSource"))
        ' Of the trailing numbers, 6 maps to @UnitID, 10 to @StartNumber and 5 to @Increment. The
        ' 0 between them is not checked.
        Call New Estimating.EstimateSubSection("tester", StandIn.Url).CopySubsection(4, 3, "Copy", 1, "", 6, 0, 10, 5)
        Dim sent = StandIn.Sent("p_obj_estimate_subsection_copy")
        Assert.Equal({"6", "10", "5"}, {sent("@UnitID"), sent("@StartNumber"), sent("@Increment")})
        Call New Estimating.ItemPriceMatrix("tester", StandIn.Url).GetItemPriceMatrix(3, 1, 2)
        Assert.Equal("2", StandIn.Sent("p_obj_itempricematrix_getbyid")("@gradeid"))
        ' With the leading entries DBNull, @rows is left out while "Be*" and facility 2 are sent.
        Call New Estimating.ItemUsage("tester", StandIn.Url).Search_Ex({DBNull.Value, DBNull.Value, "Be*", 2})
        sent = StandIn.Sent("p_obj_itemusage_search_ex")
        Assert.Equal("Be*|2|False", sent("@name") & "|" & sent("@FacilityID") & "|" & sent.ContainsKey("@rows"))
        Dim delivery As New Customers.SalesOrderDelivery("tester", StandIn.Url)
        ' Passing True sends @DisplayInstances as "1".
        delivery.GetSalesOrderDeliveryLines(1, True)
        Assert.Equal("1", StandIn.Sent("p_obj_salesorderdelivery_getlines")("@DisplayInstances"))
        delivery.DeleteFromInventory(81, 9)
        Assert.Equal("9", StandIn.Sent("p_obj_salesorderdelivery_delete_inventoryline")("@ItemInventoryTrackingGuidID"))
        Call New Customers.SalesInvoice("tester", StandIn.Url).GetContractMarks(9, 1, 4)
        Assert.Equal("4", StandIn.Sent("p_obj_salesinvoice_getcontractmarks")("@ContractInvoiceScheduleID"))
    End Sub

    <Fact>
    Public Sub ItemUsage_CopyOntoItselfCallsNothing()
        StandIn.Reset()
        ' When the source and the target usage are both 2, no procedure is called.
        Call New Estimating.ItemUsage("tester", StandIn.Url).BatchUpdate_CopyUsage(2, 2, True, True, True)
        Assert.Empty(StandIn.Procedures())
    End Sub

    <Fact>
    Public Sub Renames_OnlyWhenTheTablesCameBack()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_salesorder_deliver_and_invoice", "SalesOrderDeliveryID", {1}))
        Dim extra As New Estimating.Extra("tester", StandIn.Url)
        ' With nothing loaded, these calls return sets with no tables, and renaming absent tables
        ' raises nothing.
        Assert.Equal(0, extra.GetExtraTypesEx().Tables.Count)
        Assert.Equal(0, extra.GetCalculationTypesEx().Tables.Count)
        Assert.Equal(0, New Estimating.EstimateAssembly("tester", StandIn.Url).GetEstimateAssemblyItems(1).Tables.Count)
        ' Only one deliver-and-invoice result set was loaded, so only SalesOrderDelivery is named.
        Assert.Equal({"SalesOrderDelivery"}, Names(New Customers.SalesOrderDelivery("tester", StandIn.Url).DeliverAndInvoice(Data("D", "ID", {1}))))
    End Sub

    <Fact>
    Public Sub ProcedureFailure_ReachesTheCaller()
        StandIn.Reset()
        ' Two procedures are set to fail, each with its own message.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_customer_unique_edireference", "EDI check failed"}, {"p_obj_enquiry_update", "Enquiry is locked"}))
        Assert.Equal("EDI check failed", Assert.ThrowsAny(Of Exception)(Sub() Call New Customers.Customer("tester", StandIn.Url).UniqueEDIReference(1, "E")).Message)
        Dim enquiry = Data("Enquiry", "EnquiryID,Notes", {1, "keep"})
        Assert.Equal("Enquiry is locked", Assert.ThrowsAny(Of Exception)(Sub() Call New Estimating.Enquiry("tester", StandIn.Url).Update(enquiry)).Message)
        ' After the failed update, the enquiry's Notes still hold "keep".
        Assert.Equal("keep", enquiry.Tables(0).Rows(0)("Notes"))
    End Sub
End Class
