''' <summary>CON jobs: contracts, change orders, budgets, batches, lots and paint finishes.</summary>
Partial Public Class ContractTests
    ''' <summary>
    ''' Columns come as one comma-separated string such as "ContractID,Name", and each row is an
    ''' object array. The name is often left empty because Answers overwrites TableName before
    ''' loading.
    ''' </summary>
    Private Shared Function T(name As String, columns As String, ParamArray rows()() As Object) As DataTable
        Return StandIn.MakeTable(name, columns, rows)
    End Function

    ''' <summary>
    ''' AddRange keeps the argument order, so Tables(0) is the first table passed. A DataTable can
    ''' belong to only one DataSet, so each table built by T is wrapped here once at most.
    ''' </summary>
    Private Shared Function Ds(ParamArray tables() As DataTable) As DataSet
        Dim data As New DataSet()
        data.Tables.AddRange(tables)
        Return data
    End Function

    ''' <summary>Loads the tables as the answers of one procedure: p_x, p_x_2, p_x_3 ...</summary>
    Private Shared Sub Answers(procedure As String, ParamArray tables() As DataTable)
        For i = 0 To tables.Length - 1
            tables(i).TableName = procedure & If(i = 0, "", "_" & (i + 1))
        Next
        ' The tables are renamed in place before loading, so a caller holding one of them sees the
        ' procedure-based name afterwards.
        StandIn.Load(tables)
    End Sub

    ''' <summary>
    ''' Runs the CRUD verbs a class configures (procedure = prefix_verb) and checks the procedures
    ''' reached and the aliases its results take (aliases: first, second, search).
    ''' </summary>
    Private Shared Sub Crud(obj As Base.BaseBusinessObject, prefix As String, aliases As String, verbs As String)
        ' Crud resets first because the final assertion compares the whole list of procedures
        ' reached, so calls made before this helper must not be counted.
        StandIn.Reset()
        ' names(0) names the main table, names(1) the second getbyid table, and names(2) the
        ' search result. Classes tested without search pass only two aliases, and names(2) is read
        ' only in the search case.
        Dim names = aliases.Split(","c)
        ' Two result sets with different columns let the getbyid case check that both are renamed,
        ' to names(0) and names(1).
        Answers(prefix & "_getbyid", T("", "A", {1}), T("", "B", {2}))
        Answers(prefix & "_search", T("", "C", {3}))
        ' The input table takes the main alias and an id column built from it, for example
        ' ContractID for "Contract". Its two rows carry id 0.
        Dim data = Ds(T(names(0), names(0) & "ID,Name", {0, "first"}, {0, "second"}))
        For Each verb In verbs.Split(","c)
            ' Underscores are stripped only for matching. The procedure names checked below still
            ' use the verb as written.
            Select Case verb.Replace("_", "")
                Case "insert" : Assert.Equal(1, obj.Insert(data))
                Case "update" : obj.Update(data)
                ' The DataSet is passed typed as Object, so the call binds by that static type
                ' rather than to the integer-id Delete used for deletebyid.
                Case "delete" : obj.Delete(CObj(data))
                Case "deletebyid"
                    obj.Delete(7)
                    ' Parameter values are read back as strings, so id 7 arrives as "7" under @id
                    ' of prefix_deletebyid.
                    Assert.Equal("7", Sent(prefix & "_" & verb)("@id"))
                ' The criteria mix an integer, DBNull.Value and a string. Only the name of the
                ' first result table is checked, and it must equal names(2).
                Case "search" : Assert.Equal(names(2), obj.Search({5, DBNull.Value, "x"}).Tables(0).TableName)
                Case "getbyid"
                    Dim byId = obj.GetByID(4)
                    ' The DataSet name is the main alias plus "Object", for example
                    ' "ContractObject".
                    Assert.Equal(names(0) & "Object", byId.DataSetName)
                    Assert.Equal({names(0), names(1)}, {byId.Tables(0).TableName, byId.Tables(1).TableName})
            End Select
        Next
        ' Both sides are lowercased because prefixes mix case, as in "p_obj_Contract". Sequence
        ' equality checks order and count, so each verb must reach exactly one procedure, in the
        ' order the verbs were run.
        Assert.Equal(verbs.Split(","c).Select(Function(v) prefix.ToLowerInvariant() & "_" & v), StandIn.Procedures().Select(Function(p) p.ToLowerInvariant()))
    End Sub

    ''' <summary>
    ''' B ends with an underscore, so B &amp; "manualposting" gives
    ''' "p_obj_contractbudget_manualposting".
    ''' </summary>
    Private Const N As String = "p_obj_contractnesting_", P As String = "p_obj_contract_prelimlisting_", CL As String = "p_obj_customer_listing_", B As String = "p_obj_contractbudget_"

    ''' <summary>
    ''' Names are looked up in the order given. A parameter that was not sent makes the Dictionary
    ''' indexer throw KeyNotFoundException, which fails the test.
    ''' </summary>
    Private Shared Function Pick(sent As Dictionary(Of String, String), ParamArray names() As String) As String()
        Return names.Select(Function(n) sent(n)).ToArray()
    End Function

    ''' <summary>The named parameters of the last call of a procedure, in order.</summary>
    Private Shared Function SentValues(procedure As String, ParamArray names() As String) As String()
        Return Pick(StandIn.Sent(procedure), names)
    End Function

    ''' <summary>
    ''' Values are compared as strings throughout. A Boolean True is expected as "1" and False as
    ''' "0", as the report tests show.
    ''' </summary>
    Private Shared Function Sent(procedure As String) As Dictionary(Of String, String)
        Return StandIn.Sent(procedure)
    End Function

    ' CON-1
    <Fact>
    Public Sub Contracts_CrudAndReads()
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        ' getbyid is left out here because Contract's GetByID needs the 21 result sets loaded by
        ' LoadContract and has its own test.
        Crud(contract, "p_obj_Contract", "Contract,Contract_Meta,Contract", "insert,update,delete,search,deletebyid")

        StandIn.Reset()
        ' Both answer rows must come back under the table name "Contract", with row 1 being
        ' "Tower".
        Answers("p_sup_contract_getbyid", T("", "ContractID,Name", {3, "Bridge"}, {4, "Tower"}))
        Answers("p_obj_contract_get_Lots", T("", "LotID", {1}, {2}))
        Answers("p_obj_contract_get_Batches", T("", "BatchID", {5}))
        Answers("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarks", T("", "MarkID", {6}))
        Answers("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarkItems", T("", "MarkItemID", {7}))
        Answers("p_obj_contract_getchildobject_ids", T("", "ChildID", {8}))
        Assert.Equal("Tower", contract.GetByIDLight(3).Tables("Contract").Rows(1)("Name"))
        Assert.Equal("3", Sent("p_sup_contract_getbyid")("@id"))
        Assert.Equal(2, contract.GetContractLots(3).Tables(0).Rows.Count)
        ' Without a phase argument @PhaseID is not sent at all. With phase 9 it is sent as "9".
        Assert.False(Sent("p_obj_contract_get_Lots").ContainsKey("@PhaseID"))
        contract.GetContractLots(3, 9)
        Assert.Equal("9", Sent("p_obj_contract_get_Lots")("@PhaseID"))
        Assert.Equal(5, contract.GetContractBatches(3).Tables(0).Rows(0)(0))
        ' The third argument is the lot, and it must arrive as @LotID.
        Assert.Equal(6, contract.GetContractMarkPhaseLotMarks(3, 9, 11).Tables(0).Rows(0)(0))
        Assert.Equal("11", Sent("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarks")("@LotID"))
        Assert.Equal(7, contract.GetContractMarkPhaseLotMarkItems(3, 9, 12).Tables(0).Rows(0)(0))
        Assert.Equal("12", Sent("p_obj_contract_detailedlisting_get_contractMarkPhaseLotMarkItems")("@LotID"))
        ' This call sends the contract as @ContractID, not as @id like the getbyid procedures.
        Assert.Equal(8, contract.GetContractChildItems(3).Tables(0).Rows(0)(0))
        Assert.Equal("3", Sent("p_obj_contract_getchildobject_ids")("@ContractID"))
    End Sub

    ''' <summary>The 21 result sets of p_obj_Contract_getbyid, with the keys its relations use.</summary>
    Private Shared Sub LoadContract(orphanContactAddress As Integer)
        ' Every one of the 21 result sets starts as a one-column table. Only the positions the
        ' relations read are then replaced with keyed data.
        Dim tables As New List(Of DataTable)
        ' 0 To 20 is inclusive, so there are 21 tables, and index 20 is the one the test expects
        ' to be named "Documents".
        For i = 0 To 20
            tables.Add(T("", "N", {i}))
        Next
        tables(0) = T("", "ContractID,Name", {3, "Bridge"})
        tables(7) = T("", "AddressID,Line", {1, "Quay"}, {2, "Dock"})
        ' Contact 2 points at orphanContactAddress. The value 2 matches the "Dock" row in table 7,
        ' while a value with no address row breaks the relation's constraint.
        tables(9) = T("", "ContactID,AddressID", {1, 1}, {2, orphanContactAddress})
        ' Off-site address 5 matches only the contact in table 13 whose AddressID is 5, giving
        ' exactly one child row.
        tables(11) = T("", "OffSiteAddressID", {5})
        tables(13) = T("", "ContactID,AddressID", {3, 5})
        tables(17) = T("", "ChangeOrderClientChangeOrderID", {8}, {9})
        ' Change order 2 links to client change order 9, which is row 1 of table 17, so that row's
        ' only child has ChangeOrderID 2.
        tables(19) = T("", "ChangeOrderID,ChangeOrderClientChangeOrderID", {1, 8}, {2, 9})
        Answers("p_obj_Contract_getbyid", tables.ToArray())
    End Sub

    ' CON-1 rule: GetByID relates addresses, off-site addresses and change orders, with constraints.
    <Fact>
    Public Sub Contracts_GetByIDRelatesItsTablesAndRefusesOrphans()
        StandIn.Reset()
        LoadContract(2)
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        Dim data = contract.GetByID(3)
        Assert.Equal("ContractObject", data.DataSetName)
        Assert.Equal("Documents", data.Tables(20).TableName)
        ' Rows(1) is contact 2 with AddressID 2. Its parent through the relation named "Contact"
        ' is the address whose Line is "Dock".
        Assert.Equal("Dock", data.Tables("Contact").Rows(1).GetParentRow("Contact")("Line"))
        Assert.Single(data.Tables("OffSiteAddress").Rows(0).GetChildRows("OffSiteContact"))
        Assert.Equal(2, data.Tables("ChangeOrderClientChangeOrder").Rows(1).GetChildRows("ClientChangeOrder")(0)("ChangeOrderID"))
        ' Address 99 has no parent row. A DataRelation created with constraints over such data
        ' throws ArgumentException, which ThrowsAny accepts, including derived types.
        LoadContract(99)
        Assert.ThrowsAny(Of ArgumentException)(Function() contract.GetByID(3))
    End Sub

    ' CON-2
    <Fact>
    Public Sub ContractPhases_GetUpdateAndHasMarks()
        StandIn.Reset()
        Answers("p_obj_contract_phase_getbyid", T("", "PhaseID,Name", {1, "P1"}, {2, "P2"}))
        Answers("p_obj_contract_phase_update", T("", "Result", {2}))
        Answers("p_obj_contract_phase_hasmarks", T("", "HasLines", {1}))
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        ' The first result set is expected back under the name "ContractPhase", and the contract
        ' id is sent as @id.
        Dim phases = contract.GetContractPhases(3)
        Assert.Equal("ContractPhase", phases.Tables(0).TableName)
        Assert.Equal("3", Sent("p_obj_contract_phase_getbyid")("@id"))
        ' The return value is the Result column of the update answer, here 2.
        Assert.Equal(2, contract.UpdateContractPhases(phases))
        ' The rows travel as XML elements named after the table, which is why the table name
        ' matters.
        Assert.Contains("<ContractPhase>", Sent("p_obj_contract_phase_update")("@XML"))
        Assert.True(contract.CheckPhaseHasMarks(2))
        Assert.Equal("2", Sent("p_obj_contract_phase_hasmarks")("@PhaseID"))
    End Sub

    ' CON-2 rule: only HasLines = 1 in the first row counts; other values or no rows give False.
    <Fact>
    Public Sub ContractPhases_HasMarksIsFalseForOtherValuesAndNoRows()
        StandIn.Reset()
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        ' Only the first row is read, so 0 followed by 1 still gives False.
        Answers("p_obj_contract_phase_hasmarks", T("", "HasLines", {0}, {1}))
        Assert.False(contract.CheckPhaseHasMarks(2))
        ' A table with the column but no rows gives False rather than throwing.
        Answers("p_obj_contract_phase_hasmarks", T("", "HasLines"))
        Assert.False(contract.CheckPhaseHasMarks(2))
        StandIn.Reset()
        ' After Reset, nothing is loaded for the procedure, and the call must still return False.
        Assert.False(contract.CheckPhaseHasMarks(2))
    End Sub

    ' CON-3
    <Fact>
    Public Sub ContractReports_ReportsAndModules()
        StandIn.Reset()
        Answers("p_obj_contract_getreports", T("", "ReportID", {1}, {2}))
        Answers("p_obj_contract_getreportmodules", T("", "ModuleID", {4}))
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        Assert.Equal(2, contract.GetContractReports(4, 3, True).Tables(0).Rows.Count)
        ' The arguments map in order to module 4, contract 3 and MyReports True, which is sent as
        ' "1".
        Assert.Equal({"4", "3", "1"}, SentValues("p_obj_contract_getreports", "@ModuleID", "@ContractID", "@MyReports"))
        Assert.Equal(4, contract.GetContractReportsModules(3, False).Tables(0).Rows(0)(0))
        Assert.Equal("0", Sent("p_obj_contract_getreportmodules")("@MyReports"))
    End Sub

    ' CON-4
    <Fact>
    Public Sub Archiving_CheckArchiveUnArchive()
        StandIn.Reset()
        ' Each reason that blocks archiving comes back as one row.
        Answers("p_obj_contract_archive_checkcanarchive", T("", "Reason", {"open orders"}, {"stock"}))
        Dim contract As New ContractManagement.Contract("tester", StandIn.Url)
        Assert.Equal(2, contract.CheckIfCanArchive(3).Tables(0).Rows.Count)
        contract.Archive(3, True)
        contract.UnArchive(3)
        ' Archive and UnArchive each reach only their own procedure. The check is not repeated
        ' inside Archive.
        Assert.Equal({"p_obj_contract_archive_checkcanarchive", "p_obj_contract_archive", "p_obj_contract_unarchive"}, StandIn.Procedures())
        Assert.Equal("1", Sent("p_obj_contract_archive")("@DeleteNestingData"))
        ' UnArchive names its parameter @ID in upper case, unlike the @id of the getbyid calls.
        Assert.Equal("3", Sent("p_obj_contract_unarchive")("@ID"))
    End Sub

    ' CON-5
    <Fact>
    Public Sub CustomerContracts_Crud()
        Crud(New ContractManagement.Customer.CustomerContract("tester", StandIn.Url), "p_obj_customer_contract", "Contract,Contract_Meta,Contract", "insert,update,delete,search,getbyid,deletebyid")
    End Sub

    ' CON-6
    <Fact>
    Public Sub ChangeOrders_CrudAndActions()
        ' Crud resets at its start, so the two class runs here do not see each other's calls.
        Crud(New ContractManagement.ChangeOrderStatus("tester", StandIn.Url), "p_obj_contract_changeorderstatus", "ChangeOrderStatus,ChangeOrderStatus_Meta,ChangeOrderStatus", "insert,update,delete,search,getbyid,deletebyid")
        Dim orders As New ContractManagement.ChangeOrder("tester", StandIn.Url)
        Crud(orders, "p_obj_contract_changeorder", "ChangeOrder,ChangeOrder_Meta,ChangeOrder", "insert,update,delete,search,getbyid,deletebyid")

        StandIn.Reset()
        Answers("p_obj_contract_changeorder_addestimate", T("", "EstimateID", {5}))
        Answers("p_obj_contract_changeorder_new_revision", T("", "Code", {"C"}))
        Answers("p_obj_contract_changeorder_refreshcorrespondance", T("", "DocumentID", {1}, {2}))
        ' Every row of the ChangeOrder table is expected in the @xml, including the last one, id
        ' 2.
        orders.BatchUpdate(Ds(T("ChangeOrder", "ChangeOrderID", {1}, {2})))
        Assert.Contains("<ChangeOrderID>2</ChangeOrderID>", Sent("p_obj_contract_changeorder_batchupdate")("@xml"))
        Assert.Equal(5, orders.AddEstimate(1, 5).Tables(0).Rows(0)(0))
        Assert.Equal("5", Sent("p_obj_contract_changeorder_addestimate")("@EstimateID"))
        orders.PublishToBudgets(1)
        Assert.Equal("1", Sent("p_obj_contract_changeorder_publishtobudgets")("@ChangeOrderID"))
        ' The revision code is trimmed before it is sent, so " B " goes out as "B". The first
        ' row's Code becomes the return value.
        Assert.Equal("C", orders.GetNewRevision(" B "))
        Assert.Equal("B", Sent("p_obj_contract_changeorder_new_revision")("@CurrentRevisionCode"))
        Dim grid = T("Correspondance", "DocumentID", {1})
        Dim owner = Ds(grid)
        ' The grid already belongs to owner. The Same check shows it is still attached there after
        ' its XML was sent, and the two rows of the reply are returned separately.
        Assert.Equal(2, orders.refreshCorrespondanceGrid(1, grid).Tables(0).Rows.Count)
        Assert.Same(owner, grid.DataSet)
        Assert.Contains("<Correspondance>", Sent("p_obj_contract_changeorder_refreshcorrespondance")("@xml"))
    End Sub

    ' CON-7
    <Fact>
    Public Sub StockReservation_InsertAndGetByID()
        StandIn.Reset()
        Answers("p_obj_itemreservation_reserve", T("", "ItemReservationID", {9}))
        ' The rows carry ids 9 and 10. GetByID(10) must yield only the row with Qty 2.0 under the
        ' table name "Allocation".
        StandIn.Load(T("ItemReservation", "ItemReservationID,Qty", {9, 4.0}, {10, 2.0}))
        Dim allocation As New ContractManagement.Allocation("tester", StandIn.Url)
        ' Insert(2, 5, 4, 1, 12, 3, 7) maps to ReservationType 2, Qty_Ordered 5, Qty_Allocated 4,
        ' Qty_Welded 1 and ItemTypeID 7. Contract 12 and phase 3 go into the fragment,
        ' @ItemReservationID is sent as "0", and the returned id 9 comes from the reply.
        Assert.Equal(9, allocation.Insert(2, 5, 4, 1, 12, 3, 7))
        Dim args = Sent("p_obj_itemreservation_reserve")
        Assert.Equal({"0", "2", "5", "4", "1", "7"}, Pick(args, "@ItemReservationID", "@ReservationType", "@Qty_Ordered", "@Qty_Allocated", "@Qty_Welded", "@ItemTypeID"))
        Assert.Equal("<ContractPhase><ContractID>12</ContractID><PhaseID>3</PhaseID></ContractPhase>", args("@ContractPhase"))
        Dim byId = allocation.GetByID(10)
        Assert.Equal("AllocationObject", byId.DataSetName)
        Assert.Equal(2.0, byId.Tables("Allocation").Rows.Cast(Of DataRow).Single()("Qty"))
    End Sub

    ' CON-7 rule: phase 0 leaves PhaseID out of the fragment; a reply without rows throws.
    <Fact>
    Public Sub StockReservation_NoPhaseFragmentAndNoRowFails()
        StandIn.Reset()
        Answers("p_obj_itemreservation_reserve", T("", "ItemReservationID"))
        Dim allocation As New ContractManagement.Allocation("tester", StandIn.Url)
        ' The reply has the column but no rows, so reading the new id fails. The parameters have
        ' already been sent by then and can still be checked.
        Assert.ThrowsAny(Of Exception)(Function() allocation.Insert(2, 5, 4, 1, 12, 0, 7))
        Assert.Equal("<ContractPhase><ContractID>12</ContractID></ContractPhase>", Sent("p_obj_itemreservation_reserve")("@ContractPhase"))
    End Sub

    ' CON-8
    <Fact>
    Public Sub ContractBatches_GetAndUpdateForContracts()
        ' The loop variable is typed Object, so GetByID and Update bind late and the same calls
        ' work on both classes.
        For Each batch As Object In {New ContractManagement.ContractBatch("tester", StandIn.Url), New ContractManagement.CustomerContractBatch("tester", StandIn.Url)}
            Dim prefix = If(TypeOf batch Is ContractManagement.ContractBatch, "p_obj_contract_batch", "p_obj_customer_contract_batch")
            StandIn.Reset()
            ' The three result sets must become ContractBatch, ContractBatch_Meta and Contracts,
            ' in that order.
            Answers(prefix & "_getbyid", T("", "ContractBatchID", {1}, {2}), T("", "Field", {"x"}), T("", "ContractID", {3}, {4}))
            Dim data As DataSet = batch.GetByID("3,4")
            Assert.Equal("ContractBatchObject", data.DataSetName)
            Assert.Equal({"ContractBatch", "ContractBatch_Meta", "Contracts"}, data.Tables.Cast(Of DataTable).Select(Function(x) x.TableName))
            Assert.Equal("3,4", Sent(prefix & "_getbyid")("@ids"))
            ' Update removes the _Meta table from the caller's DataSet itself. A DataSet that has
            ' been updated no longer holds it.
            batch.Update(data, "3,4")
            Assert.False(data.Tables.Contains("ContractBatch_Meta"))
            Assert.Equal("3,4", Sent(prefix & "_update")("@ids"))
            Assert.Contains("<ContractBatchID>2</ContractBatchID>", Sent(prefix & "_update")("@XML"))
        Next
    End Sub

    ' CON-9
    <Fact>
    Public Sub LotsBundlesPriorities_GetUpdateAndLotDates()
        Dim lot As New ContractManagement.ContractLot("tester", StandIn.Url)
        ' With two aliases and only getbyid and update, Crud never reads names(2).
        Crud(lot, "p_obj_contract_lot", "ContractLot,ContractLot_Meta", "getbyid,update")
        Crud(New ContractManagement.ContractBundle("tester", StandIn.Url), "p_obj_contract_bundle", "ContractBundle,ContractBundle_Meta", "getbyid,update")
        ' For ContractPriority the second getbyid table is "NonPrioritised", not a _Meta table.
        Crud(New ContractManagement.ContractPriority("tester", StandIn.Url), "p_obj_contractpriority", "ContractPriority,NonPrioritised", "getbyid,update")

        StandIn.Reset()
        Answers("p_obj_contract_lot_dates_get", T("", "UserDateID", {1}, {2}), T("", "ProcessID", {3}))
        Dim dates = lot.GetLotDates()
        Assert.Equal({"LotDatesObject", "ContractLotUserDate", "ContractLotUserDateProcess"}, {dates.DataSetName, dates.Tables(0).TableName, dates.Tables(1).TableName})
        lot.UpdateLotDates(dates)
        ' The XML root is the DataSet name, and both tables are included, the second one as well.
        Assert.StartsWith("<LotDatesObject>", Sent("p_obj_contract_lot_dates_update")("@xml"))
        Assert.Contains("<ContractLotUserDateProcess>", Sent("p_obj_contract_lot_dates_update")("@xml"))
    End Sub

    ' CON-10
    <Fact>
    Public Sub Budgets_CrudRevisionsCostCodesAndReports()
        Crud(New ContractManagement.ContractBudgetManualPosting("tester", StandIn.Url), B & "manualposting", "ContractBudgetTransactions,ContractBudgetTransactions_Meta", "insert,update,delete,getbyid,deletebyid")
        Dim budget As New ContractManagement.ContractBudget("tester", StandIn.Url)
        Crud(budget, "p_obj_contractbudget", "ContractBudget,ContractBudget_Meta,ContractBudget", "insert,update,delete,search,getbyid,deletebyid")

        StandIn.Reset()
        Answers(B & "get_revisions", T("", "Revision", {1}, {2}))
        Answers(B & "get_costcodes", T("", "CostCodeID", {4}))
        Answers(B & "get_defaultestimate", T("", "EstimateID", {6}))
        Assert.Equal("ContractBudgetObject", budget.GetRevisions(3).DataSetName)
        Assert.Equal("3", Sent(B & "get_revisions")("@id"))
        ' The third argument is sent as @BudgetTransactionTypeID.
        budget.ChangeRevisions(5, Ds(T("Lines", "Revision", {2})), 1)
        Assert.Equal("1", Sent(B & "change_revisions")("@BudgetTransactionTypeID"))
        Dim codes = Ds(T("Lines", "CostCodeID,Amount", {4, 10.5}, {5, 2.0}))
        ' The same codes DataSet goes to all three calls. AddCostCodes renames its first table, as
        ' the next test shows.
        budget.AddCostCodes(5, 2, codes)
        budget.EditCostCodes(5, codes)
        budget.DeleteCostCodes(5, codes)
        ' 10.5 must serialise with a dot as the decimal separator.
        Assert.Contains("<Amount>10.5</Amount>", Sent(B & "edit_costcodes")("@XML"))
        Dim got = budget.GetCostCodes(5, 2, 4)
        Assert.Equal({"ContractBudgetObject", "ContractBudget"}, {got.DataSetName, got.Tables(0).TableName})
        ' For GetCostCodes(5, 2, 4), @EstimateID is expected as "0" and @BreakdownOverPeriod as
        ' "1".
        Assert.Equal({"5", "0", "1", "4"}, SentValues(B & "get_costcodes", "@contractbudgetid", "@EstimateID", "@BreakdownOverPeriod", "@CostCodeID"))
        Assert.Equal(6, budget.GetDefaultEsimate(5).Tables(0).Rows(0)(0))
        budget.UpdateEstimateTotals(5, 2)
        ' Here the same 2 is sent through unchanged as "2".
        Assert.Equal("2", Sent(B & "update_estimate_totals")("@BreakdownOverPeriod"))

        ' Each key joins the procedure name and the expected result name with "|", and the value
        ' is the report call to run.
        Dim reports As New Dictionary(Of String, Func(Of DataSet)) From {
            {B & "get_overview|BudgetOverview", Function() budget.GetBudgetOverview(5, True)},
            {B & "get_purchase_order_items|BudgetPurchaseOrderListing", Function() budget.GetBudgetPurchaseOrderListing(5, True)},
            {B & "get_sales_order_items|BudgetSalesOrderListing", Function() budget.GetBudgetSalesOrderListing(5, True)},
            {B & "get_inventory_transactions|BudgetInventoryTransactions", Function() budget.GetBudgetInventoryTransactions(5, True)},
            {B & "get_manual_postings|BudgetManualPostings", Function() budget.GetBudgetManualPostings(5, True)},
            {B & "get_employee_timesheets|BudgetEmployeeTimesheets", Function() budget.GetBudgetEmployeeTimesheets(5, True)},
            {B & "get_graph_data|BudgetGraphview", Function() budget.GetBudgetGraphview(5, True)}}
        For Each entry In reports
            Dim parts = entry.Key.Split("|"c)
            ' Each report's answer is loaded just before that report is invoked.
            Answers(parts(0), T("", "Amount", {1.5}, {2.5}))
            Dim result = entry.Value.Invoke()
            ' Both the DataSet and its first table must carry the report name.
            Assert.Equal({parts(1), parts(1)}, {result.DataSetName, result.Tables(0).TableName})
            Assert.Equal(2, result.Tables(0).Rows.Count)
            Assert.Equal("1", Sent(parts(0))("@IncludeRevisions"))
        Next
    End Sub

    ' CON-10 rule: cost-code and revision calls rename the caller's first table for the XML; delete does not.
    <Fact>
    Public Sub Budgets_TablesRenamedForXml()
        StandIn.Reset()
        Dim budget As New ContractManagement.ContractBudget("tester", StandIn.Url)
        Dim revisions = Ds(T("Lines", "Revision", {2}))
        budget.ChangeRevisions(5, revisions, 1)
        ' The rename is made on the caller's own table, so the new name is visible here after the
        ' call.
        Assert.Equal("RevisionChange", revisions.Tables(0).TableName)
        Assert.Contains("<RevisionChange>", Sent(B & "change_revisions")("@XML"))
        Dim codes = Ds(T("Lines", "CostCodeID", {4}))
        budget.DeleteCostCodes(5, codes)
        ' DeleteCostCodes keeps the caller's "Lines" name and reaches a procedure ending in
        ' "_XML".
        Assert.Contains("<Lines>", Sent(B & "delete_costcodes_XML")("@XML"))
        ' The codes table is still named "Lines" after the delete. AddCostCodes renames it to
        ' "CostCodes".
        budget.AddCostCodes(5, 2, codes)
        Assert.Equal("CostCodes", codes.Tables(0).TableName)
        Assert.Contains("<CostCodes>", Sent(B & "add_costcodes")("@XML"))
        Assert.Equal("2", Sent(B & "add_costcodes")("@BreakdownOverPeriod"))
    End Sub

    ' CON-11
    <Fact>
    Public Sub PaintFinishes_CrudImportExportUpdateAll()
        Dim finish As New ContractManagement.PaintFinish("tester", StandIn.Url)
        ' The mixed-case prefix "p_obj_ItemFinish" still matches, because Crud lowercases both
        ' sides.
        Crud(finish, "p_obj_ItemFinish", "PaintFinish,PaintFinish_Meta,PaintFinish", "insert,update,delete,search,getbyid,deletebyid")

        StandIn.Reset()
        Answers("p_obj_ItemFinish_import", T("", "Status", {0}))
        Answers("p_obj_ItemFinish_export", T("", "Xml", {"<PaintFinish><Name>Red</Name></PaintFinish>"}, {"<PaintFinish><Name>Blue</Name></PaintFinish>"}))
        Answers("p_obj_itemfinish_update_all", T("", "Count", {2}))
        Dim file = IO.Path.GetTempFileName()
        ' The file holds two PaintFinish elements inside an Export root.
        IO.File.WriteAllText(file, "<Export><PaintFinish><Name>Red</Name></PaintFinish><PaintFinish><Name>Blue</Name></PaintFinish></Export>")
        Dim imported = 0
        ' The handler keeps the done count of the latest notification. With two elements imported
        ' it ends at 2.
        AddHandler finish.ImportXMLEventNotification, Sub(total, done, duplicates, failed) imported = done
        finish.Import(file)
        IO.File.Delete(file)
        Assert.Equal(2, imported)
        Assert.Equal(2, StandIn.Procedures().Count)
        ' The last @XML holds only the Blue element under an Import root. Together with two
        ' recorded procedures, this fits one import call per element.
        Assert.Equal("<Import><PaintFinish><Name>Blue</Name></PaintFinish></Import>", Sent("p_obj_ItemFinish_import")("@XML"))
        ' The id is passed as the string "4", and the returned text includes the Xml of the second
        ' answer row.
        Dim exported = finish.Export("4")
        Assert.Contains("<Name>Blue</Name>", exported)
        Assert.Equal("4", Sent("p_obj_ItemFinish_export")("@ID"))
        ' The return value is the Count column of the reply, here 2.
        Assert.Equal(2, finish.Update_All(Ds(T("PaintFinish", "PaintFinishID", {1}, {2}))))
        Assert.Contains("<PaintFinishID>2</PaintFinishID>", Sent("p_obj_itemfinish_update_all")("@XML"))
    End Sub
End Class
