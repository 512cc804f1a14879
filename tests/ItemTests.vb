''' <summary>ITEM jobs: items, stock, code tables, Essentials, nesting and EDI, run as a caller runs them.</summary>
Partial Public Class ItemTests
    ''' <summary>The values the last call of a procedure sent under these parameter names.</summary>
    Private Shared Function SentValues(procedure As String, ParamArray keys() As String) As String()
        ' The procedure's parameter dictionary goes straight to Values, so a missing name fails
        ' the test as well.
        Return Values(StandIn.Sent(procedure), keys)
    End Function

    Private Shared Function Values(sent As Dictionary(Of String, String), ParamArray keys() As String) As String()
        ' The keys are read in the order given. The Dictionary indexer throws KeyNotFoundException
        ' for a name that was not sent, so each call also checks that every name was sent.
        Return keys.Select(Function(k) sent(k)).ToArray()
    End Function

    Private Shared Function Lower(names As IEnumerable(Of String)) As String
        ' The names are lowercased so that procedures compare regardless of case; for example,
        ' p_obj_Item_getbyid and p_obj_item_getbyid are treated as equal.
        Return String.Join(",", names).ToLowerInvariant()
    End Function

    ''' <summary>A temporary import file with these elements under one root.</summary>
    Private Shared Function ImportFile(ParamArray elements() As String) As String
        ' GetTempFileName creates an empty file on disk, and WriteAllText then replaces its
        ' content with the wrapped elements.
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "<Root>" & String.Join("", elements) & "</Root>")
        Return file
    End Function

    ''' <summary>
    ''' Record calls as a caller makes them: Insert of two rows, Search (when searchProc is given), GetByID
    ''' answered with one table per alias, Update, Delete and Delete by ID (when byId); asserts the
    ''' procedures reached and returns the names of the GetByID tables.
    ''' </summary>
    Private Shared Function RunCrud(target As Base.BaseBusinessObject, prefix As String, tables As Integer, Optional searchProc As String = "", Optional insertProc As String = "", Optional byId As Boolean = True) As String
        ' The procedure names default from the prefix. For example, p_obj_iteminventorytransfer
        ' searches with p_obj_iteminventorytransfer_search. A searchProc of "-" skips Search
        ' altogether.
        If searchProc = "" Then searchProc = prefix & "_search"
        If insertProc = "" Then insertProc = prefix & "_insert"
        If searchProc <> "-" Then StandIn.Load(StandIn.MakeTable(searchProc, "ID,Name", {1, "Alpha"}, {2, "Beta"}))
        For i = 1 To tables
            ' For i = 1 the name is prefix_getbyid, and for i = 2 onward it gets "_2", "_3" and so
            ' on. With tables = 4, four result sets are loaded.
            StandIn.Load(StandIn.MakeTable(prefix & "_getbyid" & If(i = 1, "", "_" & i), "ID,Name", {2, "Beta"}))
        Next
        ' Insert of two new rows must return 1.
        Assert.Equal(1, target.Insert(Data(StandIn.MakeTable("Record", "RecordID,Name", {0, "Alpha"}, {0, "Beta"}))))
        Dim expected As New List(Of String) From {insertProc}
        If searchProc <> "-" Then
            Assert.Equal(2, target.Search({10, DBNull.Value, "B*"}).Tables(0).Rows.Count)
            ' The third search value is checked as the @name parameter.
            Assert.Equal("B*", StandIn.Sent(searchProc)("@name"))
            expected.Add(searchProc)
        End If
        Dim record = target.GetByID(2)
        Dim tableNames = Names(record)
        Assert.Equal("2", StandIn.Sent(prefix & "_getbyid")("@id"))
        record.Tables(0).Rows(0)("Name") = "Gamma"
        target.Update(record)
        Assert.Contains("Gamma", StandIn.Sent(prefix & "_update")("@XML"))
        ' No meta table may leak into the update XML.
        Assert.DoesNotContain("_Meta", StandIn.Sent(prefix & "_update")("@XML"))
        target.Delete(record)
        ' The delete procedure follows GetByID and Update in the expected order. The by-ID delete
        ' is appended only when byId is set.
        expected.AddRange({prefix & "_getbyid", prefix & "_update", prefix & "_delete"})
        If byId Then
            target.Delete(2)
            expected.Add(prefix & "_deletebyid")
        End If
        ' The full call list must match in order and count, lowercased and comma-joined. An extra
        ' or repeated procedure call fails here as well.
        Assert.Equal(Lower(expected), Lower(StandIn.Procedures()))
        Return tableNames
    End Function

    Private Shared Function Names(data As DataSet) As String
        ' The table names are joined in DataSet order, so a renamed or missing table shows up in
        ' the string.
        Return String.Join(",", data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
    End Function

    ''' <summary>Runs the four custom-field calls and asserts the object name each one sent.</summary>
    Private Shared Sub RunUserFields(target As Base.BaseBusinessObject, objectName As String)
        ' Both tables have a column but no rows. GetUserFields still returns 40 rows, and
        ' GetUserFieldData returns none.
        StandIn.Load(StandIn.MakeTable("p_obj_userfield_get", "String1Label"),
                     StandIn.MakeTable("p_obj_userfield_data_get", "String1Active"))
        Assert.Equal(40, target.GetUserFields().Tables(0).Rows.Count)
        Assert.Equal(objectName, StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))
        Assert.Equal(0, target.GetUserFieldData(3).Tables(0).Rows.Count)
        Assert.Equal(objectName, StandIn.Sent("p_obj_userfield_data_get")("@SystemObjectName"))
        ' Each ColumnName/Value row becomes an element of @XML; for example, String1 with "red"
        ' becomes <String1>red</String1>.
        target.UpdateUserFieldData(3, Data(StandIn.MakeTable("UserFieldData", "ColumnName,Value", {"String1", "red"}, {"Float2", 2.5})))
        Assert.Equal(objectName, StandIn.Sent("p_obj_userfield_data_update")("@SystemObjectName"))
        Assert.Contains("<String1>red</String1>", StandIn.Sent("p_obj_userfield_data_update")("@XML"))
        target.UpdateUserFields(Data(StandIn.MakeTable("UserFieldInfo", "ColumnName,Label,Active,Mandatory", {"String1", "Colour", True, False})))
        Assert.Equal(objectName, StandIn.Sent("p_obj_userfield_update")("@SystemObjectName"))
    End Sub

    <Fact>
    Public Sub Items_RecordsImportExportAndBatchCalls()
        StandIn.Reset()
        ' While HasSuppliers is True, Insert sends @HasSuppliers "1". Once it is False, the
        ' parameter is left out.
        Dim items As New Item.Item("tester", StandIn.Url) With {.HasSuppliers = True}
        Dim rows = Data(StandIn.MakeTable("Item", "ItemID,Name,Notes", {0, "UB 203", "first"}, {0, "PFC 100", "second"}))
        ' The first row's Notes goes out as its own @Notes parameter, and the second row only
        ' inside @XML.
        Assert.Equal(1, items.Insert(rows))
        Assert.Equal("first", StandIn.Sent("p_obj_Item_insert")("@Notes"))
        Assert.Equal("1", StandIn.Sent("p_obj_Item_insert")("@HasSuppliers"))
        Assert.Contains("<Notes>second</Notes>", StandIn.Sent("p_obj_Item_insert")("@XML"))
        items.HasSuppliers = False
        ' The third row gets ID 3 after the two earlier inserts. A DBNull Notes value is sent as
        ' an empty string.
        Assert.Equal(3, items.Insert(Data(StandIn.MakeTable("Item", "ItemID,Name,Notes", {0, "Plate", DBNull.Value}))))
        Assert.Equal("", StandIn.Sent("p_obj_Item_insert")("@Notes"))
        Assert.False(StandIn.Sent("p_obj_Item_insert").ContainsKey("@HasSuppliers"))

        ' Of the three stored names, "PFC 100" and "Plate" match "P*", so two rows come back.
        Dim found = items.Search({10, DBNull.Value, "P*"})
        Assert.Equal("Item", found.Tables(0).TableName)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Dim record = items.GetByID(2)
        Assert.Equal("ItemObject", record.DataSetName)
        record.Tables("Item").Rows(0)("Notes") = "checked"
        items.Update(record)
        Assert.Equal("checked", StandIn.Sent("p_obj_Item_update")("@Notes"))
        Assert.Equal("checked", items.GetByID(2).Tables(0).Rows(0)("Notes"))
        ' Deleting the record removes ID 2 and deleting by ID removes 3, so only "UB 203" is left.
        items.Delete(record)
        items.Delete(3)
        Assert.Equal("UB 203", items.Search({10, DBNull.Value, ""}).Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal("3", StandIn.Sent("p_obj_item_deletebyid")("@id"))

        StandIn.Load(StandIn.MakeTable("p_obj_item_import", "Status,Message", {0, ""}),
                     StandIn.MakeTable("p_obj_item_export", "Xml", {"<Item><ItemID>1</ItemID></Item>"}, {"<Item><ItemID>2</ItemID></Item>"}))
        ' Three Item elements with a batch size of 2 give two import calls. The last call carries
        ' only the third element under an Import root.
        items.Import(ImportFile("<Item><Name>A</Name></Item>", "<Item><Name>B</Name></Item>", "<Item><Name>C</Name></Item>"), 2)
        Assert.Equal(2, StandIn.Procedures().Where(Function(p) p = "p_obj_item_import").Count())
        Assert.Equal("<Import><Item><Name>C</Name></Item></Import>", StandIn.Sent("p_obj_item_import")("@XML"))
        Dim exported = items.Export("7")
        Assert.Equal("7", StandIn.Sent("p_obj_item_export")("@ID"))
        ' Export joins the returned XML rows and indents each child by two spaces.
        Assert.Contains(vbLf & "  <Item>", exported.Replace(vbCr, ""))

        Dim batch = Data(StandIn.MakeTable("Item", "ItemID,Name,Notes", {1, "UB 203", "n"}, {2, "UC 152", "m"}))
        items.BatchUpdate(batch)
        ' BatchUpdate sends @ExcludeSystemSuppliers as "0".
        Assert.Equal("0", StandIn.Sent("p_obj_item_batchupdate")("@ExcludeSystemSuppliers"))
        items.NestingWizardItemBatchUpdate(batch, 7)
        Assert.Equal("7", StandIn.Sent("p_obj_item_batchupdate_nesting_wizard")("@ItemID"))
        ' Only the ItemID column is written to the XML. No @OriginalContract is sent for these
        ' arguments.
        items.CopySupplierLengths(batch, 5, 6, 1, 9)
        Dim copied = StandIn.Sent("p_obj_item_copysupplierlengths")
        Assert.Equal("<NewDataSet>  <Item>    <ItemID>1</ItemID>  </Item>  <Item>    <ItemID>2</ItemID>  </Item></NewDataSet>", copied("@XML").Replace(vbCr, "").Replace(vbLf, ""))
        Assert.Equal({"5", "6", "9"}, Values(copied, "@OriginalSupplier", "@NewSupplier", "@NewContract"))
        Assert.False(copied.ContainsKey("@OriginalContract"))
        ' Unlike the stock-take calls, CopySupplierLengths leaves all three columns on the
        ' caller's table.
        Assert.Equal(3, batch.Tables(0).Columns.Count)
    End Sub

    ''' <summary>The eleven result sets of p_obj_item_view_status, shaped as ItemStatus and ItemStatus1 read them.</summary>
    Private Shared Sub LoadItemStatus(count As Integer)
        ' The count lets a test load fewer than all eleven sets and see how ItemStatus handles a
        ' short answer.
        Dim p = "p_obj_item_view_status"
        Dim shapes = {
            StandIn.MakeTable(p, "ItemID,Name", {1, "UB 203"}),
            StandIn.MakeTable(p & "_2", "ItemID,InventoryStatus,FacilityID,InventoryStatusID", {1, "Free", 1, 10}, {1, "Held", 1, 11}),
            StandIn.MakeTable(p & "_3", "InventoryStatus,Classification,FacilityID,InventoryStatusID", {"Free", "A", 1, 10}, {"Free", "B", 1, 10}),
            StandIn.MakeTable(p & "_4", "ItemID,PO", {1, "PO1"}),
            StandIn.MakeTable(p & "_5", "ItemID,SO", {1, "SO1"}),
            StandIn.MakeTable(p & "_6", "ItemID,WorkOrderType,FacilityID,WorkOrderTypeID", {1, "Cut", 1, 5}, {1, "Drill", 1, 6}),
            StandIn.MakeTable(p & "_7", "WorkOrderType,FacilityID,WorkOrderTypeID,ProductionWorkOrderID", {"Cut", 1, 5, 100}),
            StandIn.MakeTable(p & "_8", "ProductionWorkOrderID,Process", {100, "Saw"}),
            StandIn.MakeTable(p & "_9", "ItemID,TransactionID", {1, 7}),
            StandIn.MakeTable(p & "_10", "ItemID,LastPrice", {1, 2.5}),
            StandIn.MakeTable(p & "_11", "ItemID,LastSell", {1, 3.5})}
        ' Only the first count shapes are loaded.
        StandIn.Load(shapes.Take(count).ToArray())
    End Sub

    <Fact>
    Public Sub ItemViews_RelationsAndWrittenBackIDs()
        StandIn.Reset()
        Dim items As New Item.Item("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_item_getbyid_ex", "ItemID,Name", {4, "UB 203"}),
                     StandIn.MakeTable("p_obj_item_history", "ItemInventoryID,Qty", {1, 5}, {2, 3}),
                     StandIn.MakeTable("p_obj_item_history_2", "ItemInventoryID,TransactionID,TransactionName", {1, 70, "Receipt"}, {1, 71, "Issue"}),
                     StandIn.MakeTable("p_obj_item_history_3", "TransactionID,TransactionLineType", {70, "In"}),
                     StandIn.MakeTable("p_obj_item_get_alternategrades", "ItemID", {5}, {6}),
                     StandIn.MakeTable("p_obj_item_get_steelpicker_sectionsize", "SectionSize", {"203x133"}),
                     StandIn.MakeTable("p_obj_item_get_steelpicker_grade", "Grade", {"S355"}),
                     StandIn.MakeTable("p_obj_item_get_linear", "Result", {0}),
                     StandIn.MakeTable("p_obj_item_get_rates", "ItemID,Rate", {4, 1.5}),
                     StandIn.MakeTable("p_obj_item_check_items_exist", "Name,ItemID", {"6' bar", 40}, {"UB", 41}))
        ' ItemGetExtended returns a single row that can be indexed by column name.
        Assert.Equal("UB 203", items.ItemGetExtended(4)("Name"))
        ' A 0 second argument leaves out @SiteID. The third argument becomes
        ' @ItemInventoryTrackingGuidID.
        Dim history = items.ItemHistory(9, 0, 3)
        Assert.Equal("Item_History,Transactions,Transaction_Details", Names(history))
        ' The Transactions relation joins on ItemInventoryID, so inventory row 1 has both
        ' transaction 70 and transaction 71.
        Assert.Equal(2, history.Tables(0).Rows(0).GetChildRows("Transactions").Length)
        ' Transaction_Details joins on TransactionID, so transaction 70 reaches its "In" line.
        Assert.Equal("In", history.Tables(1).Rows(0).GetChildRows("Transaction_Details")(0)("TransactionLineType"))
        Dim sent = StandIn.Sent("p_obj_item_history")
        Assert.Equal("9", sent("@ID"))
        Assert.False(sent.ContainsKey("@SiteID"))
        Assert.Equal("3", sent("@ItemInventoryTrackingGuidID"))

        LoadItemStatus(11)
        ' ItemStatus links its eleven tables with ten relations. The third argument is sent as
        ' @MarkID, and no @ProductionWorkOrderID is sent.
        Dim status = items.ItemStatus(1, 0, 8)
        Assert.Equal(10, status.Relations.Count)
        ' Both "Free" detail rows share InventoryStatus, FacilityID and InventoryStatusID with the
        ' first status row, so they become its two children.
        Assert.Equal(2, status.Tables("Current Inventory Status").Rows(0).GetChildRows("Inventory Status Details").Length)
        ' The chain runs from work order type Cut (ID 5) to work order 100 and then to process
        ' Saw.
        Assert.Equal("Saw", status.Tables("Open Production Work Orders").Rows(0).GetChildRows("Production Work Order Details")(0).GetChildRows("Production Process Details")(0)("Process"))
        Assert.Equal("8", StandIn.Sent("p_obj_item_view_status")("@MarkID"))
        Assert.False(StandIn.Sent("p_obj_item_view_status").ContainsKey("@ProductionWorkOrderID"))
        ' ItemStatus1 sends its second argument as @ProductionWorkOrderID and keeps the same
        ' relations. Its eleventh table is named "Last/Average Selling Price".
        Dim status1 = items.ItemStatus1(1, 6)
        Assert.Equal("Last/Average Selling Price", status1.Tables(10).TableName)
        Assert.Equal(2, status1.Tables("Current Inventory Status").Rows(0).GetChildRows("Inventory Status Details").Length)
        Assert.Equal("6", StandIn.Sent("p_obj_item_view_status")("@ProductionWorkOrderID"))

        Assert.Equal(2, items.GetAlternateGradeItems(4).Tables(0).Rows.Count)
        Assert.Equal("203x133", items.ItemGetSteelPickerSectionSize(3).Tables(0).Rows(0)(0))
        Assert.Equal("S355", items.ItemGetSteelPickerGrade(3, "203x133").Tables(0).Rows(0)(0))
        ' A grade lookup without an item ID sends @ItemID as "0".
        Assert.Equal({"3", "203x133", "0"}, SentValues("p_obj_item_get_steelpicker_grade", "@id", "@SectionSize", "@ItemID"))
        Dim itemRows = Data(StandIn.MakeTable("Item", "ItemID,SourceItemCrossReference,Name", {DBNull.Value, "6' bar", "x"}, {DBNull.Value, "UB", "y"}, {9, "UB", "z"}, {DBNull.Value, "PFC", "w"}))
        ' A result of 0 makes CheckForLinear return True. A result of 3, used later, gives False.
        Assert.True(items.CheckForLinear(itemRows))
        Dim rates = items.ItemGetRates(itemRows, 2)
        Assert.Equal("Items", rates.Tables(0).TableName)
        ' GetRateOption is sent as given, and @FacilityID goes out as "1". The result table is
        ' renamed Items.
        Assert.Equal({"2", "1"}, SentValues("p_obj_item_get_rates", "@GetRateOption", "@FacilityID"))
        items.CheckItemsExist(itemRows)
        ' Rows without an ItemID get the ID matched through SourceItemCrossReference: "6' bar"
        ' becomes 40 and "UB" 41. The existing 9 is kept, and "PFC", having no match, stays
        ' DBNull.
        Assert.Equal("40,41,9,", String.Join(",", itemRows.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ItemID").ToString())))
        ' Name is left out of the existence-check XML, while the cross-reference is sent.
        Assert.DoesNotContain("<Name>", StandIn.Sent("p_obj_item_check_items_exist")("@XML"))
        Assert.Contains("<SourceItemCrossReference>6' bar</SourceItemCrossReference>", StandIn.Sent("p_obj_item_check_items_exist")("@XML"))
    End Sub

    <Fact>
    Public Sub ItemViews_UnexpectedShapesGiveNothingOrNoRelation()
        StandIn.Reset()
        Dim items As New Item.Item("tester", StandIn.Url)
        LoadItemStatus(10)
        ' With only ten of the eleven result sets, ItemStatus returns Nothing.
        Assert.Null(items.ItemStatus(1))
        StandIn.Load(StandIn.MakeTable("p_obj_item_getbyid_ex", "ItemID", {4}, {5}),
                     StandIn.MakeTable("p_obj_item_history", "ItemInventoryID", {1}),
                     StandIn.MakeTable("p_obj_item_history_2", "ItemInventoryID,Other", {1, 2}))
        ' Two rows for one ID make ItemGetExtended return Nothing.
        Assert.Null(items.ItemGetExtended(4))
        ' An ID of 0 leaves out @ID.
        Dim history = items.ItemHistory(0, 0)
        Assert.Equal(0, history.Relations.Count)
        ' The second history table lacks TransactionID, so no relation is made, and the table
        ' keeps its default name Table1. Only two tables come back.
        Assert.Equal("Item_History,Table1", Names(history))
        Assert.False(StandIn.Sent("p_obj_item_history").ContainsKey("@ID"))
        StandIn.Load(StandIn.MakeTable("p_obj_item_get_linear", "Result", {3}))
        Assert.False(items.CheckForLinear(Data(StandIn.MakeTable("Item", "ItemID", {1}))))
    End Sub

    <Fact>
    Public Sub ItemCalculations_FirstCellOrZero()
        StandIn.Reset()
        Dim items As New Item.Item("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_item_get_weight", "Weight", {12.5}),
                     StandIn.MakeTable("p_obj_item_get_area", "Area", {DBNull.Value}),
                     StandIn.MakeTable("p_obj_item_get_value", "Value", {99.0}),
                     StandIn.MakeTable("p_obj_item_get_unit_price_without_itemid", "Price", {4.0}),
                     StandIn.MakeTable("p_obj_item_get_unit_price", "Price", {5.0}),
                     StandIn.MakeTable("p_obj_item_get_item_length_from_weight", "Length", {6000.0}))
        ' Length goes out as @tnLength "6000". A 0 order unit leaves out @tnOrderUnitID.
        Assert.Equal(12.5, items.GetWeight(4, 2, 6000, 0, 1, 0))
        Assert.False(StandIn.Sent("p_obj_item_get_weight").ContainsKey("@tnOrderUnitID"))
        Assert.Equal("6000", StandIn.Sent("p_obj_item_get_weight")("@tnLength"))
        ' A DBNull area becomes 0.0.
        Assert.Equal(0.0, items.GetArea(4, 2, 6000, 100, 3))
        Assert.Equal("3", StandIn.Sent("p_obj_item_get_area")("@tnOrderUnitID"))
        Assert.Equal(99.0, items.GetValue(4, 2, 6000, 0, 25.5, 3.9, 1, 2))
        Assert.Equal({"25.5", "3.9", "2"}, SentValues("p_obj_item_get_value", "@tnKG", "@tnUnitPrice", "@tnOrderUnitID"))
        ' The overload without an item ID calls the without_itemid procedure. It sends the total
        ' value 99.0 as "99".
        Assert.Equal(4.0, items.GetUnitPrice(2.0, 6000.0, 1, 0.5, 25.5, 99.0))
        Assert.Equal("99", StandIn.Sent("p_obj_item_get_unit_price_without_itemid")("@TotalValue"))
        ' Passing an item ID first switches to p_obj_item_get_unit_price, which receives
        ' @tnItemID.
        Assert.Equal(5.0, items.GetUnitPrice(4, 2.0, 6000.0, 0.0, 25.5, 99.0, 1))
        Assert.Equal("4", StandIn.Sent("p_obj_item_get_unit_price")("@tnItemID"))
        Assert.Equal(6000.0, items.GetLengthFromLinearWeight(4, 150.0))
        Assert.Equal("150", StandIn.Sent("p_obj_item_get_item_length_from_weight")("@Weight"))
    End Sub

    <Fact>
    Public Sub ItemPriceMatrix_GetRenamesAndUpdateSends()
        StandIn.Reset()
        Dim items As New Item.Item("tester", StandIn.Url)
        ' With nothing loaded, GetPriceMatrix returns a DataSet with no tables.
        Assert.Equal(0, items.GetPriceMatrix(2).Tables.Count)
        StandIn.Load(StandIn.MakeTable("p_obj_item_get_price_matrix", "ItemID,Length,Price", {1, 6000, 2.5}, {1, 12000, 2.4}))
        Dim matrix = items.GetPriceMatrix(3)
        ' The result table is renamed PriceMatrix, and the section type goes out as
        ' @sectiontypeid.
        Assert.Equal("PriceMatrix", matrix.Tables(0).TableName)
        Assert.Equal("3", StandIn.Sent("p_obj_item_get_price_matrix")("@sectiontypeid"))
        matrix.Tables(0).Rows(1)("Price") = 2.3
        items.UpdatePriceMatrix(matrix)
        ' The edited matrix is sent as XML under its PriceMatrix table name, carrying the changed
        ' price.
        Assert.Contains("<PriceMatrix>", StandIn.Sent("p_obj_item_update_price_matrix")("@XML"))
        Assert.Contains("<Price>2.3</Price>", StandIn.Sent("p_obj_item_update_price_matrix")("@XML"))
    End Sub

    <Fact>
    Public Sub PriceAndLengthFiles_ExportIndentedImportUnderTheirOwnNames()
        StandIn.Reset()
        Dim items As New Item.Item("tester", StandIn.Url)
        StandIn.Load(StandIn.MakeTable("p_obj_item_export_unitprices", "Xml", {"<Price><ItemID>1</ItemID></Price>"}, {"<Price><ItemID>2</ItemID></Price>"}),
                     StandIn.MakeTable("p_obj_item_export_customerprices", "Xml", {"<Customer><ItemID>1</ItemID></Customer>"}),
                     StandIn.MakeTable("p_obj_item_export_supplierlength", "Xml", {"<Length><ItemID>1</ItemID></Length>"}),
                     StandIn.MakeTable("p_obj_item_import_unitprices", "Status,Message", {0, ""}),
                     StandIn.MakeTable("p_obj_item_import_customerprices", "Status,Message", {0, ""}),
                     StandIn.MakeTable("p_obj_item_import_supplierlength", "Status,Message", {0, ""}),
                     StandIn.MakeTable("p_obj_item_import", "Status,Message", {0, ""}))
        ' The unit-price export is indented under <root>. The customer-price export below comes
        ' back on one line with no indentation.
        Assert.StartsWith("<root>" & vbLf & "  <Price>" & vbLf & "    <ItemID>1</ItemID>", items.ExportUnitPrices().Replace(vbCr, ""))
        Assert.Equal("<root><Customer><ItemID>1</ItemID></Customer></root>", items.ExportCustomerPrices())
        Assert.Contains(vbLf & "  <Length>", items.ExportSupplierLengths().Replace(vbCr, ""))

        Dim file = ImportFile("<ItemSupplierUnitPrices><P>1</P></ItemSupplierUnitPrices>", "<ItemSupplierUnitPrices><P>2</P></ItemSupplierUnitPrices>",
                              "<ItemCustomerPrices><P>3</P></ItemCustomerPrices>", "<ItemSupplierLengths><P>4</P></ItemSupplierLengths>", "<Item><P>5</P></Item>")
        ' Each import takes only its own element name from the shared file. Both unit-price
        ' elements fit in one call under a batch size of 5, and the result is returned as the
        ' string "True".
        Assert.Equal("True", items.ImportUnitPrices(file, 5))
        Assert.Equal("<Import><ItemSupplierUnitPrices><P>1</P></ItemSupplierUnitPrices><ItemSupplierUnitPrices><P>2</P></ItemSupplierUnitPrices></Import>", StandIn.Sent("p_obj_item_import_unitprices")("@XML"))
        items.ImportCustomerPrices(file)
        Assert.Equal("<Import><ItemCustomerPrices><P>3</P></ItemCustomerPrices></Import>", StandIn.Sent("p_obj_item_import_customerprices")("@XML"))
        items.ImportSupplierLengths(file)
        Assert.Equal("<Import><ItemSupplierLengths><P>4</P></ItemSupplierLengths></Import>", StandIn.Sent("p_obj_item_import_supplierlength")("@XML"))
        Assert.Equal("Item", items.GetBusinessObjectName)
        ' Import picks only the <Item> element from the same file.
        items.Import(file)
        Assert.Equal("<Import><Item><P>5</P></Item></Import>", StandIn.Sent("p_obj_item_import")("@XML"))
        ' A file that does not exist gives "False". No procedure is called, so the last call is
        ' still p_obj_item_import.
        Assert.Equal("False", items.ImportUnitPrices(file & ".missing"))
        Assert.Equal("p_obj_item_import", StandIn.Procedures().Last())
    End Sub
End Class
