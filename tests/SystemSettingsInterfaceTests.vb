''' <summary>SET jobs 14 to 26: modules, options, tasks, interfaces, barcodes and users, run through the database stand-in.</summary>
Public Class SystemSettingsInterfaceTests
    Private Const Who As String = "tester"

    ''' <summary>
    ''' Loading a "stub_errors" row naming a procedure makes StandIn fail that procedure with the
    ''' given message, which drives the failure paths checked below.
    ''' </summary>
    Private Shared Sub FailOn(procedure As String, message As String)
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {procedure, message}))
    End Sub

    ''' <summary>Loads p_x, p_x_2 ... with one row each, so the code can rename tables by position.</summary>
    Private Shared Sub LoadSets(procedure As String, count As Integer)
        ' The first set carries the bare procedure name and later sets get "_2", "_3" and so on.
        ' Each set holds two rows (i, "row" & i) and (i, "more" & i), which is why the tests
        ' expect two rows and "row1" in the first one.
        For i = 1 To count
            StandIn.Load(StandIn.MakeTable(procedure & If(i = 1, "", "_" & i), "ID,Name", {i, "row" & i}, {i, "more" & i}))
        Next
    End Sub

    ''' <summary>What a caller hands the script object as its progress display (late bound).</summary>
    Public Class ProgressShown
        ''' <summary>
        ''' Records whether Show was called. The script object reaches these members late bound, so
        ''' their names, rather than an interface, are what must match.
        ''' </summary>
        Public Shown As Boolean
        Public Property Status As String
        Public Property MaxProgressValue As Integer
        Public Property ProgressValue As Integer
        Public Sub Show()
            Shown = True
        End Sub
    End Class

    <Fact>
    Public Sub SET14_ModuleNavigation_NamesObjectsReportsAndVideos()
        ' StandIn keeps loaded results and sent parameters in shared state, so each fact resets it
        ' before loading its own results.
        StandIn.Reset()
        LoadSets("p_obj_systemmodule_get_module_objects", 1)
        LoadSets("p_obj_systemmodule_get_navigatation_form_details", 4)
        Dim modules As New SystemSettings.SystemModule(Who, StandIn.Url)
        Dim objects = modules.GetModuleObjects("Full")
        ' GetModuleObjects renames the data set to "Root" and its first table to "SystemObjects",
        ' and sends the access type as @access_type.
        Assert.Equal({"Root", "SystemObjects"}, {objects.DataSetName, objects.Tables(0).TableName})
        Assert.Equal("Full", StandIn.Sent("p_obj_systemmodule_get_module_objects")("@access_type"))
        ' The four navigation result sets are renamed in order. When only three come back, as
        ' after the reload below, the fourth name is simply not applied and no error is raised.
        Assert.Equal({"SystemObjects", "ReportGroups", "Reports", "Videos"}, Names(modules.GetNavigationFormDetails(3)))
        Assert.Equal("3", StandIn.Sent("p_obj_systemmodule_get_navigatation_form_details")("@id"))
        StandIn.Reset()
        LoadSets("p_obj_systemmodule_get_navigatation_form_details", 3)
        Assert.Equal({"SystemObjects", "ReportGroups", "Reports"}, Names(modules.GetNavigationFormDetails(4)))
    End Sub

    <Fact>
    Public Sub SET15_Attachments_FileSentApartFromTheXml()
        StandIn.Reset()
        ' Insert returns the ID from the first row of the insert result, 12 here.
        StandIn.Load(StandIn.MakeTable("p_obj_systemobjectattachment_insert", "ID", {12}),
                     StandIn.MakeTable("p_obj_systemobjectattachment_getbykey", "SystemObjectAttachmentID,FilePath", {12, "a.pdf"}, {13, "b.pdf"}))
        Dim attachments As New SystemSettings.SystemObjectAttachment(Who, StandIn.Url)
        Dim row = Data(StandIn.MakeTable("SystemObjectAttachment", "SystemObjectID,FileImage,FilePath", {3, New Byte() {1, 2, 3}, "C:\a.pdf"}))
        Assert.Equal(12, attachments.Insert(row))
        Dim sent = StandIn.Sent("p_obj_systemobjectattachment_insert")
        ' The file bytes 1, 2, 3 are sent in their own parameter in Base64, "AQID", and the XML
        ' must not carry them as well.
        Assert.Equal({"AQID", "C:\a.pdf"}, {sent("@FileImage"), sent("@FilePath")})
        Assert.DoesNotContain("AQID", sent("@XML"))
        Dim saved = Data(StandIn.MakeTable("SystemObjectAttachment", "SystemObjectAttachmentID,FileImage,FilePath", {12, New Byte() {4, 5}, "C:\b.pdf"}))
        attachments.Update(saved)
        ' Update splits the row the same way. The bytes 4, 5 become "BAU=", padded with "="
        ' because two bytes do not fill a three-byte group.
        Assert.Equal({"BAU=", "C:\b.pdf"}, {StandIn.Sent("p_obj_systemobjectattachment_update")("@FileImage"), StandIn.Sent("p_obj_systemobjectattachment_update")("@FilePath")})
        Dim byKey = attachments.GetByID(3, 7)
        ' GetByID renames the data set and its table, and sends both the object ID and the object
        ' key as strings.
        Assert.Equal({"SystemObjectAttachmentObject", "SystemObjectAttachment"}, {byKey.DataSetName, byKey.Tables(0).TableName})
        Assert.Equal(2, byKey.Tables(0).Rows.Count)
        Assert.Equal({"3", "7"}, {StandIn.Sent("p_obj_systemobjectattachment_getbykey")("@SystemObjectID"), StandIn.Sent("p_obj_systemobjectattachment_getbykey")("@SystemObjectKey")})
    End Sub

    <Fact>
    Public Sub SET16_SystemOptions_AllValueVersionsCurrencyAndOne()
        StandIn.Reset()
        ' The getall rows carry IDs 12, 0 and 95. The expected results tie the database version to
        ' the value of row 0, "7.2", and the supported client versions to the value of row 95,
        ' "7.1;7.2".
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getall", "SystemOptionID,Value", {12, "x"}, {0, "7.2"}, {95, "7.1;7.2"}),
                     StandIn.MakeTable("p_obj_systemoption_getall_2", "Field", {"Value"}),
                     StandIn.MakeTable("p_obj_systemoption_getcurrency", "CurrencyID,Code", {2, "EUR"}),
                     StandIn.MakeTable("p_obj_systemoption_getoptionbyid", "SystemOptionID,Value", {5, "on"}))
        Dim options As New SystemSettings.SystemOption(Who, StandIn.Url)
        Dim all = options.GetAll()
        ' The second getall set is renamed SystemOption_Meta, next to the main SystemOption table.
        Assert.Equal({"SystemOption", "SystemOption_Meta"}, Names(all))
        Assert.Equal(3, all.Tables(0).Rows.Count)
        options.SetValue(12, "y")
        Assert.Equal({"12", "y"}, {StandIn.Sent("p_obj_systemoption_set_value")("@id"), StandIn.Sent("p_obj_systemoption_set_value")("@value")})
        Assert.Equal("7.2", options.GetDBVersion())
        Assert.Equal("7.1;7.2", options.GetClientSupportedVersions())
        Assert.Equal("EUR", options.GetSystemCurrencyCode())
        Assert.Equal("on", options.GetSpecificOption(5).Tables(0).Rows(0)("Value"))
        Assert.Equal("5", StandIn.Sent("p_obj_systemoption_getoptionbyid")("@id"))
        ' Without the rows: "0", "0", "" and, on a failure, Nothing.
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getall", "SystemOptionID,Value", {12, "x"}),
                     StandIn.MakeTable("p_obj_systemoption_getcurrency", "CurrencyID,Code"))
        ' The new load replaces the earlier getall and currency results, so rows 0 and 95 and any
        ' currency row are gone, while the option lookup by ID is made to fail.
        FailOn("p_obj_systemoption_getoptionbyid", "no option")
        Assert.Equal({"0", "0", ""}, {options.GetDBVersion(), options.GetClientSupportedVersions(), options.GetSystemCurrencyCode()})
        Assert.Null(options.GetSpecificOption(5))
    End Sub

    <Fact>
    Public Sub SET17_ScheduledTasks_TodoRescheduleAndLog()
        StandIn.Reset()
        LoadSets("p_obj_systemtask_todolist", 1)
        StandIn.Load(StandIn.MakeTable("p_obj_systemtask_execute", "ID", {9}))
        Dim tasks As New SystemSettings.SystemTask(Who, StandIn.Url)
        Dim todo = tasks.GetTodoList()
        ' The first to-do set is renamed SystemTasks, and its first row keeps the loaded data.
        Assert.Equal({"SystemTasks", "row1"}, {todo.Tables(0).TableName, todo.Tables(0).Rows(0)("Name")})
        tasks.AutoReshedule(4)
        Assert.Equal("4", StandIn.Sent("p_obj_systemtask_reshedule")("@TaskID"))
        ' Logexecution returns the ID from the first row of the execute result, 9, and sends the
        ' task, state and message as a SystemTaskExecution XML record.
        Assert.Equal(9, tasks.Logexecution(4, 0, 1, "started"))
        Dim xml = StandIn.Sent("p_obj_systemtask_execute")("@XML")
        Assert.Contains("<SystemTaskExecution>", xml)
        Assert.Contains("<SystemTaskID>4</SystemTaskID>", xml)
        Assert.Contains("<Message>started</Message>", xml)
        ' With execution ID 0 the ID element is left out of the XML; the later call with 9 writes
        ' it in.
        Assert.DoesNotContain("SystemTaskExecutionID", xml)
        tasks.Logexecution(4, 9, 2, "done")
        Assert.Contains("<SystemTaskExecutionID>9</SystemTaskExecutionID>", StandIn.Sent("p_obj_systemtask_execute")("@XML"))
    End Sub

    <Fact>
    Public Sub SET18_SystemUpdates_FileAndLatestVersion()
        StandIn.Reset()
        LoadSets("p_obj_SystemUpdate_GetFile", 1)
        StandIn.Load(StandIn.MakeTable("p_obj_SystemUpdate_GetUpdateVersion", "Version", {"7.3"}, {"7.4"}))
        Dim updates As New SystemSettings.SystemUpdate(Who, StandIn.Url)
        Dim file = updates.GetUpdateFile("7.2")
        ' The update file set is renamed Update, and the version number goes as @VersionNo.
        Assert.Equal({"Update", "row1"}, {file.DataSetName, file.Tables(0).Rows(0)("Name")})
        Assert.Equal("7.2", StandIn.Sent("p_obj_SystemUpdate_GetFile")("@VersionNo"))
        ' Getlatestversion returns the Version of the first row, "7.3" of the two loaded, and
        ' sends the current version as @Version.
        Assert.Equal("7.3", updates.Getlatestversion("7.1"))
        Assert.Equal("7.1", StandIn.Sent("p_obj_SystemUpdate_GetUpdateVersion")("@Version"))
        StandIn.Load(StandIn.MakeTable("p_obj_SystemUpdate_GetUpdateVersion", "Version"))
        ' An empty result gives "0", and an empty current version is not sent as a parameter at
        ' all.
        Assert.Equal("0", updates.Getlatestversion(""))
        Assert.False(StandIn.Sent("p_obj_SystemUpdate_GetUpdateVersion").ContainsKey("@Version"))
    End Sub

    <Fact>
    Public Sub SET19_InterfaceData_ExportsImportsAndModels()
        StandIn.Reset()
        ' Each of these five exports gets two loaded sets, so each result can be renamed to a
        ' GroupedData and an UngroupedData table.
        Dim grouped = {"purchaseinvoice", "purchaseorder", "inventorytransactions", "salesinvoice", "employeetimesheet"}
        For Each kind In grouped
            LoadSets("p_obj_transactioninterface_gettransactionstoexport_" & kind, 2)
        Next
        LoadSets("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings", 2)
        LoadSets("p_obj_transactioninterface_getinventory", 2)
        LoadSets("p_obj_transactioninterface_getpurchaseordertoexport_edi", 2)
        LoadSets("p_obj_transactioninterface_getmillsuppliers", 1)
        LoadSets("p_obj_transactioninterface_getopenpurchaseorders", 1)
        LoadSets("p_obj_transactionimport_get_all", 1)
        LoadSets("p_obj_transactionimport_get_by_type", 1)
        LoadSets("p_obj_transactionimport_get_by_reference", 1)
        LoadSets("p_obj_transactionimport_get_by_id", 1)
        LoadSets("p_obj_transactionimport_purchaseorderupdate_compare", 2)
        LoadSets("p_obj_transactioninterface_getopen_sds2_models", 1)
        LoadSets("p_obj_transactioninterface_getopen_advance_steel_models", 1)
        LoadSets("p_obj_transactioninterface_getopen_detailed_listings", 1)
        ' Five sets are loaded for the first model-status call, matching its five table names
        ' checked later; the second status call needs two.
        LoadSets("p_obj_transactioninterface_gettransactionstoexport_sds2_status", 5)
        LoadSets("p_obj_transactioninterface_gettransactionstoexport_advance_steel_status", 2)
        Dim link As New SystemSettings.TransactionInterface(Who, StandIn.Url)

        ' Insert returns 1 from the first set's ID, and both Insert and Update pass the Script
        ' column as its own @Script parameter.
        Assert.Equal(1, link.Insert(Data(StandIn.MakeTable("TransactionInterface", "Name,Script", {"Sage", "export()"}))))
        Assert.Equal("export()", StandIn.Sent("p_obj_TransactionInterface_insert")("@Script"))
        link.Update(Data(StandIn.MakeTable("TransactionInterface", "TransactionInterfaceID,Name,Script", {1, "Sage 50", "export2()"})))
        Assert.Equal("export2()", StandIn.Sent("p_obj_TransactionInterface_update")("@Script"))
        ' Each of these seven calls, the detailed listing mark items included, renames its two
        ' sets to GroupedData and UngroupedData.
        For Each result In {link.GetPurchaseInvoiceTransactions(), link.GetPurchaseOrderTransactions(), link.GetInventoryTransactions(),
                            link.GetSalesInvoiceTransactions(), link.GetTimesheetTransactions(), link.GetCurrentInventory(),
                            link.GetDetailedListingMarkItems(8, Data(StandIn.MakeTable("Production", "MarkID", {1})))}
            Assert.Equal({"GroupedData", "UngroupedData"}, Names(result))
            Assert.Equal(2, result.Tables("UngroupedData").Rows.Count)
        Next
        Dim sent = StandIn.Sent("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings")
        ' The listing ID goes as a string, and the production data set goes as XML whose root is
        ' NewDataSet, the default DataSet name.
        Assert.Equal({"8", "<NewDataSet>"}, {sent("@ContractListingID"), sent("@XML").Substring(0, 12)})
        link.GetDetailedListingMarkItems(0, Nothing)
        ' With ID 0 and no data set, only @UserName is sent; both the listing ID and the XML are
        ' dropped.
        Assert.Equal({"@UserName"}, StandIn.Sent("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings").Keys)

        link.SetTransactionToExported(31, 4)
        sent = StandIn.Sent("p_obj_transactioninterface_settransactiontoexported")
        Assert.Equal({"31", "4"}, {sent("@TransactionID"), sent("@TransactionInterfaceTypeID")})
        link.IncrementPurchaseOrderEDIAmendment(31)
        Assert.Equal("31", StandIn.Sent("p_obj_transactioninterface_incrementpurchaseorder_ediamendment")("@ID"))
        ' The EDI purchase order fetch renames its two sets PurchaseOrder and PurchaseOrderItem.
        Assert.Equal({"PurchaseOrder", "PurchaseOrderItem"}, Names(link.GetPurchaseOrderForEDI(31)))
        Assert.Equal("row1", link.GetMillSuppliers().Tables(0).Rows(0)("Name"))
        ' The open purchase orders keep the default first table name "Table", so this call does no
        ' renaming.
        Assert.Equal("Table", link.GetOpenPurchaseOrders().Tables(0).TableName)

        Assert.Equal(2, link.RetrieveTransactionImports().Tables(0).Rows.Count)
        link.RetrieveTransactionImportsByType(6)
        Assert.Equal("6", StandIn.Sent("p_obj_transactionimport_get_by_type")("@ImportTypeID"))
        link.RetrieveTransactionImportsByTypeAndReference(6, 0)
        ' A reference of 0 is still sent here, unlike the zero IDs dropped by the listing and
        ' import calls.
        Assert.Equal("0", StandIn.Sent("p_obj_transactionimport_get_by_reference")("@ReferenceID"))
        Assert.Equal(2, link.RetrieveTransactionImportByID(5).Tables(0).Rows.Count)
        Assert.Equal("5", StandIn.Sent("p_obj_transactionimport_get_by_id")("@TransactionImportID"))
        link.TransactionImportRollReferences(5)
        Assert.Equal("5", StandIn.Sent("p_obj_transactionimport_rollreference_import")("@TransactionImportID"))
        link.TransactionImportPOUpdates(5, "<Updates/>")
        Assert.Equal("<Updates/>", StandIn.Sent("p_obj_transactionimport_purchaseorderupdate_import")("@XML"))
        link.TransactionImportDelete(5, 6)
        Assert.Equal({"5", "6"}, {StandIn.Sent("p_obj_transactionimport_deletebyid")("@TransactionImportID"), StandIn.Sent("p_obj_transactionimport_deletebyid")("@ImportTypeID")})
        Dim match = link.TransactionImportPOMatch(5)
        ' The PO match result gets its data set name and both table names set.
        Assert.Equal({"PurchaseOrderImports", "PurchaseOrderHeader", "PurchaseOrderMatch"}, {match.DataSetName, match.Tables(0).TableName, match.Tables(1).TableName})

        Assert.Equal(2, link.GetOpenSDS2Models().Tables(0).Rows.Count)
        Assert.Equal(2, link.GetOpenAdvanceSteelModels().Tables(0).Rows.Count)
        Assert.Equal(2, link.GetOpenDetailedListings().Tables(0).Rows.Count)
        Dim sds2 = link.GetSDS2ModelStatus(7)
        ' Six names are expected: the data set name followed by the five table names, one for each
        ' loaded set.
        Assert.Equal({"P2_Data_Transfer", "MetaData", "Member", "MemberProperties", "Fabricator", "MemberStatus"}, {sds2.DataSetName}.Concat(Names(sds2)))
        Assert.Equal("7", StandIn.Sent("p_obj_transactioninterface_gettransactionstoexport_sds2_status")("@ID"))
        ' The second table keeps the default name Table1, so only the first is renamed.
        Assert.Equal({"MarkItems", "Table1"}, Names(link.GetAdvanceSteelModelStatus(7)))
    End Sub

    <Fact>
    Public Sub SET19_SaveTransactionImport_ReferenceIdElseName()
        StandIn.Reset()
        Dim link As New SystemSettings.TransactionInterface(Who, StandIn.Url)
        Dim file = Data(StandIn.MakeTable("PurchaseOrder", "Reference", {"PO1001"}))
        StandIn.Load(StandIn.MakeTable("p_obj_transactionimport_insert", "TransactionImportID", {7}))
        ' With ReferenceID 0 the reference name is sent instead of any ID. Neither @ReferenceID
        ' nor @ReferenceID2 appears, and the file data set goes as XML in @File.
        link.SaveTransactionImport(file, 6, 0, "PO1001", 0, "po.csv")
        Dim sent = StandIn.Sent("p_obj_transactionimport_insert")
        Assert.Equal({"@UserName", "@ImportTypeID", "@ReferenceName", "@FileName", "@File"}, sent.Keys)
        Assert.Contains("<Reference>PO1001</Reference>", sent("@File"))
        ' Non-zero references 42 and 9 are both sent, and the reference name is then left out.
        link.SaveTransactionImport(file, 6, 42, "PO1001", 9, "po.csv")
        sent = StandIn.Sent("p_obj_transactionimport_insert")
        Assert.Equal({"42", "9"}, {sent("@ReferenceID"), sent("@ReferenceID2")})
        Assert.False(sent.ContainsKey("@ReferenceName"))
    End Sub

    <Fact>
    Public Sub SET20_InterfaceScriptRuns_ByTypeWithProgressAndEdiAmendments()
        StandIn.Reset()
        LoadSets("p_obj_transactioninterface_gettransactionstoexport_purchaseinvoice", 2)
        LoadSets("p_obj_transactioninterface_getpurchaseordertoexport_edi", 2)
        LoadSets("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings", 2)
        Dim progress As New ProgressShown()
        ' Constructor argument 3 comes back as @TransactionInterfaceID in the log call at the end,
        ' and 1 comes back as @TransactionInterfaceTypeID when a transaction is marked exported;
        ' the progress object is passed for display.
        Dim invoices As New SystemSettings.TransactionInterfaceScriptObject(Who, StandIn.Url, 3, 1, progress, "app.exe", "C:\out", "run.exe", "ftp", "pw")
        ' Fetching the export shows the progress display, sets its maximum to the ungrouped row
        ' count, 2, and sets the status text to match.
        Dim export = invoices.GetTransactionsToExport()
        Assert.Equal(2, export.Tables("UngroupedData").Rows.Count)
        Assert.True(progress.Shown)
        Assert.Equal({"2", "2 records to process"}, {progress.MaxProgressValue.ToString(), progress.Status})
        invoices.SetTransactionToExported(31)
        Assert.Equal({"31", "1"}, {StandIn.Sent("p_obj_transactioninterface_settransactiontoexported")("@TransactionID"),
                     StandIn.Sent("p_obj_transactioninterface_settransactiontoexported")("@TransactionInterfaceTypeID")})

        ' This overload takes no progress display. Type 5 fetches the EDI purchase order for
        ' ReferenceID 44 and sends it as @ID.
        Dim edi As New SystemSettings.TransactionInterfaceScriptObject(Who, StandIn.Url, 3, 5, "app.exe", "C:\out", "run.exe", "ftp", "pw") With {.ReferenceID = 44}
        Assert.Equal("PurchaseOrder", edi.GetTransactionsToExport().Tables(0).TableName)
        Assert.Equal("44", StandIn.Sent("p_obj_transactioninterface_getpurchaseordertoexport_edi")("@ID"))
        Dim before = StandIn.Procedures().Count
        ' For type 5, marking a transaction exported calls only the EDI amendment increment, as
        ' the one procedure recorded after the count taken before shows.
        edi.SetTransactionToExported(44)
        Assert.Equal({"p_obj_transactioninterface_incrementpurchaseorder_ediamendment"}, StandIn.Procedures().Skip(before))

        ' Type 10 sends the data set given through SetDataset as XML, together with ReferenceID 8,
        ' and gets the grouped tables back.
        Dim listing As New SystemSettings.TransactionInterfaceScriptObject(Who, StandIn.Url, 3, 10, "app.exe", "C:\out", "run.exe", "ftp", "pw") With {.ReferenceID = 8}
        listing.SetDataset(Data(StandIn.MakeTable("Production", "MarkID", {1})))
        Assert.Equal("GroupedData", listing.GetTransactionsToExport().Tables(0).TableName)
        Assert.Contains("<MarkID>1</MarkID>", StandIn.Sent("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings")("@XML"))
        Dim report As New SystemSettings.TransactionInterfaceScriptObject(Who, StandIn.Url, 3, 14, "app.exe", "C:\out", "run.exe", "ftp", "pw")
        before = StandIn.Procedures().Count
        ' For type 14 GetTransactionsToExport returns Nothing, and the unchanged procedure count
        ' shows that no procedure was called.
        Assert.Null(report.GetTransactionsToExport())
        Assert.Equal(before, StandIn.Procedures().Count)

        ' This overload takes a folder and a file name. SaveImportedDataset sends the data set
        ' given through SetDataset to the same insert procedure with type 6, the ReferenceName and
        ' the file name.
        Dim incoming As New SystemSettings.TransactionInterfaceScriptObject(Who, StandIn.Url, 3, 6, "C:\in", "po.csv", "ftp", "pw") With {.ReferenceName = "PO9"}
        incoming.SetDataset(Data(StandIn.MakeTable("PurchaseOrder", "Reference", {"PO9"})))
        incoming.SaveImportedDataset()
        Dim sent = StandIn.Sent("p_obj_transactionimport_insert")
        Assert.Equal({"6", "PO9", "po.csv"}, {sent("@ImportTypeID"), sent("@ReferenceName"), sent("@FileName")})
        invoices.LogName = "Run 7"
        ' The log call sends the interface ID 3 from the constructor and the LogName set just
        ' before it, next to the given transaction, log type and details.
        invoices.WriteToTransactionInterfaceLog(31, 2, "rejected")
        sent = StandIn.Sent("p_obj_TransactionInterfaceLog_insert")
        Assert.Equal({"31", "3", "2", "rejected", "Run 7"}, {sent("@TransactionID"), sent("@TransactionInterfaceID"), sent("@LogTypeID"), sent("@LogDetails"), sent("@Name")})
    End Sub

    <Fact>
    Public Sub SET21_BarcodeProcessing_UploadsRfAndInventory()
        StandIn.Reset()
        ' Three upload sets are loaded to match the three names BarcodeListingGet gives,
        ' BarcodeUploads, BarcodeUploads_Meta and RecordTypeCounts.
        LoadSets("p_obj_barcode_upload_get", 3)
        LoadSets("p_obj_barcode_rf_validate", 4)
        StandIn.Load(StandIn.MakeTable("p_obj_barcode_rf_progress", "Step", {3}))
        LoadSets("p_obj_barcode_rf_add_item_to_delivery_note", 1)
        ' The two inventory sets share an ID column. Bar ID 1 has marks M1 and M2 and bar ID 2 has
        ' M3, which makes the child row count checked at the end 2.
        StandIn.Load(StandIn.MakeTable("p_obj_inventory_barcode_get", "ID,Bar", {1, "B1"}, {2, "B2"}),
                     StandIn.MakeTable("p_obj_inventory_barcode_get_2", "ID,Mark", {1, "M1"}, {1, "M2"}, {2, "M3"}))
        Dim barcodes As New SystemSettings.BarcodeInterface(Who, StandIn.Url)
        barcodes.Update(Data(StandIn.MakeTable("BarcodeInterface", "BarcodeInterfaceID,Name,Script", {1, "RF", "read()"})))
        Assert.Equal("read()", StandIn.Sent("p_obj_BarcodeInterface_update")("@Script"))
        Dim scans = Data(StandIn.MakeTable("Barcode", "Code", {"A1"}, {"A2"}), StandIn.MakeTable("Barcode_Meta", "F", {"x"}))
        ' The interface ID, session GUID and processing options go as strings, and tables whose
        ' names end in _Meta are left out of the XML.
        barcodes.BarcodeListingParse(scans, "g-1", 2, 3)
        Dim sent = StandIn.Sent("p_obj_barcode_upload_parse")
        Assert.Equal({"2", "g-1", "3"}, {sent("@BarcodeInterfaceID"), sent("@SessionGuid"), sent("@ProcessingOptions")})
        Assert.DoesNotContain("_Meta", sent("@XML"))
        ' True for unprocessed items is sent as "1".
        Assert.Equal({"BarcodeUploads", "BarcodeUploads_Meta", "RecordTypeCounts"}, Names(barcodes.BarcodeListingGet("g-1", True)))
        Assert.Equal("1", StandIn.Sent("p_obj_barcode_upload_get")("@GetUnprocessedItems"))
        barcodes.BarcodeListingMove(scans, "g-1", 1)
        ' Without the optional arguments five keys are sent: @IgnoreInvalidProcesses is always
        ' present, and @MovedOn is absent.
        Assert.Equal({"@username", "@XML", "@SessionGUID", "@ProcessingOptions", "@IgnoreInvalidProcesses"}, StandIn.Sent("p_obj_barcode_upload_move").Keys)
        barcodes.BarcodeListingMove(scans, "g-1", 1, True, "2026-01-05 08:00")
        ' Passing True and a move time sends "1" and adds @MovedOn.
        Assert.Equal({"1", "2026-01-05 08:00"}, {StandIn.Sent("p_obj_barcode_upload_move")("@IgnoreInvalidProcesses"), StandIn.Sent("p_obj_barcode_upload_move")("@MovedOn")})
        barcodes.BarcodeListingRevalidateMarks(2, "g-1", scans, 4)
        Assert.Equal("4", StandIn.Sent("p_obj_barcode_upload_revalidatemark")("@ProcessingOptions"))
        barcodes.RemoveTempWizardRecords("g-1")
        Assert.Equal("g-1", StandIn.Sent("p_obj_barcode_upload_delete")("@SessionGUID"))

        ' Four validate sets are renamed ReturnValue, Processes, ProposedMovements and
        ' MarkItemDetails, and the barcode, employee and child flag go as strings.
        Assert.Equal({"ReturnValue", "Processes", "ProposedMovements", "MarkItemDetails"}, Names(barcodes.RFBarcodingValidate("g-2", "M100", 5, "2026-01-05 08:00", 1)))
        sent = StandIn.Sent("p_obj_barcode_rf_validate")
        Assert.Equal({"M100", "5", "1"}, {sent("@Barcode"), sent("@EmployeeID"), sent("@ProposedMovementChildren")})
        ' RFBarcodingProgress returns the Step value of the first row, 3.
        Assert.Equal(3, barcodes.RFBarcodingProgress("g-2", 1))
        Assert.Equal("ReturnValue", barcodes.RFAddItemToDeliveryNote(6, 7, 8).Tables(0).TableName)
        Assert.Equal({"6", "7", "8"}, {StandIn.Sent("p_obj_barcode_rf_add_item_to_delivery_note")("@PWOCID"),
                     StandIn.Sent("p_obj_barcode_rf_add_item_to_delivery_note")("@NoteID"), StandIn.Sent("p_obj_barcode_rf_add_item_to_delivery_note")("@ProcessID")})

        barcodes.InventoryBarcodeListingParse(Data(StandIn.MakeTable("InventoryBar", "Code", {"B1"})), "g-3", 2)
        Assert.Equal({"2", "g-3"}, {StandIn.Sent("p_obj_inventory_barcode_parse")("@BarcodeInterfaceID"), StandIn.Sent("p_obj_inventory_barcode_parse")("@SessionGuid")})
        Dim inventory = barcodes.InventoryBarcodeListingGet("g-3")
        Assert.Equal({"InventoryBar", "MarkItem"}, Names(inventory))
        ' InventoryBarcodeListingGet relates the two tables under the name MarkItem, so the first
        ' bar, ID 1, has two child rows.
        Assert.Equal(2, inventory.Tables("InventoryBar").Rows(0).GetChildRows("MarkItem").Length)
    End Sub

    <Fact>
    Public Sub SET22_LoginAndSessions()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_user_login", "UserID,SessionID", {5, "s-1"}),
                     StandIn.MakeTable("p_obj_user_get_sessions", "UserID,Machine", {5, "PC1"}, {6, "PC2"}),
                     StandIn.MakeTable("p_obj_user_get_purchaseorder_limit", "Limit", {5000.0}),
                     StandIn.MakeTable("p_obj_user_get_authoriser", "UserID,Name", {9, "boss"}))
        Dim users As New SystemSettings.User(Who, StandIn.Url)
        Assert.Equal("s-1", users.Login("jo", "secret", 1, "PC1").Tables(0).Rows(0)("SessionID"))
        Dim sent = StandIn.Sent("p_obj_user_login")
        ' Login sends the licence count as "0", while LoginFailure below sends the count it is
        ' given, 3.
        Assert.Equal({"jo", "secret", "1", "PC1", "0"}, {sent("@UserName"), sent("@Password"), sent("@Mode"), sent("@MachineName"), sent("@Licences")})
        users.LoginFailure("jo", 1, "PC1", 3, "Wrong password")
        Assert.Equal({"3", "Wrong password"}, {StandIn.Sent("p_obj_user_login_failure")("@Licences"), StandIn.Sent("p_obj_user_login_failure")("@Message")})
        users.Logout("jo", "5", "s-1", "w-1", "17")
        sent = StandIn.Sent("p_obj_user_logout")
        Assert.Equal({"5", "s-1", "w-1", "17"}, {sent("@UserID"), sent("@SessionID"), sent("@WSession"), sent("@SessionLogID")})
        Assert.Equal(2, users.GetSessions().Tables(0).Rows.Count)
        users.UpdateSession(5, "s-2", "s-1", "w-1", "17", "PC1")
        sent = StandIn.Sent("p_obj_user_update_session")
        ' UpdateSession sends the object's own user name, "tester", with the ID, both session IDs
        ' and the computer name.
        Assert.Equal({"tester", "5", "s-2", "s-1", "PC1"}, {sent("@UserName"), sent("@id"), sent("@SessionID"), sent("@OldSessionID"), sent("@ComputerName")})
        Assert.Equal(5000.0, users.GetUsersPurchaseOrderLimit().Tables(0).Rows(0)("Limit"))
        Assert.Equal("boss", users.GetUsersAuthoriser().Tables(0).Rows(0)("Name"))
        ' A failing authoriser lookup returns Nothing, whereas a failing login rethrows an
        ' Exception whose message is the procedure's message.
        FailOn("p_obj_user_get_authoriser", "no authoriser")
        Assert.Null(users.GetUsersAuthoriser())
        FailOn("p_obj_user_login", "Login failed")
        Assert.Equal("Login failed", Assert.Throws(Of Exception)(Function() users.Login("jo", "bad", 1, "PC1")).Message)
    End Sub

    <Fact>
    Public Sub SET23_UserPermissions_ActionNamesAndRefusals()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_user_get_systemobject_permissions", "SystemObjectID,Action", {1, "READ"}, {2, "UPDATE"}),
                     StandIn.MakeTable("p_obj_user_get_allowed_reports", "ReportID", {4}),
                     StandIn.MakeTable("p_obj_user_get_facilities_by_object", "FacilityID", {1}, {2}),
                     StandIn.MakeTable("p_obj_user_get_reset_gridlayouts_enabled", "Return", {True}))
        Dim users As New SystemSettings.User(Who, StandIn.Url)
        Dim actions = {Base.BaseBusinessObject.enuPermissionType.Administrator, Base.BaseBusinessObject.enuPermissionType.Read,
                       Base.BaseBusinessObject.enuPermissionType.Insert, Base.BaseBusinessObject.enuPermissionType.Update, Base.BaseBusinessObject.enuPermissionType.Delete}
        Dim sentActions As New List(Of String)
        ' No result is loaded for the permission check, so it passes as long as the procedure does
        ' not fail. Each permission type is sent as a fixed action name.
        For Each action In actions
            Assert.True(users.VerifyUserPermissionsBySystemObjectID(5, action))
            sentActions.Add(StandIn.Sent("p_sup_get_user_object_permissions")("@action"))
        Next
        Assert.Equal({"ADMIN", "READ", "INSERT", "UPDATE", "DELETE"}, sentActions)
        Assert.Equal("5", StandIn.Sent("p_sup_get_user_object_permissions")("@SystemObjectID"))
        ' System actions are sent by their enum name, here BackupDatabase.
        Assert.True(users.VerifyUserPermissionsBySystemObjectID1(5, Base.BaseBusinessObject.enuSystemAction.BackupDatabase))
        Assert.Equal("BackupDatabase", StandIn.Sent("p_sup_get_user_object_permissions")("@action"))
        Assert.Equal(2, users.GetAllSystemObjectPermissions().Tables(0).Rows.Count)
        Assert.Equal(4, users.GetAllReportPermissions().Tables(0).Rows(0)("ReportID"))
        ' The Approve action goes by name, and IncludeRead True goes as "1".
        Assert.Equal(2, users.GetUserFacilitiesBySystemObjectPermission(5, Base.BaseBusinessObject.enuSystemAction.Approve, True).Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_user_get_facilities_by_object")
        Assert.Equal({"Approve", "1"}, {sent("@action"), sent("@IncludeRead")})
        ' The flag is read from the Return column of the first row, True here.
        Assert.True(users.GetUserCanResetLayoutsGlobally())

        StandIn.Reset()
        ' After the reset every one of these procedures fails. The checks then give False and the
        ' getters Nothing, and the layouts flag is False because no row is loaded at all.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_sup_get_user_object_permissions", "denied"},
                                       {"p_obj_user_get_systemobject_permissions", "x"}, {"p_obj_user_get_allowed_reports", "x"}, {"p_obj_user_get_facilities_by_object", "x"}))
        Assert.False(users.VerifyUserPermissionsBySystemObjectID(5, Base.BaseBusinessObject.enuPermissionType.Delete))
        Assert.False(users.VerifyUserPermissionsBySystemObjectID1(5, Base.BaseBusinessObject.enuSystemAction.Archive))
        Assert.Null(users.GetAllSystemObjectPermissions())
        Assert.Null(users.GetAllReportPermissions())
        Assert.Null(users.GetUserFacilitiesBySystemObjectPermission(5, Base.BaseBusinessObject.enuSystemAction.Read))
        Assert.False(users.GetUserCanResetLayoutsGlobally())
    End Sub

    <Fact>
    Public Sub SET25_FavouriteReports_AddExistsDelete()
        StandIn.Reset()
        ' The Found value " 1 " is padded with spaces, and the report still counts as found.
        StandIn.Load(StandIn.MakeTable("p_obj_usermyreport_existid", "Found", {" 1 "}))
        Dim mine As New SystemSettings.UserMyReport(Who, StandIn.Url)
        mine.AddReport(40012, SystemSettings.UserMyReport.enuReportType.User)
        ' The User report type is sent as "2", while ReportExists called without a type sends "1".
        Assert.Equal({"40012", "2"}, {StandIn.Sent("p_obj_usermyreport_add")("@ID"), StandIn.Sent("p_obj_usermyreport_add")("@ReportType")})
        Assert.True(mine.ReportExists(12))
        Assert.Equal("1", StandIn.Sent("p_obj_usermyreport_existid")("@ReportType"))
        Dim before = StandIn.Procedures().Count
        ' An ID of 0 returns False without calling any procedure, as the unchanged count shows.
        Assert.False(mine.ReportExists(0))
        Assert.Equal(before, StandIn.Procedures().Count)
        ' A Found value of "0" makes ReportExists False.
        StandIn.Load(StandIn.MakeTable("p_obj_usermyreport_existid", "Found", {"0"}))
        Assert.False(mine.ReportExists(13, SystemSettings.UserMyReport.enuReportType.User))
        mine.Delete(12, SystemSettings.UserMyReport.enuReportType.User)
        Assert.Equal({"12", "2"}, {StandIn.Sent("p_obj_usermyreport_deletebyid")("@id"), StandIn.Sent("p_obj_usermyreport_deletebyid")("@ReportType")})
    End Sub

    <Fact>
    Public Sub SET26_UserReports_NameRunViewsAndPreview()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_userreport_checkname", "Clashes", {1}))
        LoadSets("p_obj_userreport_execute", 1)
        LoadSets("p_obj_userreport_getmainviews", 1)
        LoadSets("p_obj_userreport_getsecondaryviews", 1)
        LoadSets("p_obj_userreport_getviewcolumns", 1)
        Dim reports As New SystemSettings.UserReport(Who, StandIn.Url)
        ' CheckName returns the Clashes value from the first row, 1, and sends the name and ID.
        Assert.Equal(1, reports.CheckName("Stock list", 3))
        Assert.Equal({"Stock list", "3"}, {StandIn.Sent("p_obj_userreport_checkname")("@Name"), StandIn.Sent("p_obj_userreport_checkname")("@ID")})
        Assert.Equal(2, reports.ExecuteReport(7, Data(StandIn.MakeTable("Parameter", "Name,Value", {"From", "2026-01-01"}))).Tables(0).Rows.Count)
        ' The parameter table is sent as XML, so each value appears as its own element.
        Assert.Contains("<Value>2026-01-01</Value>", StandIn.Sent("p_obj_userreport_execute")("@XML"))
        reports.ExecuteReport(7, Nothing)
        ' With no parameter set only @UserName and @id are sent; the XML is dropped.
        Assert.Equal({"@UserName", "@id"}, StandIn.Sent("p_obj_userreport_execute").Keys)
        Assert.Equal(2, reports.GetMainViews(4).Tables(0).Rows.Count)
        Assert.Equal("4", StandIn.Sent("p_obj_userreport_getmainviews")("@ModuleID"))
        reports.GetSecondaryViews(2, 4)
        Assert.Equal({"2", "4"}, {StandIn.Sent("p_obj_userreport_getsecondaryviews")("@MainViewID"), StandIn.Sent("p_obj_userreport_getsecondaryviews")("@ModuleID")})
        Assert.Equal("row1", reports.GetViewColumns(2, 6).Tables(0).Rows(0)("Name"))
        Assert.Equal("6", StandIn.Sent("p_obj_userreport_getviewcolumns")("@SecondaryViewID"))
        ' DeletePreview returns a data set with no tables, and sends only the object's user name.
        Assert.Equal(0, reports.DeletePreview().Tables.Count)
        Assert.Equal("tester", StandIn.Sent("p_obj_userreport_delete_preview")("@UserName"))
    End Sub
End Class
