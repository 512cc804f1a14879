Imports VelveTra.Base
Imports VelveTra.DocumentManagement

''' <summary>DOC jobs of src/DocumentManagement, run through the database stand-in.</summary>
Public Class DocumentTests
    <Fact>
    Public Sub Doc01_DocumentCrud()
        ' Document runs the full shared Crud sequence, including search and DeleteByID, under the
        ' p_obj_document prefix.
        Crud(New Document("tester", StandIn.Url), "Document", "p_obj_document")
    End Sub

    <Fact>
    Public Sub Doc02_Revisions()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_document_new_revision", "Code", {"C"}))
        Dim docs As New Document("tester", StandIn.Url)
        ' Expect checks only the listed parameters. The notes and the first date argument are
        ' passed but not asserted, while the last date is expected as @fileupdatedon.
        docs.AddRevised(3, 4, 5, 6, "a.dwg", "jo", "moved grid", "120", "2026-01-02", "2026-01-03")
        Expect("p_obj_document_revisor_update", "@documentID=3;@documentrevisionID=4;@revisioncodeID=5;@statusID=6;@filename=a.dwg;@revisedby=jo;@filesize=120;@fileupdatedon=2026-01-03")
        ' The code is trimmed before sending, so " B " goes out as @CurrentRevisionCode=B, and the
        ' reply C comes from the loaded table.
        Assert.Equal("C", docs.GetNewRevision(" B "))
        Expect("p_obj_document_new_revision", "@CurrentRevisionCode=B")
        Dim rows = Data(StandIn.MakeTable("Document", "DocumentID,StatusID", {1, 2}, {3, 2}))
        ' The three integer flags are sent unchanged as @AutoRevision, @CopyRevised and
        ' @AppendNotes, and the rows travel as XML in @XML.
        docs.BatchUpdate(rows, 1, 0, 1)
        Expect("p_obj_document_batchupdate", "@AutoRevision=1;@CopyRevised=0;@AppendNotes=1")
        Assert.Contains("<DocumentID>3</DocumentID>", StandIn.Sent("p_obj_document_batchupdate")("@XML"))
        docs.BatchUpdateStatus(rows, 1)
        ' The key order shows that @username is sent first and that this call adds only @XML, with
        ' none of the batch flags.
        Assert.Equal({"@username", "@XML"}, StandIn.Sent("p_obj_document_batchupdate_status").Keys.ToArray())
    End Sub

    <Fact>
    Public Sub Doc03_Files()
        StandIn.Reset()
        Dim dir = NewFolder()
        ' The source must exist on disk because InsertFile reads the file itself.
        Dim source = IO.Path.Combine(dir, "plan.dwg")
        IO.File.WriteAllText(source, "drawing bytes")
        Dim docs As New Document("tester", StandIn.Url)
        docs.InsertFile(5, source)
        ' Only the file name, not its folder, is sent as @filename.
        Expect("p_obj_document_file_insert", "@ID=5;@filename=plan.dwg")
        ' @File arrives as Base64 text. Its decoded bytes are loaded back as the File column of
        ' the get replies, so the GetFile calls below must reverse whatever packing InsertFile
        ' applied to yield the original text.
        Dim packed = Convert.FromBase64String(StandIn.Sent("p_obj_document_file_insert")("@File"))
        ' The get_file_by_name reply carries Ret 0 with the full source path, and getfilelocation
        ' returns the folder that holds plan.dwg.
        StandIn.Load(StandIn.MakeTable("p_obj_document_file_get", "DocumentRevisionID,FileName,File", {5, "plan.dwg", packed}),
                     StandIn.MakeTable("p_obj_document_get_file_by_file_name", "Ret,FileName,File", {1, "byname.dwg", packed}),
                     StandIn.MakeTable("p_obj_document_get_file_by_name", "DocumentRevisionID,Ret,FileName", {5, 0, source}),
                     StandIn.MakeTable("p_obj_document_get_dependant_files", "DocumentRevisionID", {5}),
                     StandIn.MakeTable("p_obj_document_getfilelocation", "Path", {dir}))
        Assert.Equal("File", docs.GetFile(5).DataSetName)
        Dim out = NewFolder()
        Dim name As String = Nothing
        ' This overload writes the file into the out folder and sets name to the written path,
        ' which is then read back.
        Assert.True(docs.GetFile(5, out, name))
        Assert.Equal("drawing bytes", IO.File.ReadAllText(name))
        ' The written file takes the FileName from the reply, byname.dwg, not the name that was
        ' searched for.
        Assert.True(docs.GetFileByFileName(9, "byname", 1, out, name))
        Assert.Equal("drawing bytes", IO.File.ReadAllText(IO.Path.Combine(out, "byname.dwg")))
        Expect("p_obj_document_get_file_by_file_name", "@ContractID=9;@name=byname;@DocumentKindID=1")
        ' With Ret 0 the stored path is handed back unchanged, so name equals the source path
        ' rather than a copy in out.
        Assert.True(docs.GetFileByName(9, "plan", 1, out, name, 2, 8))
        Assert.Equal(source, name)
        Expect("p_obj_document_get_file_by_name", "@ContractID=9;@name=plan;@DocumentKindID=1;@DocumentTypeID=2;@ID=8")
        ' GetFileByNameID returns the DocumentRevisionID, 5, from the same get_file_by_name reply.
        Assert.Equal(5, docs.GetFileByNameID(9, "plan", 1))
        Dim deps = IO.Path.Combine(out, "deps")
        ' The semicolon list is split into names that are sent as XML. plan.dwg, which exists in
        ' the location folder, is expected to appear in deps, while other.dwg is checked only in
        ' the sent XML.
        docs.GetDependantFiles("plan.dwg;other.dwg", 9, deps)
        Assert.True(IO.File.Exists(IO.Path.Combine(deps, "plan.dwg")))
        Assert.Contains("<FileName>other.dwg</FileName>", StandIn.Sent("p_obj_document_get_dependant_files")("@XML"))
        ' The table name is compared exactly as the class sets it.
        Assert.Equal("DocumentLocaion", docs.getFileLocation(5).Tables(0).TableName)
        Expect("p_obj_document_getfilelocation", "@DocumentRevisionID=5")
    End Sub

    <Fact>
    Public Sub Doc03_FileMissingOrUnreadable_ReturnsFalseAndNoName()
        StandIn.Reset()
        ' Three failing replies are loaded: File bytes that cannot be unpacked, a path that does
        ' not exist, and an empty Clone that has columns but no rows.
        StandIn.Load(StandIn.MakeTable("p_obj_document_file_get", "FileName,File", {"bad.dwg", New Byte() {1, 2, 3}}),
                     StandIn.MakeTable("p_obj_document_get_file_by_name", "DocumentRevisionID,Ret,FileName", {5, 0, "/no/such/file.dwg"}),
                     StandIn.MakeTable("p_obj_document_get_file_by_file_name", "Ret,FileName", {0, "x"}).Clone())
        Dim docs As New Document("tester", StandIn.Url)
        ' name starts as "old" before each call, which proves that every failure resets it to an
        ' empty string rather than leaving it unchanged.
        Dim name = "old"
        Assert.False(docs.GetFile(5, NewFolder(), name))
        Assert.Equal("", name)
        name = "old"
        Assert.False(docs.GetFileByName(9, "plan", 1, NewFolder(), name))
        Assert.Equal("", name)
        name = "old"
        Assert.False(docs.GetFileByFileName(9, "plan", 1, NewFolder(), name))
        Assert.Equal("", name)
    End Sub

    <Fact>
    Public Sub Doc04_StatusAndReports()
        StandIn.Reset()
        ' The three status tables come back related: Document 1 owns revisions 10 and 11, and
        ' revision 11 owns transmittal T-1.
        StandIn.Load(StandIn.MakeTable("p_obj_document_get_status", "DocumentID,Name", {1, "GA-1"}, {2, "GA-2"}),
                     StandIn.MakeTable("p_obj_document_get_status_2", "DocumentRevisionID,DocumentID", {10, 1}, {11, 1}, {12, 2}),
                     StandIn.MakeTable("p_obj_document_get_status_3", "DocumentRevisionID,Transmittal", {11, "T-1"}),
                     StandIn.MakeTable("p_rpt_documentmanagement_summary_report", "Total", {4}),
                     StandIn.MakeTable("p_obj_document_get_overdues", "DocumentID", {2}),
                     StandIn.MakeTable("p_obj_document_get_contract_details", "ContractID", {9}))
        Dim docs As New Document("tester", StandIn.Url)
        Dim status = docs.GetDrawingStatus(9, "GA*", 1, 2, 0)
        Expect("p_obj_document_get_status", "@ContractID=9;@DrawingName=GA*;@DocumentKindID=1;@DocumentTypeID=2;@DrawingID=0")
        ' GetChildRows depends on the relations that GetDrawingStatus builds. In row order,
        ' revisions(1) is revision 11, the one that has a transmittal.
        Dim revisions = status.Tables("Document").Rows(0).GetChildRows("DocumentRevision")
        Assert.Equal(2, revisions.Length)
        Assert.Equal("T-1", revisions(1).GetChildRows("DocumentRevisionTransmittal").Single()("Transmittal"))
        Assert.Equal("Summary", docs.GetSummary().DataSetName)
        ' GetSummary takes no argument but still sends @p1=-1.
        Expect("p_rpt_documentmanagement_summary_report", "@p1=-1")
        Assert.Equal("Overdues", docs.GetOverdues().DataSetName)
        Assert.Equal(9, docs.GetDocumentContractDetails(9, "GA", 1).Tables(0).Rows(0)("ContractID"))
        ' The type and ID parameters are sent as 0 here.
        Expect("p_obj_document_get_contract_details", "@ContractID=9;@name=GA;@DocumentTypeID=0;@ID=0")
        docs.LinkContractManagement(9)
        Expect("p_obj_document_contractmanagement_link", "@ContractID=9")
    End Sub

    <Fact>
    Public Sub Doc05_CertificateLinks()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_document_getcastreference", "DocumentID,CastReferenceID", {3, 1}),
                     StandIn.MakeTable("p_obj_document_getcastreference_2", "CastReferenceID,Name", {1, "C-1"}, {2, "C-2"}))
        Dim docs As New Document("tester", StandIn.Url)
        ' True is sent as @DisplayInstances=1, and the result holds both the link table and the
        ' CastReference table.
        Dim links = docs.GetCastReference(3, True)
        Expect("p_obj_document_getcastreference", "@ID=3;@DisplayInstances=1")
        Assert.Equal(2, links.Tables("CastReference").Rows.Count)
        links.Tables("DocumentCastReference").Rows.Add(3, 2)
        ' The table's rows, including the locally added link to reference 2, go as XML in @XML,
        ' with the document id in @DocumentID.
        docs.UpdateCastReference(links.Tables("DocumentCastReference"), 3)
        Expect("p_obj_document_updatecastreference", "@DocumentID=3")
        Assert.Contains("<CastReferenceID>2</CastReferenceID>", StandIn.Sent("p_obj_document_updatecastreference")("@XML"))
        ' The table still belongs to the original DataSet after UpdateCastReference.
        Assert.Same(links, links.Tables("DocumentCastReference").DataSet)
    End Sub

    <Fact>
    Public Sub Doc06_DistributionLists()
        Dim lists As New DocumentDistributionList("tester", StandIn.Url)
        ' Crud ends without a Reset, so the recipient table is loaded on top of the state it
        ' leaves.
        Crud(lists, "DocumentDistributionList", "p_obj_document_distribution_list")
        StandIn.Load(StandIn.MakeTable("p_obj_document_distribution_list_getrecipient", "ContactID", {1}, {2}))
        Dim recipients = lists.GetDocumentDistributionListRecipient(4)
        Assert.Equal(2, recipients.Tables(0).Rows.Count)
        Assert.Equal("DocumentDistributionList", recipients.DataSetName)
        Expect("p_obj_document_distribution_list_getrecipient", "@id=4")
    End Sub

    <Fact>
    Public Sub Doc07_Interfaces()
        Dim face As New DocumentInterface("tester", StandIn.Url)
        ' script:=True adds a Script column to both rows before insert, and the update then
        ' carries it as @Script.
        Crud(face, "DocumentInterface", "p_obj_document_interface", script:=True)
        Assert.Equal("print 1", StandIn.Sent("p_obj_document_interface_update")("@Script"))
        ImportExport(face, "DocumentInterface", "p_obj_document_interface")
        ' The Reset clears what ImportExport left before the parse replies are loaded.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_document_interface_parse", "Name", {"GA-1"}, {"GA-2"}),
                     StandIn.MakeTable("p_obj_document_interface_parse_2", "ImportNumber", {3}),
                     StandIn.MakeTable("p_obj_document_interface_parse_update", "Name", {"GA-1"}))
        ' The path argument /store is not among the parse parameters that are checked.
        Dim parsed = face.GetInterfaceParse("<Docs/>", 9, 1, 2, 3, 4, "guid-1", "/store")
        Assert.Equal(2, parsed.Tables("DocumentInterfaceParse").Rows.Count)
        Assert.Equal(3, parsed.Tables("ImportNumber").Rows(0)(0))
        Expect("p_obj_document_interface_parse", "@contractID=9;@documentinterfaceID=1;@revisionIndex=2;@revisionFileSize=3;@revisionDate=4;@sessionGUID=guid-1")
        Assert.Equal("DocumentInterfaceParse", face.UpdateInterfaceParse("<Docs/>", 2, 3, 4, 9, "guid-1").Tables(0).TableName)
        Expect("p_obj_document_interface_parse_update", "@revisionIndex=2;@contractID=9;@sessionGUID=guid-1")
        ' True goes out as @updatedates=1, and 3 as @importNumber.
        face.FinishImport(9, "guid-1", True, "/store", 3)
        Expect("p_obj_document_interface_parse_insert", "@contractID=9;@sessionGUID=guid-1;@updatedates=1;@importNumber=3")
        face.ClearImport("guid-1")
        Expect("p_obj_document_interface_parse_delete", "@sessionGUID=guid-1")
        face.SaveLastImportPath(1, "/in/docs.xml")
        Expect("p_obj_document_interface_save_path", "@DocumentInterfaceID=1;@FilePath=/in/docs.xml")
    End Sub

    <Fact>
    Public Sub Doc08_Packages()
        Dim packages As New DocumentPackage("tester", StandIn.Url)
        Crud(packages, "DocumentPackage", "p_obj_document_package")
        StandIn.Load(StandIn.MakeTable("p_obj_document_package_getrecipient", "ContactID", {21}),
                     StandIn.MakeTable("p_obj_document_package_getdocument", "DocumentID", {11}, {12}),
                     StandIn.MakeTable("p_obj_document_package_getdocument_revision", "DocumentRevisionID", {13}),
                     StandIn.MakeTable("p_obj_document_package_getreason", "ReasonID", {6}),
                     StandIn.MakeTable("p_obj_document_package_adddocument", "ID", {77}),
                     StandIn.MakeTable("p_obj_document_package_saveasnew", "ID", {8}))
        Assert.Equal("DocumentTransmittalRecipient", packages.GetDocumentPackageRecipients(4).DataSetName)
        Expect("p_obj_document_package_getrecipient", "@id=4")
        packages.AddDocumentPackageRecipient(4, 21)
        Expect("p_obj_document_package_addrecipient", "@id=4;@ContactID=21")
        packages.DeleteDocumentPackageRecipient(4, 21)
        Expect("p_obj_document_package_deleterecipient", "@id=4;@ContactID=21")
        ' The list id comes first, so 51 becomes @id and 4 becomes @packageID.
        packages.AddDocumentDistributionListRecipient(51, 4)
        Expect("p_obj_document_package_add_distribution_recipient", "@id=51;@packageID=4")
        packages.SetRecipientTeamLeader(4, 21, 1)
        Expect("p_obj_document_package_set_teamleader", "@id=4;@ContactID=21;@IsLeader=1")
        Assert.Equal(2, packages.GetDocumentPackageDocuments(4).Tables(0).Rows.Count)
        Assert.Equal("DocumentTransmittalDocument", packages.GetDocumentPackageDocumentsRevision(4).DataSetName)
        Expect("p_obj_document_package_getdocument_revision", "@id=4")
        ' The returned ID, 77, is read from the adddocument reply.
        Assert.Equal(77, packages.AddDocumentPackageDocument(4, 11))
        Expect("p_obj_document_package_adddocument", "@id=4;@DocumentID=11")
        packages.DeleteDocumentPackageDocument(4, 11)
        Expect("p_obj_document_package_deletedocument", "@id=4;@DocumentID=11")
        ' GetDocumentPackageReason returns the ReasonID, 6, from the loaded row.
        Assert.Equal(6, packages.GetDocumentPackageReason(4))
        Assert.Equal(8, packages.DocumentPackageSaveAsNew(4, "<DocumentPackage/>"))
        Expect("p_obj_document_package_saveasnew", "@id=4;@XML=<DocumentPackage/>")
    End Sub

    <Fact>
    Public Sub Doc08_AddPackageDocumentFailure_ReturnsZero()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_obj_document_package_adddocument", "duplicate"}))
        ' A fault on the procedure yields 0 rather than an exception.
        Assert.Equal(0, New DocumentPackage("tester", StandIn.Url).AddDocumentPackageDocument(4, 11))
    End Sub

    <Fact>
    Public Sub Doc09_Transmittals()
        Dim transmittals As New DocumentTransmittal("tester", StandIn.Url)
        Crud(transmittals, "DocumentTransmittal", "p_obj_document_transmittal")
        TransmittalMethods(transmittals)
        transmittals.GetTransmittalResponses(1)
        ' The one-argument form sends exactly @username and @TransmittalID, in that order.
        Assert.Equal({"@username", "@TransmittalID"}, StandIn.Sent("p_obj_document_transmittal_getresponses").Keys.ToArray())
        StandIn.Load(StandIn.MakeTable("p_obj_document_transmittal_wizard", "DocumentTransmittalID", {60}, {61}))
        ' Passing facility 3 as the last argument adds @FacilityID, and the date is sent in
        ' sortable form with zero time. Two reply rows give two result rows.
        Dim made = transmittals.CreateTransmittalFromWizard(Data(StandIn.MakeTable("Pending", "DocumentRevisionID", {11})), "T-9", 21, 2, 1, 1, #2026-03-04#, "urgent", 0, 1, 5, 2, 9, 3)
        Assert.Equal(2, made.Tables(0).Rows.Count)
        Expect("p_obj_document_transmittal_wizard", "@name=T-9;@sentbyID=21;@reasonID=2;@ResponseDate=2026-03-04T00:00:00;@Notes=urgent;@Copies=2;@ContractID=9;@FacilityID=3")
        transmittals.CreateTransmittalFromWizard(Data(StandIn.MakeTable("Pending", "DocumentRevisionID", {11})), "T-9", 21, 2, 0, 0, #2026-03-05#, "", 0, 1, 5, 2, 9)
        ' Without the last argument, the @FacilityID key is absent altogether rather than sent
        ' with a default value.
        Assert.False(StandIn.Sent("p_obj_document_transmittal_wizard").ContainsKey("@FacilityID"))

        ' DocumentPendingTransmittalSearch uses the transmittal procedures for insert, get, update
        ' and delete, as the final list shows, but has its own search and resend procedures.
        Dim pending As New DocumentPendingTransmittalSearch("tester", StandIn.Url)
        StandIn.Reset()
        pending.Insert(Data(StandIn.MakeTable("DocumentTransmittal", "DocumentTransmittalID,Name", {0, "T-1"})))
        Dim held = pending.GetByID(1)
        Assert.Equal("T-1", held.Tables("DocumentTransmittal").Rows(0)("Name"))
        pending.Update(held)
        StandIn.Load(StandIn.MakeTable("p_obj_document_pending_transmittal_search", "DocumentRevisionID,ContactID", {11, 21}))
        Assert.Equal("DocumentTransmittal", pending.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        pending.Delete(held)
        pending.Delete(1)
        pending.SetPendingResend(Data(StandIn.MakeTable("Pending", "DocumentRevisionID", {11})), 1)
        Expect("p_obj_document_pending_resend", "@resend=1")
        ' Because of the Reset above, the list holds only the calls from this pending section, in
        ' call order.
        Assert.Equal({"p_obj_document_transmittal_insert", "p_obj_document_transmittal_getbyid", "p_obj_document_transmittal_update", "p_obj_document_pending_transmittal_search", "p_obj_document_transmittal_delete", "p_obj_document_transmittal_deletebyid", "p_obj_document_pending_resend"}, StandIn.Procedures().ToArray())
    End Sub

    <Fact>
    Public Sub Doc10_Rfis()
        StandIn.Reset()
        Dim rfis As New DocumentRFI("tester", StandIn.Url)
        ' Insert is given a DataSet with a second table and is still expected to return 1.
        Assert.Equal(1, rfis.Insert(Data(StandIn.MakeTable("DocumentTransmittal", "DocumentTransmittalID,Name", {0, "RFI-1"}), StandIn.MakeTable("DocumentTransmittal_Meta", "X", {1}))))
        StandIn.Load(StandIn.MakeTable("p_obj_document_rfi_getbyid", "DocumentTransmittalID,Name", {1, "RFI-1"}),
                     StandIn.MakeTable("p_obj_document_rfi_getbyid_7", "RevisionID", {1}),
                     StandIn.MakeTable("p_obj_document_rfi_search", "DocumentTransmittalID,Name", {1, "RFI-1"}))
        Dim held = rfis.GetByID(1)
        Assert.Equal("DocumentTransmittalObject", held.DataSetName)
        held.Tables("DocumentTransmittal").Rows(0)("Name") = "RFI-1b"
        rfis.Update(held)
        ' A DocumentTransmittal reads the renamed row, so RFI updates land where transmittals
        ' read. This call also adds transmittal_getbyid to the list below.
        Assert.Equal("RFI-1b", New DocumentTransmittal("tester", StandIn.Url).GetByID(1).Tables(0).Rows(0)("Name"))
        Assert.Equal("DocumentTransmittal", rfis.Search({10, DBNull.Value, ""}).Tables(0).TableName)
        rfis.Delete(held)
        rfis.Delete(1)
        ' RFI deletes go through the transmittal delete procedures.
        Assert.Equal({"p_obj_document_rfi_insert", "p_obj_document_rfi_getbyid", "p_obj_document_rfi_update", "p_obj_document_transmittal_getbyid", "p_obj_document_rfi_search", "p_obj_document_transmittal_delete", "p_obj_document_transmittal_deletebyid"}, StandIn.Procedures().ToArray())

        ' TransmittalMethods resets the recorded calls, so the procedure list above has to be
        ' checked before it runs.
        TransmittalMethods(rfis)
        ' The two-argument form adds @documentTransmittalRevisionID.
        rfis.GetTransmittalResponses(1, 4)
        Expect("p_obj_document_transmittal_getresponses", "@TransmittalID=1;@documentTransmittalRevisionID=4")
        StandIn.Load(StandIn.MakeTable("p_obj_document_rfi_wizard", "DocumentTransmittalID", {70}),
                     StandIn.MakeTable("p_obj_document_new_revision", "Code", {"B"}))
        ' The label argument 0 leaves @LabelID out, as asserted below, while change order 6 is
        ' sent.
        Dim made = rfis.CreateRFIFromWizard(Data(StandIn.MakeTable("Pending", "DocumentRevisionID", {11})), "RFI-2", 21, "Beam clash", "see sketch", 0, 1, 5, #2026-03-04#, 9, 0, 6)
        Assert.Equal(70, made.Tables(0).Rows(0)(0))
        Expect("p_obj_document_rfi_wizard", "@name=RFI-2;@Subject=Beam clash;@ResponseDate=2026-03-04T00:00:00;@ContractID=9;@ChangeOrderID=6")
        Assert.False(StandIn.Sent("p_obj_document_rfi_wizard").ContainsKey("@LabelID"))
        ' The trailing space is trimmed here as well.
        Assert.Equal("B", rfis.GetNewRevision("A "))
        rfis.AddRevised(1, 2, 3, "jo", "answered")
        Expect("p_obj_document_rfi_revisor_update", "@documentTransmittalID=1;@documentTransmittalrevisionID=2;@revisioncodeID=3;@revisedby=jo")
        ' A revision delete goes through transmittal_deletebyid using @transmittalRevisionID.
        rfis.DeleteRevision(2)
        Expect("p_obj_document_transmittal_deletebyid", "@transmittalRevisionID=2")
        ' UDF calls send DocumentRFI, while GetBusinessObjectName stays DocumentTransmittal.
        Udfs(rfis, "DocumentRFI", "DocumentTransmittal")
    End Sub

    <Fact>
    Public Sub Doc11_TransmittalResponses()
        Crud(New DocumentTransmittalResponse("tester", StandIn.Url, 4), "DocumentTransmittalResponse", "p_obj_document_transmittal_response", search:=False)
        ' The last GetByID call inside Crud passed 2, yet @TransmittalID is 4, the transmittal
        ' given to the constructor.
        Expect("p_obj_document_transmittal_response_getbyid", "@TransmittalID=4")
    End Sub

    <Fact>
    Public Sub Doc12_Lookups()
        ' Each object maps to its table name and procedure prefix, and every entry runs the same
        ' Crud and ImportExport checks.
        Dim lookups = New Dictionary(Of BaseBusinessObject, String()) From {
            {New DocumentRevisionCode("tester", StandIn.Url), {"DocumentRevisionCode", "p_obj_document_revision_code"}},
            {New DocumentStatus("tester", StandIn.Url), {"DocumentStatus", "p_obj_document_status"}},
            {New DocumentTransmittalReason("tester", StandIn.Url), {"DocumentTransmittalReason", "p_obj_document_transmittal_reason"}},
            {New DocumentType("tester", StandIn.Url), {"DocumentType", "p_obj_document_type"}}}
        For Each lookup In lookups
            Crud(lookup.Key, lookup.Value(0), lookup.Value(1))
            ImportExport(lookup.Key, lookup.Value(0), lookup.Value(1))
        Next
    End Sub

    ' The transmittal methods DocumentTransmittal and DocumentRFI share by name (late bound).
    Private Sub TransmittalMethods(t As Object)
        ' t is Object, so every call binds at run time, and a missing member fails only when its
        ' line is reached.
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("p_obj_document_pending_transmittal_wizard", "DocumentRevisionID", {11}, {12}),
                     StandIn.MakeTable("p_obj_document_transmittal_getdocument", "DocumentRevisionID", {11}),
                     StandIn.MakeTable("p_obj_document_transmittal_getrecipient", "ContactID", {21}),
                     StandIn.MakeTable("p_obj_document_transmittal_getresponses", "Response", {"ok"}))
        Assert.Equal(2, t.GetPendingTransmittal(2, 21, 11).Tables(0).Rows.Count)
        Expect("p_obj_document_pending_transmittal_wizard", "@bytype=2;@contactID=21;@documentID=11")
        Assert.Equal("DocumentTransmittalDocument", t.GetDocumentTransmittalDocuments(1).DataSetName)
        Assert.Equal("DocumentTransmittalRecipient", t.GetDocumentTransmittalRecipients(1).DataSetName)
        Assert.Equal("DocumentTransmittalResponses", t.GetTransmittalResponses(1).DataSetName)
        t.AddDocumentTransmittalDocument(1, 11)
        Expect("p_obj_document_transmittal_adddocument", "@id=1;@DocumentRevisionID=11")
        t.DeleteDocumentTransmittalDocument(1, 11)
        Expect("p_obj_document_transmittal_deletedocument", "@id=1;@DocumentRevisionID=11")
        t.AddDocumentTransmittalRecipient(1, 21)
        Expect("p_obj_document_transmittal_addrecipient", "@id=1;@ContactID=21")
        t.DeleteDocumentTransmittalRecipient(1, 21)
        Expect("p_obj_document_transmittal_deleterecipient", "@id=1;@ContactID=21")
        t.SetRecipientTeamLeader(1, 21, 1)
        Expect("p_obj_document_transmittal_set_teamleader", "@id=1;@ContactID=21;@IsLeader=1")
        ' The transmittal id comes first in the call but is sent as @transmittalID, with the other
        ' id as @id. The copy methods below follow the same order.
        t.AddDocumentTransmittalPackage(1, 31)
        Expect("p_obj_document_transmittal_addpackage", "@id=31;@transmittalID=1")
        t.AddDocumentTransmittalPackageRecipient(1, 31)
        Expect("p_obj_document_transmittal_addpackage_recipient", "@id=31;@transmittalID=1")
        t.AddDocumentTransmittalCopy(1, 41)
        Expect("p_obj_document_transmittal_addtransmittal", "@id=41;@transmittalID=1")
        t.AddDocumentTransmittalCopyRecipient(1, 41)
        Expect("p_obj_document_transmittal_addtransmittal_recipient", "@id=41;@transmittalID=1")
        t.AddDocumentDistributionListRecipient(51, 1)
        Expect("p_obj_document_transmittal_add_distribution_recipient", "@id=51;@transmittalID=1")
        t.RemoveOldPending(1, 11, 21)
        Expect("p_obj_document_transmittal_pending_done", "@DocumentTransmittalID=1;@DocumentRevisionID=11;@RecipientID=21")
        t.SetDocumentTransmittalAsSent(1)
        Expect("p_obj_document_transmittal_set_as_sent", "@id=1")
        ' Sent reports the latest call. The procedure was just called with @id=1, and this batch
        ' form sends @id=0 with the rows as XML in @transmittals.
        t.SetTransmittalAsSent(Data(StandIn.MakeTable("Transmittal", "DocumentTransmittalID", {1}, {2})))
        Expect("p_obj_document_transmittal_set_as_sent", "@id=0")
        Assert.Contains("<DocumentTransmittalID>2</DocumentTransmittalID>", StandIn.Sent("p_obj_document_transmittal_set_as_sent")("@transmittals"))
    End Sub

    ''' <summary>Insert two rows, GetByID, Update, Search, Delete and DeleteByID, as the class configures them.</summary>
    Friend Shared Sub Crud(item As BaseBusinessObject, table As String, prefix As String, Optional search As Boolean = True, Optional byId As Boolean = True, Optional script As Boolean = False)
        ' Both rows start with ID 0 and are expected to become IDs 1 and 2 in insert order, since
        ' GetByID(2) returns Second, and Insert is expected to return 1.
        StandIn.Reset()
        Dim rows = StandIn.MakeTable(table, table & "ID,Name", {0, "First"}, {0, "Second"})
        If script Then rows.Columns.Add("Script", GetType(String))
        If script Then rows.Rows.Cast(Of DataRow).ToList().ForEach(Sub(r) r("Script") = "print 1")
        Assert.Equal(1, item.Insert(Data(rows)))
        Dim held = item.GetByID(2)
        Assert.Equal(table & "Object", held.DataSetName)
        Assert.Equal("Second", held.Tables(table).Rows(0)("Name"))
        ' The name is changed in the fetched DataSet, so the search can only match if Update
        ' stored the change.
        held.Tables(table).Rows(0)("Name") = "Changed"
        item.Update(held)
        Dim expected As New List(Of String) From {"insert", "getbyid", "update"}
        If search Then
            ' Chan* matches through the trailing wildcard, and Single requires exactly one match,
            ' which proves that First was not renamed.
            Assert.Equal("Changed", item.Search({10, DBNull.Value, "Chan*"}).Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
            expected.Add("search")
        End If
        item.Delete(held)
        expected.Add("delete")
        If byId Then
            ' DeleteByID removes row 1, after Delete(held) has removed row 2.
            item.Delete(1)
            expected.Add("deletebyid")
        End If
        ' Names are compared in lower case, in call order, as a complete list, so any extra or
        ' reordered call fails the test.
        Assert.Equal(expected.Select(Function(v) prefix.ToLower() & "_" & v), StandIn.Procedures().Select(Function(p) p.ToLower()))
        ' This runs after the list check, so these GetByID calls are not counted. With DeleteByID
        ' both rows are gone; otherwise row 1 remains, giving 1.
        Assert.Equal(If(byId, 0, 1), item.GetByID(1).Tables(0).Rows.Count + item.GetByID(2).Tables(0).Rows.Count)
    End Sub

    ''' <summary>Import of a two-record file, one record a call, then Export.</summary>
    Friend Shared Sub ImportExport(item As BaseBusinessObject, table As String, prefix As String)
        StandIn.Reset()
        Dim file = IO.Path.Combine(NewFolder(), "in.xml")
        IO.File.WriteAllText(file, $"<Root><{table}><Name>A</Name></{table}><{table}><Name>B</Name></{table}></Root>")
        ' Each import call is answered with Status 0 and an empty message.
        StandIn.Load(StandIn.MakeTable(prefix & "_import", "Status,Message", {0, ""}), StandIn.MakeTable(prefix & "_export", "XML", {$"<{table}><Name>A</Name></{table}>"}))
        Dim imported = 0
        ' The handler keeps only the latest done count, which should reach 2 after both records.
        Dim handler As BaseBusinessObject.ImportXMLEventNotificationEventHandler = Sub(total, done, duplicates, failed) imported = done
        AddHandler item.ImportXMLEventNotification, handler
        item.Import(file)
        ' Removing the handler stops later imports on this object from writing to this closure.
        RemoveHandler item.ImportXMLEventNotification, handler
        Assert.Equal(2, imported)
        Assert.Equal(2, StandIn.Procedures().Where(Function(p) p.ToLower() = prefix.ToLower() & "_import").Count())
        ' One call is made per record, and the last one carries record B wrapped in its own Import
        ' element.
        Assert.Contains($"<Import><{table}><Name>B</Name></{table}></Import>", StandIn.Sent(prefix & "_import")("@XML"))
        Assert.Contains("<Name>A</Name>", item.Export())
    End Sub

    ''' <summary>The four UDF overrides send their own object name and leave TableAlias1 as it was.</summary>
    Friend Shared Sub Udfs(item As BaseBusinessObject, udfName As String, alias1 As String)
        StandIn.Reset()
        ' Both tables are empty Clones with a single column, yet forty user-field rows are
        ' expected below.
        StandIn.Load(StandIn.MakeTable("p_obj_userfield_get", "String1Label").Clone(), StandIn.MakeTable("p_obj_userfield_data_get", "String1Active").Clone())
        Assert.Equal(40, item.GetUserFields().Tables(0).Rows.Count)
        Assert.Equal(0, item.GetUserFieldData(1).Tables(0).Rows.Count)
        item.UpdateUserFields(Data(StandIn.MakeTable("UserFieldInfo", "ColumnName,Label,Active,Mandatory", {"String1", "Grade", True, False})))
        item.UpdateUserFieldData(1, Data(StandIn.MakeTable("UserFieldData", "ColumnName,Value", {"String1", "S355"})))
        For Each proc In {"p_obj_userfield_get", "p_obj_userfield_data_get", "p_obj_userfield_update", "p_obj_userfield_data_update"}
            Expect(proc, "@SystemObjectName=" & udfName)
        Next
        Assert.Equal(alias1, item.GetBusinessObjectName)
    End Sub

    Friend Shared Sub Expect(procedure As String, pairs As String)
        ' Only the listed keys are checked, so any extra parameters pass.
        Dim sent = StandIn.Sent(procedure)
        For Each pair In pairs.Split(";"c)
            ' Each pair is split at its first "=", so a value may itself contain "=". A pair with
            ' no "=" gives -1 and makes Substring throw, and values cannot contain ";" because it
            ' separates the pairs.
            Dim at = pair.IndexOf("="c)
            Assert.True(sent.ContainsKey(pair.Substring(0, at)), procedure & " lacks " & pair)
            ' Values are compared as the strings recorded for the call, so True is expected as 1.
            Assert.Equal(pair.Substring(at + 1), sent(pair.Substring(0, at)))
        Next
    End Sub

    Friend Shared Function NewFolder() As String
        ' The N format gives 32 hex digits without hyphens, so each call returns a new empty
        ' folder under the temp path.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "doc-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class
