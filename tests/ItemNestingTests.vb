''' <summary>ITEM-20 to ITEM-23: Essentials setup, old item production, nesting and EDI files.</summary>
Partial Public Class ItemTests
    <Fact>
    Public Sub EssentialsSetup_ProcessesLocationsPriceUnitsAndSuppliers()
        StandIn.Reset()
        Dim stations As New Essentials.Production.ProcessWorkStation("tester", StandIn.Url)
        Dim p = "p_obj_essentials_processworkstation_getlist"
        ' The four result sets of the getlist procedure become the ProductionTemplates,
        ' MarkItemProcesses, MarkProcesses and ProcessCAM tables.
        StandIn.Load(StandIn.MakeTable(p, "ProductionTemplateID", {1}), StandIn.MakeTable(p & "_2", "Process", {"Saw"}),
                     StandIn.MakeTable(p & "_3", "Process", {"Drill"}), StandIn.MakeTable(p & "_4", "CAM", {"DSTV"}),
                     StandIn.MakeTable("p_obj_essentials_locations_getlist", "ItemLocationID,Name", {1, "Yard"}, {2, "Bay"}),
                     StandIn.MakeTable("p_obj_essentials_itemsuppliers_getlist", "ItemID", {4}, {5}),
                     StandIn.MakeTable("p_obj_essentials_itemsuppliers_getsuppliers", "SupplierID", {6}),
                     StandIn.MakeTable("p_obj_essentials_itemsuppliers_getlengths", "Length", {6000}))
        Dim processes = stations.GetProcesses()
        Assert.Equal("EssentialsProcessWorkstations", processes.DataSetName)
        Assert.Equal("ProductionTemplates,MarkItemProcesses,MarkProcesses,ProcessCAM", Names(processes))
        ' UpdateProcesses sends the whole data set as XML rooted at its data set name.
        stations.UpdateProcesses(processes)
        Assert.StartsWith("<EssentialsProcessWorkstations>", StandIn.Sent("p_obj_essentials_processworkstation_update")("@xml"))

        Dim process As New Essentials.Production.ProductionProcess("tester", StandIn.Url)
        ' Insert returns 1 for a two-row data set, and the test checks only that the insert
        ' procedure was the last call.
        Assert.Equal(1, process.Insert(Data(StandIn.MakeTable("ProductionProcess", "ProductionProcessID,Name", {0, "Saw"}, {0, "Drill"}))))
        Assert.Equal("p_obj_essentials_productionprocess_insert", StandIn.Procedures().Last())

        Dim locations As New Essentials.Item.ItemLocation("tester", StandIn.Url)
        Dim list = locations.GetLocationList()
        Assert.Equal({"EssentialsLocations", "Locations"}, {list.DataSetName, Names(list)})
        ' The location list goes back in @xml with every row, including Bay.
        locations.UpdateLocationList(list)
        Assert.Contains("<Name>Bay</Name>", StandIn.Sent("p_obj_essentials_locations_update")("@xml"))

        Dim units As New Essentials.Item.ItemPriceUnit("tester", StandIn.Url)
        Dim unit = Data(StandIn.MakeTable("ItemPriceUnit", "ItemPriceUnitID,Name", {0, "kg"}, {0, "m"}))
        Assert.Equal(1, units.Insert(unit))
        Assert.Equal("p_obj_essentials_ItemPriceUnit_insert", StandIn.Procedures().Last())
        units.Update(unit)
        Assert.Contains("<Name>m</Name>", StandIn.Sent("p_obj_essentials_ItemPriceUnit_update")("@XML"))
        ' Import uses the essentials procedure, while export uses the plain ItemPriceUnit
        ' procedure.
        RunImportExport(units, "p_obj_essentials_ItemPriceUnit_Import", "p_obj_ItemPriceUnit_Export", "ItemPriceUnit")

        Dim suppliers As New Essentials.Item.ItemSupplier("tester", StandIn.Url)
        ' A fresh GUID keys the session, and every supplier call below passes it along.
        Dim session = Guid.NewGuid().ToString()
        Dim items = suppliers.GetItemList(session)
        Assert.Equal({"EssentialsItemSuppliers", "Items"}, {items.DataSetName, Names(items)})
        Assert.Equal("Suppliers", Names(suppliers.GetSupplierList(session, items)))
        ' The supplier list call sends no @username.
        Assert.False(StandIn.Sent("p_obj_essentials_itemsuppliers_getsuppliers").ContainsKey("@username"))
        suppliers.UpdateSuppliers(session, items)
        Assert.Contains("<ItemID>5</ItemID>", StandIn.Sent("p_obj_essentials_itemsuppliers_updatesuppliers")("@xml"))
        Assert.Equal("Lengths", Names(suppliers.GetLengthsList(session, items)))
        ' UpdateLengths passes the session as @SessionGUID.
        suppliers.UpdateLengths(session, items)
        Assert.Equal(session, StandIn.Sent("p_obj_essentials_itemsuppliers_updatelengths")("@SessionGUID"))
        suppliers.UpdateItemSuppliers(session)
        ' SentValues reads the named parameters of the last call to that procedure. Only this
        ' update sends the user name.
        Assert.Equal({"tester", session}, SentValues("p_obj_essentials_itemsuppliers_update", "@username", "@SessionGUID"))
        suppliers.CleanUpWorkArea(session)
        Assert.Equal(session, StandIn.Sent("p_obj_essentials_itemsuppliers_cleanup")("@SessionGUID"))
    End Sub

    <Fact>
    Public Sub OldItemProduction_RecordsAndCuts()
        StandIn.Reset()
        Dim production As New Obsolete.ItemProduction("tester", StandIn.Url)
        ' The inventory-production object is exercised with byId set to False and six tables.
        Assert.Equal("ItemInventoryProduction,ItemInventoryProduction_Meta,ItemInventoryOut,ItemInventoryOut_Meta,ItemInventoryIn,ItemInventoryIn_Meta",
                     RunCrud(production, "p_obj_iteminventoryProduction", 6, byId:=False))
        ' Search on the production object is expected to return a table named
        ' ItemInventoryTransfer.
        Assert.Equal("ItemInventoryTransfer", production.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        StandIn.Load(StandIn.MakeTable("p_obj_ItemReservation_Getcuts", "Length", {3000}, {2500}))
        ' GetItemCuts passes the reservation first and the item second, and sends no @username.
        Assert.Equal(2, production.GetItemCuts(5, 4).Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_ItemReservation_Getcuts")
        Assert.Equal({"5", "4"}, Values(sent, "@ItemReservationID", "@ItemID"))
        Assert.False(sent.ContainsKey("@username"))
    End Sub

    Private Shared Sub LoadNesting()
        ' One options row with a saw blade of 4.0 and a grip zone of 20.0 gives a base value that
        ' cached edits can be told apart from.
        StandIn.Load(StandIn.MakeTable("p_obj_Nesting_getbyid", "NestingID,SawBladeThick,GripEndZone,AngleFillerGap", {3, 4.0, 20.0, 1.0}),
                     StandIn.MakeTable("p_obj_Nesting_getbyid_2", "Field", {"SawBladeThick"}))
    End Sub

    <Fact>
    Public Sub Nesting_OptionsPerWorkstationAndNestResults()
        StandIn.Reset()
        LoadNesting()
        Dim nesting As New Nesting.Nesting("tester", StandIn.Url)
        Dim options = nesting.GetByID(3)
        Assert.Equal({"NestingObject", "Nesting,Nesting_Meta"}, {options.DataSetName, Names(options)})
        ' Before a workstation is set, GetByID sends no @ProductionWorkStationID.
        Assert.False(StandIn.Sent("p_obj_Nesting_getbyid").ContainsKey("@ProductionWorkStationID"))
        Assert.Equal("Nesting,Nesting_Meta", Names(nesting.GetByWorkstationID(3, 8, True)))
        ' GetByWorkstationID sends station 8 and True as "1" for @CancelRecentlyUsed.
        Assert.Equal({"8", "1"}, SentValues("p_obj_Nesting_getbyid", "@ProductionWorkStationID", "@CancelRecentlyUsed"))

        ' Once the station is set, Update writes it into the XML and later GetByID calls send it.
        nesting.ProductionWorkStationID = 8
        options.Tables(0).Rows(0)("SawBladeThick") = 5.0
        nesting.Update(options)
        Assert.Contains("<ProductionWorkstationID>8</ProductionWorkstationID>", StandIn.Sent("p_obj_Nesting_update")("@XML"))
        Assert.Contains("<SawBladeThick>5</SawBladeThick>", StandIn.Sent("p_obj_Nesting_update")("@XML"))
        Dim again = nesting.GetByID(3)
        Assert.Equal("8", StandIn.Sent("p_obj_Nesting_getbyid")("@ProductionWorkStationID"))
        ' The served table still holds 4.0, yet 5.0 comes back, so the edited value stored by
        ' Update replaces the table's. GripEndZone was not edited and keeps 20.0.
        Assert.Equal({5.0, 20.0}, {again.Tables(0).Rows(0)("SawBladeThick"), again.Tables(0).Rows(0)("GripEndZone")})
        options.Tables(0).Rows(0)("SawBladeThick") = 6.0
        nesting.Update(options)
        ' A second Update replaces the kept value, so 6.0 comes back.
        Assert.Equal(6.0, nesting.GetByID(3).Tables(0).Rows(0)("SawBladeThick"))

        nesting.Delete(3)
        ' Delete goes through the contract-nesting delete procedure.
        Assert.Equal("3", StandIn.Sent("p_obj_contractnesting_deletebyid")("@id"))
        nesting.InsertItemNest(Data(StandIn.MakeTable("Nest", "BarNo,Length", {1, 6000}, {2, 12000})), 1, 20, 2, 4)
        Dim sent = StandIn.Sent("p_obj_nest_insert_result")
        ' The four numbers reach the procedure in order as source type, source key, source sub-key
        ' and item.
        Assert.Equal({"1", "20", "2", "4"}, Values(sent, "@SourceTypeID", "@SourceKey", "@SourceSubKey", "@ItemID"))
        Assert.Contains("<Length>12000</Length>", sent("@XML"))
        nesting.DeleteNest(1, 20)
        Assert.Equal({"1", "20"}, SentValues("p_obj_nest_delete_result", "@SourceTypeID", "@SourceKey"))
    End Sub

    <Fact>
    Public Sub Nesting_CachedValuesOnlyAfterAnUpdateWithoutTheWorkstationColumn()
        StandIn.Reset()
        LoadNesting()
        Dim nesting As New Nesting.Nesting("tester", StandIn.Url) With {.ProductionWorkStationID = 8}
        Dim options = nesting.GetByID(3)
        ' The data set already has a ProductionWorkStationID column here, and the test expects
        ' Update not to set workstationvalueset in that case.
        options.Tables(0).Columns.Add("ProductionWorkStationID", GetType(Integer))
        options.Tables(0).Rows(0)("SawBladeThick") = 5.0
        nesting.Update(options)
        Assert.False(nesting.workstationvalueset)
        ' With the flag off, GetByID returns the table's 4.0 rather than the edited 5.0.
        Assert.Equal(4.0, nesting.GetByID(3).Tables(0).Rows(0)("SawBladeThick"))
        nesting.ProductionWorkStationID = 0
        nesting.workstationvalueset = True
        ' With the station cleared and the flag forced on, the table's 4.0 still comes back. The
        ' extra user name argument is sent as @username.
        Assert.Equal(4.0, nesting.GetByID(3, False, "other").Tables(0).Rows(0)("SawBladeThick"))
        Assert.Equal("other", StandIn.Sent("p_obj_Nesting_getbyid")("@username"))
    End Sub

    Private Shared Sub LoadEdi()
        ' Each of these six procedures gets an EMail row holding the procedure's own name, so a
        ' test can read back which one ran, plus a two-line second table.
        Dim twoTables = {"p_obj_production_edifile_fabricator_createprelim", "p_obj_production_edifile_fabricator_createdetailed", "p_obj_production_edifile_supplier_createprelim",
                         "p_obj_production_edifile_supplier_createdetailed", "p_obj_Production_EDIFile_Send_Again", "p_obj_production_edifile_resend"}
        For Each p In twoTables
            StandIn.Load(StandIn.MakeTable(p, "EMail", {p}), StandIn.MakeTable(p & "_2", "Line", {"A"}, {"B"}))
        Next
        For Each p In {"p_obj_production_edifiles_fabricator_select_prelim_items", "p_obj_production_edifiles_fabricator_select_detailed_items"}
            ' The mark rows match parent bar 1 with status 1 twice and status 2 once. That the
            ' first parent gets two children shows the relation joins on both BarNo and StatusID.
            StandIn.Load(StandIn.MakeTable(p, "BarNo,StatusID,Source", {1, 1, p}, {1, 2, p}), StandIn.MakeTable(p & "_2", "BarNo,StatusID,Mark", {1, 1, "B1"}, {1, 1, "B2"}, {1, 2, "B3"}),
                         StandIn.MakeTable(p & "_3", "BarCMPLIID", {9}), StandIn.MakeTable(p & "_4", "Mark", {"C1"}))
        Next
    End Sub

    <Fact>
    Public Sub EdiFiles_SuppliersFilesAndStates()
        StandIn.Reset()
        LoadEdi()
        StandIn.Load(StandIn.MakeTable("p_obj_Production_EDI_Suppliers_Select", "SupplierID", {6}, {7}),
                     StandIn.MakeTable("p_obj_Production_EDI_Suppliers_Select_Not_Sent_To", "SupplierID", {7}),
                     StandIn.MakeTable("p_obj_production_edifiles_sent", "EDIFileID", {1}, {2}),
                     StandIn.MakeTable("p_obj_production_edifiles_received", "EDIFileID", {3}),
                     StandIn.MakeTable("p_obj_production_edifiles_received_count", "Count", {1}),
                     StandIn.MakeTable("p_obj_Production_EDIFile_Received", "EDIFileID", {12}),
                     StandIn.MakeTable("p_obj_production_edifiles_nesting_insert", "PurchaseOrderID", {30}),
                     StandIn.MakeTable("p_obj_Production_EDIFile_Cancel", "Cancelled", {1}),
                     StandIn.MakeTable("p_obj_production_edifile_getfromtable", "BarNo,Length", {1, 6000}))
        Dim edi As New Nesting.EDI("tester", StandIn.Url)
        Dim items = Data(StandIn.MakeTable("Item", "ItemID,Qty", {4, 2}, {5, 1}))
        ' The item rows are sent as XML in @SourceItems.
        Assert.Equal(2, edi.GetSuppliers(1, items).Tables(0).Rows.Count)
        Assert.Contains("<ItemID>5</ItemID>", StandIn.Sent("p_obj_Production_EDI_Suppliers_Select")("@SourceItems"))
        Assert.Equal(7, edi.GetSuppliersNotSentTo("B7", 10, 6).Tables(0).Rows(0)(0))
        Assert.Equal({"B7", "10", "6"}, SentValues("p_obj_Production_EDI_Suppliers_Select_Not_Sent_To", "@EDIBatchNo", "@ContractID", "@NestingResultID"))
        Assert.Equal(2, edi.GetSentEDIFiles(1, "10,11", 2).Tables(0).Rows.Count)
        ' An export flag left out is sent as "0".
        Assert.Equal({"1", "10,11", "2", "0"}, SentValues("p_obj_production_edifiles_sent", "@LicenceMode", "@ContractIDs", "@ContractListingTypeID", "@ExportEdiFile"))
        Assert.Equal(3, edi.GetReceivedEDIFiles(1).Tables(0).Rows(0)(0))
        ' GetReceivedEDIFiles sends @CadInterfaceTypeID as "0" when it is not given.
        Assert.Equal("0", StandIn.Sent("p_obj_production_edifiles_received")("@CadInterfaceTypeID"))
        Assert.Equal(1, edi.ReceivedEDIFileCount(1).Tables(0).Rows(0)(0))

        ' Type code 1 chooses the detailed fabricator procedure, and True is sent as "1" for
        ' @CutToLength.
        Dim made = edi.EDIFileFabricatorInsert(1, "<Marks/>", 6, 7, 8, 9, 10, True)
        Assert.Equal("EMail,Table", Names(made))
        Assert.Equal("1", StandIn.Sent("p_obj_production_edifile_fabricator_createdetailed")("@CutToLength"))
        Assert.Equal("<Marks/>", StandIn.Sent("p_obj_production_edifile_fabricator_createdetailed")("@XMLMarkItems"))
        Assert.Equal("EMail,Table", Names(edi.EDIFileSupplierInsert(10, 3)))
        ' EDIFileReceived returns the ID from the procedure's first row, 12.
        Assert.Equal(12, edi.EDIFileReceived("F1", "<File/>", "mill@example.com"))
        Assert.Equal("mill@example.com", StandIn.Sent("p_obj_Production_EDIFile_Received")("@EMail"))
        Dim bars = edi.EDIFileSelectItems(12, 3)
        Assert.Equal("ParentBar,Marks,BarCMPLIID,NotCovered", Names(bars))
        ' Marks B1 and B2 nest under the first ParentBar, and the relation is marked Nested.
        Assert.Equal(2, bars.Tables("ParentBar").Rows(0).GetChildRows("Marks").Length)
        Assert.True(bars.Relations("Marks").Nested)
        Assert.Equal("PurchaseOrders", Names(edi.EDIFileNestingInsert(12, 6, items, 2, True)))
        ' The interface type 2 and True for auto-release arrive as "2" and "1".
        Assert.Equal({"2", "1"}, SentValues("p_obj_production_edifiles_nesting_insert", "@CadInterfaceTypeID", "@AutoReleasePO"))
        Assert.Equal(1, edi.EDIFileSalesOrderInsert(10, Data(StandIn.MakeTable("SalesOrder", "SalesOrderID,ItemID", {0, 4}, {0, 5}))))
        Assert.Equal("10", StandIn.Sent("p_obj_contractnesting_salesorder_insert")("@ContractID"))
        Assert.Equal("EMail,Table", Names(edi.EDIFileSendAgain(6, 10, 7)))
        Assert.Equal("EMail,Table", Names(edi.EDIFileResend(12, "DSTV", 1)))
        Assert.Equal("DSTV", StandIn.Sent("p_obj_production_edifile_resend")("@FileType"))
        Assert.Equal(1, edi.EDIFileCancel(12).Tables(0).Rows(0)(0))
        ' GetEDIFileData names the data set CADFile and its table Item, with arguments sent as
        ' file ID, file type and sent-or-received.
        Dim file = edi.GetEDIFileData(12, 1, 2)
        Assert.Equal({"CADFile", "Item"}, {file.DataSetName, Names(file)})
        Assert.Equal({"12", "1", "2"}, SentValues("p_obj_production_edifile_getfromtable", "@EDIFileID", "@FileType", "@SentReceived"))
        edi.UpdateEDIFileToSent(12, 1)
        Assert.Equal("1", StandIn.Sent("p_obj_production_edifiles_updatetosent")("@LicenceMode"))
        edi.EDIFileCheckIfSent(12)
        Assert.Equal("12", StandIn.Sent("p_obj_production_edifiles_checkifsent")("@EDIFileID"))
        edi.Delete(12)
        Assert.Equal("12", StandIn.Sent("p_obj_production_edifile_deletebyid")("@id"))
    End Sub

    <Fact>
    Public Sub EdiFiles_ProcedureChosenByTypeCode()
        StandIn.Reset()
        LoadEdi()
        Dim edi As New Nesting.EDI("tester", StandIn.Url)
        ' Fabricator type 2 chooses the prelim procedure, which sends no @CutToLength, while type
        ' 4 chooses the detailed one with False sent as "0".
        Assert.Equal("p_obj_production_edifile_fabricator_createprelim", edi.EDIFileFabricatorInsert(2, "<Marks/>", 6, 7, 8, 9, 10, True).Tables("EMail").Rows(0)(0))
        Assert.False(StandIn.Sent("p_obj_production_edifile_fabricator_createprelim").ContainsKey("@CutToLength"))
        Assert.Equal("p_obj_production_edifile_fabricator_createdetailed", edi.EDIFileFabricatorInsert(4, "<Marks/>", 6, 7, 8, 9, 10, False).Tables("EMail").Rows(0)(0))
        Assert.Equal("0", StandIn.Sent("p_obj_production_edifile_fabricator_createdetailed")("@CutToLength"))
        ' For suppliers the mapping runs the other way: 4 gives prelim and 2 gives detailed.
        Assert.Equal("p_obj_production_edifile_supplier_createprelim", edi.EDIFileSupplierInsert(10, 4).Tables("EMail").Rows(0)(0))
        Assert.Equal("p_obj_production_edifile_supplier_createdetailed", edi.EDIFileSupplierInsert(10, 2).Tables("EMail").Rows(0)(0))
        ' Selecting items follows the supplier mapping, and the Source column shows which select
        ' procedure answered.
        Assert.Equal("p_obj_production_edifiles_fabricator_select_prelim_items", edi.EDIFileSelectItems(12, 4).Tables("ParentBar").Rows(0)("Source"))
        Assert.Equal("p_obj_production_edifiles_fabricator_select_detailed_items", edi.EDIFileSelectItems(12, 2).Tables("ParentBar").Rows(0)("Source"))
    End Sub
End Class
