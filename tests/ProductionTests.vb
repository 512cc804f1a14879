''' <summary>PROD jobs: the Production business objects run through the database stand-in.</summary>
Public Class ProductionTests
    ''' <summary>A DataSet holding one table.</summary>
    Private Shared Function Data(name As String, columns As String, ParamArray rows()() As Object) As DataSet
        Dim result As New DataSet()
        result.Tables.Add(StandIn.MakeTable(name, columns, rows))
        Return result
    End Function

    ''' <summary>Loads the given tables as the replies of a procedure: p_x, p_x_2, p_x_3 ...</summary>
    Private Shared Sub Answer(procedure As String, ParamArray tables() As DataTable)
        For i = 0 To tables.Length - 1
            If tables(i).DataSet IsNot Nothing Then tables(i).DataSet.Tables.Remove(tables(i))
            tables(i).TableName = procedure & If(i = 0, "", "_" & (i + 1))
        Next
        StandIn.Load(tables)
    End Sub

    ''' <summary>n one-row tables with a column ID, for procedures whose result sets are named by position.</summary>
    Private Shared Function Tables(n As Integer) As DataTable()
        Return Enumerable.Range(1, n).Select(Function(i) T("ID", {i})).ToArray()
    End Function

    ''' <summary>
    ''' The stand-in reads @XML for every *_update/*_delete procedure, so one called without it fails
    ''' there after the call is recorded. Only that failure is let pass.
    ''' </summary>
    Private Shared Sub WithoutXml(action As Action)
        Try
            action()
        Catch ex As Exception When ex.Message.Contains("'@XML'")
        End Try
    End Sub

    ''' <summary>The distinct @SystemObjectName values the custom-field procedures received.</summary>
    Private Shared Function UserFieldObjects() As String()
        Return StandIn.Commands().Where(Function(c) c.SelectSingleNode("Procedure/@Name").Value.StartsWith("p_obj_userfield")).
            Select(Function(c) CType(c.SelectSingleNode("Parameter[@Name='@SystemObjectName']/@Value"), XmlAttribute).Value).Distinct().ToArray()
    End Function

    Private Shared Function T(columns As String, ParamArray rows()() As Object) As DataTable
        Return StandIn.MakeTable("t", columns, rows)
    End Function

    Private Shared Function Pick(sent As Dictionary(Of String, String), ParamArray keys() As String) As String()
        Return keys.Select(Function(k) sent(k)).ToArray()
    End Function

    ''' <summary>
    ''' Asserts the last call of a procedure: per item "@k=value", "@k~part" (value contains part) or
    ''' "!@k" (not sent).
    ''' </summary>
    Private Shared Sub Was(procedure As String, ParamArray checks() As String)
        Dim sent = StandIn.Sent(procedure)
        For Each check In checks
            Dim cut = check.IndexOfAny({"="c, "~"c})
            If check.StartsWith("!") Then
                Assert.False(sent.ContainsKey(check.Substring(1)), check)
            ElseIf check(cut) = "="c Then
                Assert.Equal(check, check.Substring(0, cut + 1) & sent(check.Substring(0, cut)))
            Else
                Assert.Contains(check.Substring(cut + 1), sent(check.Substring(0, cut)))
            End If
        Next
    End Sub

    Private Shared Function Names(data As DataSet) As String()
        Return data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray()
    End Function

    ''' <summary>
    ''' Runs the plain CRUD a class configures against a held table named after its procedures
    ''' (entity), rows 1 "Alpha" and 2 "Beta". ops: I insert, S search, G get by ID, U update,
    ''' D delete by ID, X delete by DataSet, M import, E export.
    ''' </summary>
    Private Shared Sub RoundTrip(target As Base.BaseBusinessObject, entity As String, ops As String, getAlias As String, searchAlias As String)
        StandIn.Reset()
        Dim columns = entity & "ID,Name,Script,FeedbackScript"
        StandIn.Load(StandIn.MakeTable(entity, columns, {1, "Alpha", "s1", "f1"}, {2, "Beta", "s2", "f2"}))
        Dim label = target.GetType().Name & ": "
        If ops.Contains("I") Then Assert.Equal(label & "3", label & target.Insert(Data(entity, columns, {0, "Gamma", "s3", "f3"})))
        If ops.Contains("S") Then
            Dim found = target.Search({10, DBNull.Value, "Gam*"})
            Assert.Equal(label & searchAlias, label & found.Tables(0).TableName)
            Assert.Equal(If(ops.Contains("I"), 1, 0), found.Tables(0).Rows.Count)
        End If
        If ops.Contains("G") Then
            Dim got = target.GetByID(2)
            Assert.Equal(label & getAlias, label & got.Tables(0).TableName)
            Assert.Equal("Beta", got.Tables(0).Rows(0)("Name"))
        End If
        If ops.Contains("U") Then
            target.Update(Data(entity, columns, {2, "Beta2", "s2", "f2"}))
            If ops.Contains("G") Then Assert.Equal("Beta2", target.GetByID(2).Tables(0).Rows(0)("Name"))
        End If
        If ops.Contains("D") Then
            target.Delete(1)
            If ops.Contains("G") Then Assert.Equal(label & "0", label & target.GetByID(1).Tables(0).Rows.Count)
        End If
        If ops.Contains("X") Then
            target.Delete(CObj(Data(entity, columns, {2, "Beta2", "s2", "f2"})))
            If ops.Contains("G") Then Assert.Equal(label & "0", label & target.GetByID(2).Tables(0).Rows.Count)
        End If
        Dim last = StandIn.Procedures().Last()
        Dim prefix = last.Substring(0, last.LastIndexOf("_"c))
        If ops.Contains("M") Then
            Answer(prefix & "_import", StandIn.MakeTable("x", "Status,Message", {0, ""}))
            Dim file = IO.Path.GetTempFileName()
            IO.File.WriteAllText(file, "<Export><" & getAlias & "><Name>A</Name></" & getAlias & "><" & getAlias & "><Name>B</Name></" & getAlias & "></Export>")
            Dim import = StandIn.Procedures().Count
            target.Import(file, 1)
            IO.File.Delete(file)
            Assert.Equal(label & "2", label & (StandIn.Procedures().Count - import))
            Assert.Equal("<Import><" & getAlias & "><Name>B</Name></" & getAlias & "></Import>", StandIn.Sent(StandIn.Procedures().Last())("@XML"))
        End If
        If ops.Contains("E") Then
            Dim procedure = prefix & "_export"
            Answer(procedure, StandIn.MakeTable("x", "Xml", {"<a><b>1</b></a>"}))
            Assert.Contains("<b>1</b>", target.Export("7"))
            Assert.Equal(label & "7", label & StandIn.Sent(procedure)("@ID"))
        End If
    End Sub

    <Fact>
    Public Sub Prod01_Employees_CrudImportExport()
        RoundTrip(New Production.Employee("tester", StandIn.Url), "employee", "ISGUDXME", "Employee", "Employee")
        Assert.Equal({"p_obj_employee_insert", "p_obj_employee_search", "p_obj_employee_getbyid", "p_obj_employee_update"},
                     StandIn.Procedures().Take(4))
    End Sub
    <Fact>
    Public Sub Prod02_Timesheets_WeekRatesSearchGetUpdate()
        Dim sheets As New Production.EmployeeTimesheet("tester", StandIn.Url)
        RoundTrip(sheets, "productionemployeetimesheet", "SGU", "EmployeeTimesheet", "EmployeeTimesheet")
        Answer("p_obj_production_employee_timesheet_getbyid", T("Day,Hours", {"Mon", 8.0}, {"Tue", 7.5}), T("Total", {15.5}))
        Dim week = sheets.GetEmployeeTimeSheet(4, New Date(2026, 12, 14))
        Assert.Equal({"WeeklyTimesheet", "TotalTime"}, Names(week))
        Assert.Equal(15.5, week.Tables("TotalTime").Rows(0)("Total"))
        Was("p_obj_production_employee_timesheet_getbyid", "@StartDate=2026-12-14T00:00:00")
        sheets.UpdateEmployeeTimeSheet(week, 4, New Date(2026, 12, 14))
        Dim sent = StandIn.Sent("p_obj_production_employee_timesheet_update")
        Assert.Equal("4", sent("@EmployeeID"))
        Assert.Contains("<Hours>7.5</Hours>", sent("@XML"))
        Answer("p_obj_lookup_get_extended", T("LookupID,Rate", {1, 20.0}, {2, 30.0}))
        Assert.Equal(2, sheets.GetEmployeeHourlyRates(4).Tables(0).Rows.Count)
        Was("p_obj_lookup_get_extended", "@lookup_name=EMPLOYEEHOURLYRATE")
        Was("p_obj_lookup_get_extended", "@p1=4")
    End Sub

    <Fact>
    Public Sub Prod03_Lotting_GetLotReleaseAndUndo()
        Dim lotting As New Production.Lotting("tester", StandIn.Url)
        RoundTrip(lotting, "productionlotting", "SG", "ProductionLotting", "ProductionLotting")
        Answer("p_obj_production_lotting_get_unlotted_marks", T("MarkID", {1}, {2}))
        Answer("p_obj_production_lotting_get_lotted_marks", T("MarkID", {3}))
        Answer("p_obj_production_lotting_get_released_marks", T("MarkID", {4}))
        Dim unlotted = lotting.GetUnlottedMarks(9, True)
        Assert.Equal("ContractListing", unlotted.DataSetName)
        Assert.Equal(2, unlotted.Tables(0).Rows.Count)
        Was("p_obj_production_lotting_get_unlotted_marks", "@DisplayInstances=1")
        Assert.Equal(3, lotting.GetLottedMarks(9, 2).Tables(0).Rows(0)("MarkID"))
        Was("p_obj_production_lotting_get_lotted_marks", "@StatusID=2")
        Assert.Equal(4, lotting.GetReleasedMarks(9).Tables(0).Rows(0)("MarkID"))
        Dim mark = New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
        lotting.LotMarks(11, 12, 2.5, 13, 14, mark, True)
        Dim sent = StandIn.Sent("p_obj_production_lotting_lot_marks")
        Assert.Equal({"11", "12", "2.5", "13", "14", mark.ToString(), "1"},
                     {sent("@id"), sent("@ContractMarkPhaseID"), sent("@QuantityToLot"), sent("@lotid"), sent("@PhaseID"), sent("@MarkGUID"), sent("@AutoRelease")})
        lotting.LotMarks(11, 12, 1, 13, 14, Guid.Empty)
        sent = StandIn.Sent("p_obj_production_lotting_lot_marks")
        Assert.False(sent.ContainsKey("@MarkGUID") OrElse sent.ContainsKey("@AutoRelease"))
        lotting.UnLotMarks("T1")
        lotting.ReleaseMarks("T2")
        lotting.ReleaseAllMarks(9)
        lotting.UnReleaseMarks("T3")
        Assert.Equal({"p_obj_production_lotting_unlot_marks", "p_obj_production_lotting_release_marks", "p_obj_production_lotting_release_all_marks", "p_obj_production_lotting_unrelease_marks"},
                     StandIn.Procedures().Skip(StandIn.Procedures().Count - 4))
        Was("p_obj_production_lotting_unrelease_marks", "@TransactionID=T3")
        Was("p_obj_production_lotting_release_all_marks", "@id=9")
    End Sub

    <Fact>
    Public Sub Prod04_Assembly_CrudMarksLinesAndUserFields()
        Dim assembly As New Production.ProductionAssembly("tester", StandIn.Url)
        RoundTrip(assembly, "productionassembly", "ISGUDX", "ItemInventoryProduction", "ItemInventoryTransfer")
        Answer("p_obj_production_assembly_get_marks", T("MarkID", {1}, {2}))
        Answer("p_obj_production_assembly_get_locations", T("ItemLocationID", {5}))
        Answer("p_obj_production_assembly_get_lines", T("TransactionLineID", {7}))
        Answer("p_obj_production_assembly_completed_contract_inventory", T("ItemInventoryID", {8}))
        Assert.Equal(2, assembly.GetMarks(3, pintLotID:=6).Tables(0).Rows.Count)
        Was("p_obj_production_assembly_get_marks", "@id=3", "@LocationID=-1", "@phaseid=-1", "@lotid=6")
        Assert.Equal(5, assembly.GetLocations(3).Tables(0).Rows(0)("ItemLocationID"))
        Assert.Equal(7, assembly.GetAssemblyLines(20).Tables(0).Rows(0)("TransactionLineID"))
        Assert.Equal(8, assembly.GetCompletedContractListingInventory(30).Tables(0).Rows(0)("ItemInventoryID"))
        Was("p_obj_production_assembly_completed_contract_inventory", "@DisplayInstances=0")
        assembly.AddMarkToAssemble(20, 1, 2, 5, 6, "Y1", DBNull.Value, 3, 4, 9)
        Dim sent = StandIn.Sent("p_obj_production_assembly_mark_add")
        Assert.Equal({"20", "1", "2", "5", "6", "Y1", "3", "4", "9"},
                     Pick(sent, "@id", "@markid", "@Quantity", "@Sourcelocationid", "@ItemLocationID", "@YardReference", "@ItemClassificationID", "@ContractMarkPhaseLotID", "@CostCodeID"))
        Assert.False(sent.ContainsKey("@TrackingNumber"))
        WithoutXml(Sub() assembly.DeleteMarkToAssemble(7, 70))
        Was("p_obj_production_assembly_mark_delete", "@ItemInventoryTrackingGuidID=70")
        Answer("p_obj_userfield_get", T("String1Label"))
        Answer("p_obj_userfield_data_get", T("String1"))
        Dim fields = assembly.GetUserFields()
        Assert.Equal(40, fields.Tables(0).Rows.Count)
        assembly.UpdateUserFields(fields)
        assembly.UpdateUserFieldData(5, assembly.GetUserFieldData(5))
        Assert.Equal({"InventoryTransfer"}, UserFieldObjects())
        Was("p_obj_userfield_get", "@SystemObjectName=InventoryTransfer")
        Assert.Equal("ItemInventoryProduction", assembly.GetByID(3).Tables(0).TableName)
    End Sub

    <Fact>
    Public Sub Prod05_Cutting_CrudInventoryPlansLinesAndUserFields()
        Dim cutting As New Production.ProductionCutting("tester", StandIn.Url)
        RoundTrip(cutting, "productioncutting", "ISUDX", "", "ItemInventoryTransfer")
        Answer("p_obj_Production_Cutting_getbyid", T("ID", {1}), T("F", {1}),
               T("TransactionLineID", {10}, {11}), T("F", {1}), T("TransactionLineID", {12}),
               T("F", {1}), T("WeldedBarTransActionLineID,Length", {10, 500.0}, {10, 700.0}))
        Dim got = cutting.GetByID(1)
        Assert.Equal(2, got.Tables("ItemInventoryOut").Rows(0).GetChildRows("WeldedBar").Length)
        Answer("p_obj_production_cutting_inventory_search", T("ItemInventoryID", {1}, {2}))
        Dim found = cutting.SearchInventory(0, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Free, 1)
        Assert.Equal("WorkShopInventory", found.DataSetName)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_production_cutting_inventory_search")
        Was("p_obj_production_cutting_inventory_search", "@rows=1000", "@id=5", "@p1=7", "@p2=Y", "@p3=6", "@p4=UB", "@p5=8", "@p6=9", "@p7=2")
        Assert.False(sent.ContainsKey("@p8"))
        cutting.SearchInventory(50, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Both, 1, 3)
        Assert.Equal({"50", "3"}, {StandIn.Sent("p_obj_production_cutting_inventory_search")("@rows"), StandIn.Sent("p_obj_production_cutting_inventory_search")("@p8")})
        Answer("p_obj_ItemReservation_Getcuts", T("Cut", {1}, {2}))
        Assert.Equal(2, cutting.GetItemCuts(4, 5).Tables(0).Rows.Count)
        Assert.Equal("WorkShopInventory", cutting.GetComponentMarks(5, 4, 8, 9).DataSetName)
        Was("p_obj_production_cutting_getmarksforcut", "@ItemID=5", "@ContractID=8", "@PhaseID=9")
        cutting.GetBatchCutPlans(8, 9, 10, 11)
        Was("p_obj_production_cutting_getbatchcutplan", "!@FacilityID")
        cutting.GetBatchCutPlans(8, 9, 10, 11, 2)
        Was("p_obj_production_cutting_getbatchcutplan", "@FacilityID=2")
        cutting.GetNotForProcurementPlans(8, 9, 11)
        Was("p_obj_production_cutting_getnotforprocurementplan", "@LotID=11")
        cutting.GetCompletedContractListingInventory(30, True)
        Was("p_obj_production_cutting_completed_contract_inventory", "@DisplayInstances=1")
        cutting.GetCuttingPlanInventory(20, Data("Allocation", "CuttingPlanID", {3}))
        Was("p_obj_production_cutting_cuttingplan_add", "@XML~<CuttingPlanID>3</CuttingPlanID>")
        WithoutXml(Sub() cutting.Deleteline(21))
        cutting.AddCutline(22, 1)
        cutting.AddMarkline(23, 24, 1.5)
        cutting.AddInventoryline(20, 25, 2, 26)
        Was("p_obj_production_cutting_line_delete", "@id=21")
        Was("p_obj_production_cutting_line_add", "@LineType=1")
        Was("p_obj_production_cutting_markitem_add", "@ContractMarkPhaseLotItemID=24")
        Was("p_obj_production_cutting_inventory_add", "@id=25", "@TransactionID=20", "@ItemInventoryTrackingGuidID=26")
        Answer("p_obj_userfield_get", T("String1Label"))
        Answer("p_obj_userfield_data_get", T("String1"))
        Dim fields = cutting.GetUserFields()
        Assert.Equal(40, fields.Tables(0).Rows.Count)
        cutting.UpdateUserFields(fields)
        cutting.UpdateUserFieldData(5, cutting.GetUserFieldData(5))
        Assert.Equal({"InventoryTransfer"}, UserFieldObjects())
        Was("p_obj_userfield_get", "@SystemObjectName=InventoryTransfer")
    End Sub
    ''' <summary>Console rows as GetProcesses names them: the second has no quantity ID and no cutting plan.</summary>
    Private Shared Function ConsoleRows(table As String) As DataSet
        Return Data(table, "ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,CuttingPlanID,TransactionID,ContractBundleID,QuantityAtProcess,WIPBatch,LinkID,Extra",
                    {1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 2, "W1", 60, "x"},
                    {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 3, "W2", DBNull.Value, "y"})
    End Function

    Private Shared Function Employees() As DataSet
        Return Data("Employee", "LookupID,Name", {1, "Ann"}, {2, "Bob"})
    End Function

    ''' <summary>What a move procedure answers: one allocation and three item instances (the third at WIP status 2).</summary>
    Private Shared Sub AnswerMoveData(procedure As String)
        Answer(procedure, T("NestingResultAllocationID,OffcutLength,OffcutWidth,OffcutArea,OffcutDXF", {100, 1200.0, 50.0, 6.0, "d.dxf"}),
               T("NestingResultAllocationID,ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,CuttingPlanID,TransactionID,ContractBundleID,QuantityAtProcess,WIPStatus,Complete",
                                 {100, 1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 2, 1, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 3, 1, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 3, 2, True}))
    End Sub

    Private Shared Function Count(text As String, part As String) As Integer
        Return System.Text.RegularExpressions.Regex.Matches(text, System.Text.RegularExpressions.Regex.Escape(part)).Count
    End Function

    <Fact>
    Public Sub Prod06_Console_GetActOnMoveAndExchangeBars()
        Dim console As New Production.ProductionConsole("tester", StandIn.Url)
        StandIn.Reset()
        Answer("p_obj_production_console_getprocesses", ConsoleRows("t").Tables(0), T("Total", {5}))
        Dim processes = console.GetProcesses(1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, True, True, Employees(), 2, 12)
        Assert.Equal({"ProductionConsoleProcess", "Totals"}, Names(processes))
        Dim sent = StandIn.Sent("p_obj_production_console_getprocesses")
        Was("p_obj_production_console_getprocesses", "@ProcessView=1", "@WorkOrderTypeID=2", "@ProductionWorkStationID=11", "@LocationFacilityID=12", "@ReturnTotals=1")
        Assert.Contains("<LookupID>2</LookupID>", sent("@Employees"))
        Assert.DoesNotContain("<LookupID>1</LookupID>", sent("@Employees"))

        console.StartProcesses(processes, Employees(), 1, False, 2, New DateTime(2026, 12, 15, 9, 0, 0))
        sent = StandIn.Sent("p_obj_production_console_action_processes")
        Assert.Equal({"1", "2026-12-15T09:00:00"}, {sent("@ModificationType"), sent("@ActionTimeStamp")})
        Assert.Contains("<Name>Ann</Name>", sent("@Employees"))
        console.CancelProcesses(processes, Employees(), 0)
        sent = StandIn.Sent("p_obj_production_console_action_processes")
        Assert.Equal("2", sent("@ModificationType"))
        Assert.DoesNotContain("LookupID", sent("@Employees"))
        Assert.Contains("<Extra>x</Extra>", sent("@xml"))

        Assert.Equal("BatchTotals", console.GetBatchTotals(processes, Employees(), 0, 3).Tables(0).TableName)
        Answer("p_obj_production_console_get_inventory_items", T("ItemInventoryID", {1}))
        Dim plans = Data("Plan", "cuttingPlanID,Bar", {60, 1}, {60, 2}, {61, 3})
        Assert.Equal("ProductionConsoleExchangeBarSelect", console.GetItemInventoryList(plans).Tables(0).TableName)
        sent = StandIn.Sent("p_obj_production_console_get_inventory_items")
        Assert.Equal({1, 1, 0}, {Count(sent("@xml"), ">60<"), Count(sent("@xml"), ">61<"), Count(sent("@xml"), "Bar")})

        console.MoveProcesses(processes, ContractID:=3, MovedOn:="Bay 2")
        sent = StandIn.Sent("p_obj_production_console_move_processes")
        Was("p_obj_production_console_move_processes", "@ContractID=3", "@MoveToQuantity=-1", "@EmployeeID=0", "@MovedOn=Bay 2")
        Assert.False(sent.ContainsKey("@LocationFacilityID"))
        Assert.DoesNotContain("<Extra>", sent("@xml"))
        Assert.True(processes.Tables(0).Columns.Contains("Extra"))

        console.StopProcesses(processes, 2, 3, 4, 5, 6, 7, 8, 9, 10, True, 1, "", False, Employees(), 2)
        sent = StandIn.Sent("p_obj_production_console_action_processes")
        Assert.Equal("3", sent("@ModificationType"))
        Assert.False(sent.ContainsKey("@MovedOn"))
        Assert.DoesNotContain("Bob", sent("@Employees"))
        Assert.Contains("<LookupID>2</LookupID>", sent("@Employees"))
        Assert.False(processes.Tables(0).Columns.Contains("Extra"))

        AnswerMoveData("p_obj_production_console_getprocesses_tomove")
        Dim moves = console.GetProcessesToMoveWithOffcuts(ConsoleRows("ProductionConsoleProcess"), Employees(), 0, True)
        Was("p_obj_production_console_getprocesses_tomove", "@xml~<ProductionMoveProcess>")
        Dim listing = moves.Tables("NestingResultItemListing")
        Assert.Equal({"W1", "W2", "W2"}, listing.Rows.Cast(Of DataRow).Select(Function(r) r("WIPBatch").ToString()))
        Assert.Equal({True, True, False}, listing.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Complete"))))
        Assert.Equal(3, moves.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource").Length)

        console.StopProcessesWithOffcuts(moves, 2, 3, 4, 5, 6, 7, 8, 9, 10, "Bay 3", Employees(), 0, 4)
        sent = StandIn.Sent("p_obj_production_console_action_processes")
        Was("p_obj_production_console_action_processes", "@ModificationType=3", "@DisplayInstances=1", "@LocationFacilityID=4", "@MovedOn=Bay 3")
        Assert.Equal(3, Count(sent("@xml"), "<OffcutLength>1200</OffcutLength>"))
        Assert.Contains("<Complete>false</Complete>", sent("@xml"))
        Assert.DoesNotContain("NestingResultAllocation>", sent("@xml"))
        console.MoveProcessesWithOffcuts(moves, pintEmployeeID:=5)
        sent = StandIn.Sent("p_obj_production_console_move_processes")
        Assert.Equal(2, Count(sent("@xml"), "<ProductionConsoleProcess>"))
        Assert.Equal("5", sent("@EmployeeID"))
        Assert.Equal(3, moves.Tables("NestingResultItemListing").Rows.Count)

        Answer("p_obj_production_console_getbars_tocut",
               T("NestingResultAllocationID,ItemInventoryTrackingGuidID,ActualItemInventoryTrackingGuidID,ActualCastReference,SwapBarLocations,Length", {100, 5, 6, "C1", True, 6000.0}),
               T("ItemInventoryTrackingGuidID", {8}))
        Dim bars = console.GetBarsToBeCut(ConsoleRows("ProductionConsoleProcess"))
        Assert.Equal({"BarsToCut", "AlternateBars"}, Names(bars))
        Was("p_obj_production_console_getbars_tocut", "@XML~<ProductionMoveProcess>")
        console.UpdateBarsToCut(bars)
        sent = StandIn.Sent("p_obj_production_console_updatebars_tocut")
        Assert.Equal({1, 1, 0, 0}, {Count(sent("@XML"), "<ActualCastReference>C1<"), Count(sent("@XML"), "<ActualItemInventoryTrackingGuidID>6<"), Count(sent("@XML"), "Length"), Count(sent("@XML"), ">8<")})
        console.ExchangeBarsToCut(bars)
        Dim exchanged = StandIn.Sent("p_obj_production_console_exchangebars_tocut")("@XML")
        Assert.Contains("<SwapBarLocations>true</SwapBarLocations>", exchanged)
        Assert.DoesNotContain("Length", exchanged)
        Answer("p_obj_production_console_offcuts_tocut", T("ItemInventoryID", {9}))
        Assert.Equal("Inventory", console.GetOffcuts(bars).Tables(0).TableName)
        Assert.DoesNotContain("Tracking", StandIn.Sent("p_obj_production_console_offcuts_tocut")("@XML"))
        Assert.True(bars.Tables.Contains("AlternateBars"))
    End Sub

    <Fact>
    Public Sub Prod07_Control_ProcessesMovesCamAndTaskInstances()
        Dim control As New Production.ProductionControl("tester", StandIn.Url)
        RoundTrip(control, "productioncontrol", "G", "ProductionControl", "")
        StandIn.Load(StandIn.MakeTable("productioncontrolmovehistory", "productioncontrolmovehistoryID,Name", {1, "Moved"}, {2, "Back"}))
        Assert.Equal(1, control.SearchProductionProcessMoveHistory({10, DBNull.Value, "Ba*"}).Tables(0).Rows.Count)
        Assert.Equal("p_obj_production_control_move_history_search", StandIn.Procedures().Last())

        Answer("p_obj_production_control_getprocesses", Tables(3))
        Assert.Equal({"ProductionControlProcess", "ProductionControlStages", "ProcessTotals"}, Names(control.GetProcesses(2, ContractID:=5, DiplayClosedWorkOrders:=True)))
        Dim sent = StandIn.Sent("p_obj_production_control_getprocesses")
        Was("p_obj_production_control_getprocesses", "@FilterBy=2", "@ContractID=5", "@LotID=-1", "@Status=1")
        Answer("p_obj_production_control_getprocesses1", Tables(3))
        Assert.Equal("ProcessTotals", control.GetProcesses1(ContractBatchID:=4, DisplayInstances:=True).Tables(2).TableName)
        sent = StandIn.Sent("p_obj_production_control_getprocesses1")
        Was("p_obj_production_control_getprocesses1", "@ContractBatchID=4", "@DisplayInstances=1", "@MaximumRows=1000", "@LocationFacility=-1")

        Dim selection = Data("ProductionControlProcess", "ProductionWorkOrderProcessID", {10}, {11})
        Answer("p_obj_production_control_getprocesses_tomove", Tables(6))
        Assert.Equal({"ProductionControlProcess", "ItemLocation", "ItemInventoryTransaction", "ProductionWorkStation", "ProductionWorkOrderProcesses", "ProductionProcessSequence"},
                     Names(control.GetProcessesToMove(selection, False)))
        Was("p_obj_production_control_getprocesses_tomove", "@MoveForwards=0")
        Answer("p_obj_production_control_processes_move", Tables(2))
        Assert.Equal(2, control.ProcessesMove(selection).Tables.Count)
        Was("p_obj_production_control_processes_move", "!@MovedOn")
        Answer("p_obj_production_control_processes_move", Tables(3))
        Assert.Equal({"Transaction", "ShippingDocuments", "RecieveFromWorkOrder"}, Names(control.ProcessesMove(selection, blnComplete:=True, EmployeeID:=7, MovedOn:="Bay 1")))
        sent = StandIn.Sent("p_obj_production_control_processes_move")
        Was("p_obj_production_control_processes_move", "@MoveForwards=1", "@Complete=1", "@EmployeeID=7", "@MovedOn=Bay 1", "@DeleteHistory=0", "@CompleteDocuments=1")
        Answer("p_obj_production_control_processes_move_get_processes", Tables(1))
        Assert.Equal("Table", control.GetProcessesToMoveProcesses(10, False).Tables(0).TableName)
        Was("p_obj_production_control_processes_move_get_processes", "@MoveForwards=0")

        Answer("p_obj_production_control_processes_send_cam_details", T("OutputID,Name", {1, "Saw"}, {2, "Drill"}),
               T("OutputID,Name", {1, "Saw 2"}, {1, "Saw 3"}), T("Setting", {"x"}))
        Dim cam = control.ProductionControlProcessSendCAMDetails(selection)
        Assert.Equal({"Workstations", "AlternateWorkstations", "FenicePlusSettings"}, Names(cam))
        Assert.Equal(2, cam.Tables("Workstations").Rows.Find(1).GetChildRows("AlternateWorkstations").Length)
        Assert.Equal({1, 2}, {CInt(cam.Tables(0).Rows(0)("TableType")), CInt(cam.Tables(1).Rows(0)("TableType"))})
        Assert.True(StandIn.Sent("p_obj_production_control_processes_send_cam_details").ContainsKey("@ClientPath"))
        control.ClearSessionCAM("S-1")
        Was("p_obj_production_control_processes_cleare_session_cam", "@SessionGUID=S-1")
        Answer("p_obj_production_control_processes_get_nested_bar_data", Tables(2))
        Assert.Equal({"InventoryItem", "MarkItem"}, Names(control.ProductionControlGetDSTVPlusData(selection)))
        Answer("p_obj_ContractItemCAM_getXML", Tables(1))
        Assert.Single(control.GetCAMXML(selection).Tables)
        Answer("p_obj_production_control_getdxf", Tables(1))
        Assert.Single(control.GetDXF(selection).Tables)
        Was("p_obj_production_control_getdxf", "@XML~<ProductionWorkOrderProcessID>11<")
        Answer("p_obj_production_get_workloaded_data", Tables(3))
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(control.GetProductionWorkLoadedData(ContractBatchID:=3)))
        Was("p_obj_production_get_workloaded_data", "@ContractBatchID=3")
        control.ProductionControlBatchUpdate(selection, 5, 6, 2)
        sent = StandIn.Sent("p_obj_production_control_batch_update")
        Was("p_obj_production_control_batch_update", "@ProductionProcessID=5", "@AfterProductionProcessID=6", "@BatchOption=2")

        Dim offcutInput = ConsoleRows("ProductionControlProcess")
        offcutInput.Tables(0).Columns.Remove("CuttingPlanID")
        offcutInput.Tables(0).Columns("ProductionWorkstationID").ColumnName = "ProductionWorkStationID"
        AnswerMoveData("p_obj_production_control_getprocesses_tomove_with_offcuts")
        Dim moves = control.GetProcessesToMoveWithOffcuts(offcutInput)
        sent = StandIn.Sent("p_obj_production_control_getprocesses_tomove_with_offcuts")
        Assert.Equal({1, 2, 0, 0, 2}, {Count(sent("@xml"), "<CuttingPlanID>60</CuttingPlanID>"), Count(sent("@xml"), "<ProductionMoveProcess>"), Count(sent("@xml"), "LinkID"), Count(sent("@xml"), "WIPBatch"), Count(sent("@xml"), "<ProductionWorkstationID>30<")})
        Assert.True(offcutInput.Tables(0).Columns.Contains("LinkID"))
        Assert.Equal(3, moves.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource").Length)
        moves.Tables("NestingResultItemListing").Rows(2)("Complete") = False
        moves.AcceptChanges()
        control.MoveProcessesWithOffcuts(moves, ContractID:=5, pintEmployeeID:=7)
        sent = StandIn.Sent("p_obj_production_control_move_processes_with_offcuts")
        Assert.Equal({2, 2, 0}, {Count(sent("@xml"), "<ProductionControlProcess>"), Count(sent("@xml"), "<OffcutDXF>d.dxf</OffcutDXF>"), Count(sent("@xml"), "Complete")})
        Assert.Equal({"5", "7"}, {sent("@ContractID"), sent("@EmployeeID")})

        Dim instances = Tables(23)
        instances(0) = T("ProductionRequiredTaskInstanceID,Complete", {1, True}, {2, False})
        Answer("p_obj_production_control_get_tracked_taskinstances", instances)
        Dim tracked = control.GetTrackedRequiredTaskInstances(selection, 2)
        Assert.Equal({"ProductionWorkOrderProcessQuantityRequiredTaskInstance", "Employee"}, {tracked.Tables(0).TableName, tracked.Tables(22).TableName})
        Was("p_obj_production_control_get_tracked_taskinstances", "@LaunchMode=2")
        Assert.True(control.CheckForOutstandingTaskInstances(selection, 2))
        Was("p_obj_production_control_get_tracked_taskinstances", "@InstancesOnly=1")
        control.UpdateTrackedRequiredTaskInstances(tracked)
        Was("p_obj_production_control_update_tracked_taskinstances", "@XML~<Complete>false</Complete>")
    End Sub

    <Fact>
    Public Sub Prod08_Containers_CrudAddAndRemoveContents()
        Dim containers As New Production.ProductionContainer("tester", StandIn.Url)
        RoundTrip(containers, "productioncontainer", "ISUDX", "", "ProductionContainer")
        Answer("p_obj_productioncontainer_getbyid", T("ProductionContainerID", {1}), T("F", {1}),
               T("ProductionContainerItemID", {10}, {11}), T("F", {1}),
               T("ProductionContainerItemID,ProductionProposedMovementItemID", {10, 20}, {10, 21}),
               T("ProductionProposedMovementItemID,Qty", {20, 1}, {20, 2}, {99, 3}))
        Dim got = containers.GetByID(1)
        Assert.Equal({"ProductionContainer", "ProductionContainer_Meta", "ProductionContainerItem", "ProductionContainerItem_Meta", "MovementPackageItem", "ProductionPackageItem"}, Names(got))
        Dim movementItems = got.Tables("ProductionContainerItem").Rows(0).GetChildRows("MovementPackage")
        Assert.Equal(2, movementItems.Length)
        Assert.Equal(2, movementItems(0).GetChildRows("ProductionPackage").Length)

        Dim orders = Data("WorkOrder", "ProductionWorkOrderID", {1}, {2})
        Answer("p_obj_productioncontainer_getprocesses_toadd", Tables(4))
        containers.DisplayInstance = True
        Assert.Equal({"ProductionContainerItem", "ProductionContainers", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnContainers"}, Names(containers.GetProcessesToAdd(orders)))
        Was("p_obj_productioncontainer_getprocesses_toadd", "@DisplayInstances=1")
        Answer("p_obj_productioncontainer_getpackages_toadd", Tables(3))
        Assert.Equal({"ProductionContainerPackage", "ProductionContainers", "InvalidPackageContainers"}, Names(containers.GetPackagesToAdd(orders)))
        Answer("p_obj_productioncontainer_getmovements_toadd", Tables(3))
        Assert.Equal({"ProductionContainerMovement", "ProductionContainers", "InvalidMovementContainers"}, Names(containers.GetMovementsToAdd(orders)))
        Answer("p_obj_productioncontainer_items_get", Tables(1))
        Assert.Equal("ProductionContainerItem", containers.GetContainerItems(orders, False).Tables(0).TableName)
        Was("p_obj_productioncontainer_items_get", "@DisplayInstances=0")
        containers.AddContainerItems(orders)
        containers.AddContainerPackages(orders)
        containers.AddContainerMovements(orders)
        containers.DeleteContainerItems(orders)
        Assert.Equal({"p_obj_productioncontainer_items_add", "p_obj_productioncontainer_packages_add", "p_obj_productioncontainer_movements_add", "p_obj_productioncontainer_delete_items"},
                     StandIn.Procedures().Skip(StandIn.Procedures().Count - 4))
        Assert.Equal(2, Count(StandIn.Sent("p_obj_productioncontainer_delete_items")("@xml"), "<ProductionWorkOrderID>"))
    End Sub

    <Fact>
    Public Sub Prod09_Packages_CrudAddAndRemoveItems()
        Dim packages As New Production.ProductionPackage("tester", StandIn.Url)
        RoundTrip(packages, "productionpackage", "ISGUDX", "ProductionPackage", "ProductionPackage")
        Dim orders = Data("WorkOrder", "ProductionWorkOrderID", {1}, {2})
        Answer("p_obj_productionpackage_getprocesses_toadd", Tables(4))
        Assert.Equal({"ProductionPackageItem", "ProductionPackages", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnPackages"}, Names(packages.GetProcessesToAdd(orders)))
        Was("p_obj_productionpackage_getprocesses_toadd", "!@DisplayInstances")
        Answer("p_obj_productionpackage_items_get", Tables(1))
        Assert.Equal("ProductionPackageItem", packages.GetPackageItems(orders, True).Tables(0).TableName)
        Was("p_obj_productionpackage_items_get", "@DisplayInstances=1")
        packages.AddPackageItems(orders)
        Was("p_obj_productionpackage_items_add", "@xml~<ProductionWorkOrderID>2<")
        packages.DeletePackageItems(orders, True)
        Was("p_obj_productionpackage_delete_items", "@Remove=1")
    End Sub

    <Fact>
    Public Sub Prod10_ProposedMovements_CrudItemsPackagesAndReports()
        Dim movements As New Production.ProductionProposedMovement("tester", StandIn.Url)
        RoundTrip(movements, "productionproposedmovement", "ISUDX", "", "ProductionProposedMovement")
        Answer("p_obj_production_proposed_movement_getbyid", T("ProductionProposedMovementID", {1}), T("F", {1}),
               T("ProductionProposedMovementItemID", {20}, {21}), T("F", {1}),
               T("ProductionProposedMovementItemID,Qty", {21, 1}, {21, 2}))
        Dim got = movements.GetByID(1)
        Assert.Equal("ProductionPackageItem", got.Tables(4).TableName)
        Assert.Equal(2, got.Tables("ProductionProposedMovementItem").Rows(1).GetChildRows("ProductionPackage").Length)

        Dim items = Data("Item", "ProductionProposedMovementItemID", {20}, {21})
        Answer("p_obj_production_proposed_movement_items_get", Tables(1))
        Assert.Equal("ProductionProposedMovementItem", movements.GetMovementItems(items, True).Tables(0).TableName)
        Answer("p_obj_production_proposed_movement_getprocesses_toadd", Tables(4))
        Assert.Equal({"ProductionProposedMovementItem", "ProductionProposedMovementDocuments", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnDocuments"}, Names(movements.GetProcessesToAdd(items)))
        Answer("p_obj_production_proposed_movement_getpackages_toadd", Tables(3))
        Assert.Equal({"ProductionProposedMovementPackage", "ProductionProposedMovementDocuments", "InvalidPackageDocuments"}, Names(movements.GetPackagesToAdd(items)))
        movements.AddMovementItems(items)
        movements.AddMovementPackages(items)
        movements.BatchUpdate(items)
        movements.DeleteMovementItems(items)
        Was("p_obj_production_proposed_movement_delete_items", "!@Remove")
        movements.DeleteMovementItems(items, False)
        Was("p_obj_production_proposed_movement_delete_items", "@Remove=0")
        Assert.Equal({"p_obj_production_proposed_movement_items_add", "p_obj_production_proposed_movement_packages_add", "p_obj_Production_Proposed_Movement_BatchUpdate"},
                     StandIn.Procedures().Skip(StandIn.Procedures().Count - 5).Take(3))
        Answer("p_obj_production_proposed_movement_get_reports_by_id", Tables(1))
        Answer("p_obj_production_proposed_movement_get_reports_by_pwocid", Tables(1))
        Assert.Equal("ProposedMovementReport", movements.GetReportsByID(1).Tables(0).TableName)
        Assert.Equal("ProposedMovementReport", movements.GetReportsByProductionWorkOrderContractID(5).Tables(0).TableName)
        Was("p_obj_production_proposed_movement_get_reports_by_pwocid", "@ProductionWorkOrderContractID=5")
    End Sub

    <Fact>
    Public Sub Prod11_IssueToWorkOrders_MarksItemsTemplatesAndRules()
        Dim issue As New Production.ProductionContractWorkOrder("tester", StandIn.Url)
        RoundTrip(issue, "productioncontractworkorder", "SG", "ProductionContractWorkOrder", "ProductionContractWorkOrder")
        StandIn.Reset()
        Answer("p_obj_production_contract_work_order_get_mark_items", Tables(3))
        Dim filters As New List(Of Object) From {1, Nothing, 3, Nothing, "", 6, "PL10", "", 9, 10}
        Assert.Equal({"UnIssuedMarkItems", "IssuedMarkItems", "MarkItemCount"}, Names(issue.GetMarkItems(5, True, filters)))
        Dim sent = StandIn.Sent("p_obj_production_contract_work_order_get_mark_items")
        Assert.Equal({"@username", "@id", "@DisplayInstances", "@PhaseID", "@ItemTypeID", "@ItemID", "@Item", "@ContractBatchID", "@ContractBundleID"}, sent.Keys)
        Answer("p_obj_production_contract_work_order_get_marks", T("MarkID,CoveredMark", {1, True}), T("MarkID,CoveredMark", {2, False}), Tables(1)(0))
        Dim marks = issue.GetMarks(5, False, New List(Of Object) From {1, 2})
        Assert.Equal({"UnIssuedMarks", "IssuedMarks", "MarkCount"}, Names(marks))
        Assert.False(marks.Tables(0).Columns.Contains("CoveredMark") OrElse marks.Tables(1).Columns.Contains("CoveredMark"))
        Was("p_obj_production_contract_work_order_get_marks", "@LotID=2")

        issue.UnIssueMarks(1, 2, 3)
        Was("p_obj_production_contract_work_order_deletebyid", "@ContractMarkPhaseLotID=2")
        issue.UnIssueMarks(Data("Mark", "ContractMarkPhaseLotID", {2}, {3}))
        Assert.Equal(2, Count(StandIn.Sent("p_obj_production_contract_work_order_deletebyid")("@XML"), "<ContractMarkPhaseLotID>"))
        issue.UnIssueMarkItems(1, 4, 5)
        Was("p_obj_production_contract_work_order_deletebyid", "@CuttingPlan=5")
        issue.UnIssueMarkItems(Data("MarkItem", "ContractMarkPhaseLotItemID", {4}))
        Was("p_obj_production_contract_work_order_deletebyid", "@XML~<ContractMarkPhaseLotItemID>4<")

        Dim nesting As New DataSet()
        nesting.Tables.Add(StandIn.MakeTable("NestingResult", "NestingResultID", {1}))
        nesting.Tables.Add(StandIn.MakeTable("NestingResultAllocation", "NestingResultAllocationID", {100}))
        nesting.Tables.Add(StandIn.MakeTable("NestingResultItemListing", "NestingResultItemListingID,NestingResultAllocationID,Uncut", {7, 100, True}, {8, 100, False}, {9, 100, True}))
        nesting.Relations.Add("ItemSource", nesting.Tables(1).Columns(0), nesting.Tables(2).Columns(1), False)
        issue.UnIssueMarkItems_By_NRIL(nesting)
        sent = StandIn.Sent("p_obj_production_contract_work_order_contract_deleteby_NRIL")
        Assert.Equal({1, 0, 1, 0}, {Count(sent("@NestingResultItemListing"), ">7<"), Count(sent("@NestingResultItemListing"), ">8<"), Count(sent("@NestingResultItemListing"), ">9<"), Count(sent("@NestingResultItemListing"), "Uncut")})
        Dim contracts As New DataSet()
        For Each name In {"ContractDetailedCADListing", "RecordTypeCounts", "NestedMarkItems", "ProductionWorkOrder"}
            contracts.Tables.Add(StandIn.MakeTable(name, "LinkID", {1}))
        Next
        contracts.Tables.Add(StandIn.MakeTable("ProductionWorkOrderContract", "ProductionWorkOrderContractID,UnIssue", {30, False}, {31, True}))
        contracts.Relations.Add("ItemSource", contracts.Tables(0).Columns(0), contracts.Tables(2).Columns(0), False)
        issue.UnIssue_By_PWOC(contracts)
        Assert.Equal("<NewDataSet>  <ProductionWorkOrderContract>    <ProductionWorkOrderContractID>31</ProductionWorkOrderContractID>  </ProductionWorkOrderContract></NewDataSet>",
                     StandIn.Sent("p_obj_production_contract_work_order_contract_deleteby_PWOC")("@ProductionWorkOrderContract").Replace(vbCr, "").Replace(vbLf, ""))
        issue.UnIssue_By_PWOC(31, True)
        Was("p_obj_production_contract_work_order_contract_deletebyid", "@DeleteWorkOrder=1")
        WithoutXml(Sub() issue.RemoveTempWizardRecords("G-1"))
        Was("p_obj_productionworkorder_template_delete", "@SessionGUID=G-1")

        issue.CreateProductionWorkOrderTemplateMark("G-1", 2, 40, 3, 0, 50, True, 4, 6, "T1", 0)
        sent = StandIn.Sent("p_obj_productionworkorder_template_create_wrapper")
        Was("p_obj_productionworkorder_template_create_wrapper", "@MarkID=40", "@Quantity=3", "@LotID=50", "@IsAssemblyMark=1", "@MISVersion=4", "@WorkshopID=-1", "@FacilityID=2", "@TransactionID=T1", "@ContractMarkInstanceID=6")
        Assert.False(sent.ContainsKey("@ContractMarkPhaseLotID") OrElse sent.ContainsKey("@ContractBundleID"))
        issue.CreateProductionWorkOrderTemplateMarkItem("G-1", 2, 70, 71, 72, 4, 0, "T2", 73, 40, 74, True, 8)
        sent = StandIn.Sent("p_obj_productionworkorder_template_create_wrapper")
        Was("p_obj_productionworkorder_template_create_wrapper", "@ContractItemID=70", "@LinkID=72", "@UseCAM=1", "@WorkshopID=8", "@ContractMarkPhaseLotItemID=71", "@ContractBundleID=73", "@MarkItemID=74")
        Dim selected = Data("Selected", "ContractMarkPhaseLotItemID,MarkID,Description", {71, 40, "drop"})
        issue.CreateProductionWorkOrderTemplateMarkItemByDataSet("G-1", 2, selected, 8)
        sent = StandIn.Sent("p_obj_productionworkorder_template_create_wrapper")
        Assert.Equal({1, 1, 0}, {Count(sent("@SetLoadXML"), "<UnIssuedItems>"), Count(sent("@SetLoadXML"), "<MarkID>40<"), Count(sent("@SetLoadXML"), "drop")})
        Assert.Equal("1", sent("@IgnoreTemplateLogic"))
        Assert.True(selected.Tables(0).Columns.Contains("Description"))
        issue.CreateProductionWorkOrderTemplateMarkByDataSet("G-1", 2, Data("Selected", "LotID,Quantity,Description", {50, 3, "drop"}), 8)
        sent = StandIn.Sent("p_obj_productionworkorder_template_create_wrapper")
        Assert.Equal({1, 0}, {Count(sent("@SetLoadXML"), "<Quantity>3<"), Count(sent("@SetLoadXML"), "drop")})

        Answer("p_obj_productionworkorder_template_get", T("ProductionWorkOrderID,Mark,Other", {1, "A1", "x"}), Tables(1)(0),
               T("ProductionProcessID,Total Time,Total Minutes,Other", {5, "1:00", 60, "x"}), Tables(1)(0),
               T("ProductionWorkOrderID,MarkID,ContractItemID,Other", {1, 40, 70, "x"}))
        Dim template = issue.GetProductionWorkOrderTemplateMarks("G-1", 2)
        Assert.Equal({"ProductionWorkOrder", "ProductionWorkOrderTemplate", "ProductionWorkOrderTemplateProcess", "TypeCounts", "UnIssuedMarks"}, Names(template))
        Was("p_obj_productionworkorder_template_get", "@RecordTypeID=1")
        issue.CreateProductionWorkOrdersMark(template, True)
        Assert.Equal({"ProductionWorkOrder", "ProductionWorkOrderTemplateProcess", "UnIssued"}, Names(template))
        sent = StandIn.Sent("p_obj_productionworkorder_batch_insert")
        Assert.Equal({"1", "1"}, {sent("@RecordTypeID"), sent("@DisplayInstances")})
        Assert.Equal({1, 0, 0, 0}, {Count(sent("@XML"), "<Mark>A1</Mark>"), Count(sent("@XML"), "Other"), Count(sent("@XML"), "Total"), Count(sent("@XML"), "ContractItemID")})
        Dim itemTemplate = issue.GetProductionWorkOrderTemplateMarkItems("G-1", 2, False)
        Assert.Equal({"2", "0"}, {StandIn.Sent("p_obj_productionworkorder_template_get")("@RecordTypeID"), StandIn.Sent("p_obj_productionworkorder_template_get")("@DisplayInstances")})
        Assert.Equal("UnIssuedMarkItems", itemTemplate.Tables(4).TableName)
        issue.CreateProductionWorkOrdersItem(itemTemplate, False)
        sent = StandIn.Sent("p_obj_productionworkorder_batch_insert")
        Assert.Equal("2", sent("@RecordTypeID"))
        Assert.Equal({1, 0}, {Count(sent("@XML"), "<ContractItemID>70<"), Count(sent("@XML"), "Other")})
        issue.CreateProductionWorkOrdersMarkVM(selected, True)
        Was("p_obj_productionworkorder_batch_insert_set", "@RecordTypeID=1")
        issue.CreateProductionWorkOrdersItemVM(selected, True)
        Was("p_obj_productionworkorder_batch_insert_set", "@XML~drop")

        Answer("p_obj_productionworkorder_template_checkrules", Tables(1)(0), T("ProductionWorkOrderTemplateID", {1}, {2}),
               T("ProductionWorkOrderTemplateID,Rule", {2, "a"}, {2, "b"}))
        Dim rules = issue.TestTemplateRules(9, 4, 8)
        Assert.Equal({"CamProcesses", "TemplateRules", "WorkStationRules"}, Names(rules))
        Assert.Equal(2, rules.Tables(1).Rows(1).GetChildRows("TemplateWorkStations").Length)
        Answer("p_obj_productionworkorder_template_checkrules_showvalues", Tables(2))
        Assert.Equal(2, issue.TestTemplateRulesShowRules(1).Tables.Count)
        Answer("p_obj_productionworkorder_workstation_checkrules_showvalues", Tables(1))
        issue.TestWorkstationRulesShowRulesByVal(1, 2, 3, 4)
        Was("p_obj_productionworkorder_workstation_checkrules_showvalues", "@FailedRuleID=4")
        Answer("p_obj_production_get_workloaded_data", Tables(3))
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(issue.GetProductionWorkLoadingGraphData(selected)))
        Answer("p_obj_production_get_work_order_wizard_graph_data", Tables(3))
        Assert.Equal("Workstations", issue.GetWorkOrderWizardGraphData(selected, 2).Tables(2).TableName)
        Was("p_obj_production_get_work_order_wizard_graph_data", "@RecordType=2")
    End Sub

    <Fact>
    Public Sub Prod12_ProductionItems_CrudImportExportAndSets()
        Dim items As New Production.ProductionItem("tester", StandIn.Url)
        RoundTrip(items, "productionitem", "ISGUDXME", "ProductionItem", "ProductionItem")
        Answer("p_obj_productionitem_getbymarkitemid", Tables(2))
        Assert.Equal({"Table", "Table1"}, Names(items.GetProductionItems(6)))
        Assert.Equal({"6", "tester"}, {StandIn.Sent("p_obj_productionitem_getbymarkitemid")("@id"), StandIn.Sent("p_obj_productionitem_getbymarkitemid")("@username")})
        items.GetProductionItems(6, strRunAsUser:="other")
        Was("p_obj_productionitem_getbymarkitemid", "@username=other")
        Answer("p_obj_productionitemset_getbyids", Tables(27))
        Dim sets = New Production.ProductionItemSetManager("tester", StandIn.Url).GetByIds("1,2", True)
        Assert.Equal("ProductionItemSet", sets.DataSetName)
        Assert.Equal({"ContractMarkItem", "ContractLot"}, {sets.Tables(0).TableName, sets.Tables(26).TableName})
        Assert.Equal({"1,2", "1"}, {StandIn.Sent("p_obj_productionitemset_getbyids")("@ids"), StandIn.Sent("p_obj_productionitemset_getbyids")("@productionItemType")})
    End Sub

    <Fact>
    Public Sub Prod13_NestingOrdering_ListingsSearchGet()
        Dim ordering As New Production.ProductionNestingOrdering("tester", StandIn.Url)
        RoundTrip(ordering, "productionnestingordering", "SG", "ContractPhaseLot", "ProductionNestingOrdering")
        Answer("p_obj_production_nestingordering_get_listings", Tables(2))
        Dim selection = Data("ContractPhaseLot", "ContractID,LotID", {1, 2}, {1, 3})
        Dim filters As New List(Of Object) From {1, "", 3, Nothing, 5, "CP1", Nothing, 8, 9}
        Dim listings = ordering.GetListings(selection, True, False, filters)
        Assert.Equal("ContractListing", listings.DataSetName)
        Dim sent = StandIn.Sent("p_obj_production_nestingordering_get_listings")
        Assert.Equal({"@username", "@ContractPhaseLotXML", "@DisplayInstances", "@SplitPartCovered", "@ItemType", "@SectionTypeID", "@ItemID", "@CuttingPlans", "@BundleID", "@WorkstationID"}, sent.Keys)
        Assert.Equal(2, Count(sent("@ContractPhaseLotXML"), "<LotID>"))
        ordering.GetListings(selection, False)
        Assert.Equal(4, StandIn.Sent("p_obj_production_nestingordering_get_listings").Count)
        Assert.Equal("ContractListing", ordering.GetListings(7, True).DataSetName)
        Assert.Equal({"7", "1"}, {StandIn.Sent("p_obj_production_nestingordering_get_listings")("@ContractID"), StandIn.Sent("p_obj_production_nestingordering_get_listings")("@DisplayInstances")})
    End Sub

    ''' <summary>The 30 tables GetDetailPlanning names, shaped as its relations read them.</summary>
    Private Shared Function PlanningTables() As DataTable()
        Dim result = Tables(30)
        result(1) = T("ItemLocationID", {3})
        result(4) = T("LotID", {4})
        result(5) = T("ContractID", {5})
        result(6) = T("WorkOrderID,ContractID", {6, 5})
        result(7) = T("WorkOrderContractID,LotID,WorkOrderID", {7, 4, 6})
        result(8) = T("WorkOrderProcessID,WorkOrderID,WorkStationID,ItemLocationID,ProductionProcessID", {8, 6, 12, 3, 10}, {9, 6, 12, 3, 10})
        result(9) = T("WorkOrderContractID,WorkOrderProcessID", {7, 8})
        result(10) = T("ProductionProcessID", {10})
        result(12) = T("ProductionWorkStationID", {12})
        Return result
    End Function

    <Fact>
    Public Sub Prod14_DetailedPlanning_ReadsPlansAndWritesChanges()
        Dim planning As New Production.ProductionPlanningDetail("tester", StandIn.Url)
        RoundTrip(planning, "productiondetailedplanning", "IUD", "", "")
        Dim planned = Data("Planned", "LotID", {4})
        Answer("p_obj_production_detailedplanning_unplanned", T("LotProcessKey,Name", {"4-1", "A"}, {"4-2", "B"}), T("LotProcessKey,PhaseID", {"4-1", 1}, {"4-1", 2}))
        Dim unplanned = planning.GetUnplannedItems(1, "1,2", New Date(2026, 12, 1), New Date(2026, 12, 31), planned)
        Assert.Equal(2, unplanned.Tables("UnplannedWork").Rows(0).GetChildRows("Phases").Length)
        Assert.Equal({"1,2", "2026-12-31T00:00:00"}, {StandIn.Sent("p_obj_production_detailedplanning_unplanned")("@Processes"), StandIn.Sent("p_obj_production_detailedplanning_unplanned")("@ToDate")})
        Answer("p_obj_production_detailedplanning_workorders", Tables(3))
        Assert.Equal({"WorkOrders", "WorkStations", "Locations"}, Names(planning.GetWorkOrders(planned, New Date(2026, 12, 1), New Date(2026, 12, 31))))
        Answer("p_obj_production_detailedplanning_workorderpriority", Tables(1))
        Assert.Equal("WorkOrders", planning.GetWorkOrdersPriority(planned, New Date(2026, 12, 1), New Date(2026, 12, 31)).Tables(0).TableName)
        WithoutXml(Sub() planning.SaveWorkOrdersPriority(planned, New Date(2026, 12, 2)))
        Was("p_obj_production_detailedplanning_workorderpriority_update", "@PriorityData~<LotID>4<")

        Answer("p_obj_production_detailedplanning_get_plans", PlanningTables())
        Dim plans = planning.GetDetailPlanning(New Date(2026, 12, 1), New Date(2026, 12, 31), "1", "2")
        Assert.Equal({"Plan", "FacilityProcessWeeklyCapacity"}, {plans.Tables(0).TableName, plans.Tables(29).TableName})
        Dim order = plans.Tables("WorkOrder").Rows(0)
        Assert.Equal(2, order.GetChildRows("WorkOrderWorkOrderProcess").Length)
        Assert.Equal(5, order.GetChildRows("WorkOrderContract")(0)("ContractID"))
        Dim process = plans.Tables("WorkOrderProcess").Rows(0)
        Assert.Equal({12, 3, 10}, {process.GetChildRows("WorkOrderProcessWorkStation")(0)(0), process.GetChildRows("WorkOrderProcessItemLocation")(0)(0), process.GetChildRows("WorkOrderProcessProductionProcess")(0)(0)})
        Assert.Equal(4, plans.Tables("WorkOrderProcessQuantity").Rows(0).GetChildRows("WorkOrderProcessQuantityWorkOrderContract")(0).GetChildRows("WorkOrderContractLot")(0)("LotID"))

        Answer("p_obj_production_detailedplanning_lot", Tables(8))
        Assert.Equal("LotMaterialsAvailable", planning.GetDetailPlanningLot(4).Tables(7).TableName)
        Answer("p_obj_production_detailedplanning_itemlocation", Tables(14))
        Assert.Equal("FacilityProcessWeeklyCapacity", planning.GetDetailPlanningLocation(3).Tables(13).TableName)
        Answer("p_obj_production_detailedplanning_workStation", Tables(12))
        Assert.Equal("WorkWeekTimePeriod", planning.GetDetailPlanningWorkStation(12).Tables(11).TableName)
        Answer("p_obj_production_detailedplanning_productionprocess", Tables(15))
        Assert.Equal("EmployeeProcess", planning.GetDetailPlanningProductionProcess(10).Tables(14).TableName)
        Answer("p_obj_production_detailedplanning_getitems_for_reissue", Tables(5))
        Assert.Equal({"UnIssuedMarkItems", "UnIssuedMarks", "DisplayInstances", "AffectedPlans", "ExistingPlans"}, Names(planning.GetItemsForReissue("6,7")))
        planning.ReissuedPlans(planned, 1)
        Was("p_obj_production_planning_detail_reissue_plans", "@Plans~<LotID>4<")
        planning.CancelWorkOrder(6, 4, 1)
        Was("p_obj_production_planning_detail_cancel_workorder", "@ProductionWorkOrderID=6")
        planning.ReallocateProcess(4, 2, 6, 10, 13, 3, 12, 3, False, 5, 0.5)
        Dim sent = StandIn.Sent("p_obj_production_detailedplanning_update_process")
        Was("p_obj_production_detailedplanning_update_process", "@ProductionWorkStationID=13", "@OldProductionWorkStationID=12", "@UpdateProcessTime=0", "@FixedMinutes=5", "@PerUnitMinutes=0.5")
    End Sub

    <Fact>
    Public Sub Prod15_LongRangePlanning_RetrieveLotsUpdateAndDelete()
        Dim planning As New Production.ProductionPlanningLongRange("tester", StandIn.Url)
        StandIn.Reset()
        Answer("p_obj_production_planning_longrange_get", T("WeekNo,WKCom_14 Dec", {1, 5.0}), T("Hours", {40.0}),
               T("EventID", {1}), T("LinkID,WKCom_21 Dec", {1, 2.0}))
        Dim plan = planning.RetrieveData("2026-12-01", "2026-12-31", tintViewID:=2)
        Assert.Equal({"ProductionPlanningLongRange", "CapacityAvailable", "ProductionPlanningLongRangeEvent", "ProductionPlanningLongRangeLineLink"}, Names(plan))
        Assert.Equal({"WKCom_14~#~Dec", "WKCom_21~#~Dec"}, {plan.Tables(0).Columns(1).ColumnName, plan.Tables(3).Columns(1).ColumnName})
        Dim sent = StandIn.Sent("p_obj_production_planning_longrange_get")
        Was("p_obj_production_planning_longrange_get", "@StartDate=2026-12-01", "@Facility=-1", "@View=2", "@ContractID=-1")
        Assert.Equal("WKCom_14 Dec", planning.RetrieveData().Tables(0).Columns(1).ColumnName)
        Assert.Single(StandIn.Sent("p_obj_production_planning_longrange_get"))
        Answer("p_obj_production_planning_longrange_get_lots", Tables(1))
        Assert.Equal("Lots", planning.GetLotData(5, 6).Tables(0).TableName)
        Was("p_obj_production_planning_longrange_get_lots", "@PhaseID=6")
        StandIn.Load(StandIn.MakeTable("ProductionPlanningLongRange", "ProductionPlanningLongRangeID,Hours", {1, 5.0}, {2, 6.0}))
        planning.Updatedata(Data("ProductionPlanningLongRange", "ProductionPlanningLongRangeID,Hours", {2, 8.0}))
        planning.Delete(CObj(Data("ProductionPlanningLongRange", "ProductionPlanningLongRangeID", {1})))
        planning.UpdateDetailLink(Data("Link", "LinkID", {9}))
        Assert.Equal({"p_obj_production_planning_longrange_update", "p_obj_production_planning_longrange_delete", "p_obj_production_planning_longrange_update_detail_link"},
                     StandIn.Procedures().Skip(StandIn.Procedures().Count - 3))
        Was("p_obj_production_planning_longrange_update", "@xml~<Hours>8</Hours>")
        Was("p_obj_production_planning_longrange_update_detail_link", "@xml~<LinkID>9<")
    End Sub

    <Fact>
    Public Sub Prod16_ProcessesAndStages_CrudAndPwocLookups()
        Dim processes As New Production.ProductionProcess("tester", StandIn.Url)
        RoundTrip(New Production.ProductionStage("tester", StandIn.Url), "productionstage", "ISGUDX", "ProductionStage", "ProductionStage")
        RoundTrip(processes, "ProductionProcess", "ISGUDX", "ProductionProcess", "ProductionProcess")
        Answer("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", Tables(2))
        Assert.Equal({"ProductionProcess", "Table1"}, Names(processes.GetByProductionRequiredTaskStrategyID(3)))
        Was("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", "@ProductionRequiredTaskStrategyID=3")
        Answer("p_obj_production_process_get_PWOs_for_PWOC", Tables(1))
        Assert.Equal("ProductionWorkOrder", processes.GetProductionWorkOrderForPWOC(4, 2, 5).Tables(0).TableName)
        Was("p_obj_production_process_get_PWOs_for_PWOC", "@PWOCID=4", "@Quantity=2", "@ProcessID=5")
        Answer("p_obj_production_process_get_current_for_PWOC", Tables(1))
        Assert.Equal("ProductionProcess", processes.GetCurrentProductionProcessForPWOC(4).Tables(0).TableName)
        Answer("p_obj_production_process_get_WIP_batch_for_PWOC", Tables(1))
        Assert.Equal("ProductionWorkstationWIP", processes.GetWIPBatchIDsForPWOC(4).Tables(0).TableName)
        Answer("p_obj_production_process_get_processes_for_pwoc", Tables(1))
        Assert.Equal("ProductionProcess", processes.GetProcessesForPWOC(4, 1).Tables(0).TableName)
        Was("p_obj_production_process_get_processes_for_pwoc", "@Direction=1")
        Answer("p_obj_barcode_rf_get_processes_for_pwoc", Tables(1))
        Assert.Equal("Table", processes.RFGetProcessesForDeliveryNote(4, 8).Tables(0).TableName)
        Was("p_obj_barcode_rf_get_processes_for_pwoc", "@NoteID=8")
    End Sub

    <Fact>
    Public Sub Prod17_TasksRulesStrategies_CrudAndLookups()
        RoundTrip(New Production.ProductionRequiredTaskExtractor("tester", StandIn.Url), "productionrequiredtaskextractor", "ISGUDX", "ProductionRequiredTaskExtractor", "ProductionRequiredTaskExtractor")
        Was("p_obj_productionrequiredtaskextractor_update", "@Script=s2")
        RoundTrip(New Production.ProductionRuleProcessor("tester", StandIn.Url), "productionruleprocessor", "ISGUDX", "ProductionRuleProcessor", "ProductionRuleProcessor")
        Was("p_obj_productionruleprocessor_insert", "@Script=s3")
        RoundTrip(New Production.ProductionRequiredTaskExtractorType("tester", StandIn.Url), "productionrequiredtaskextractortype", "GU", "ProductionRequiredTaskExtractorType", "")
        RoundTrip(New Production.ProductionStrategyProcess("tester", StandIn.Url), "productionstrategyprocess", "ISGUDXME", "ProductionStrategyProcess", "ProductionStrategyProcess")

        Dim rules As New Production.ProductionRule("tester", StandIn.Url)
        RoundTrip(rules, "productionrule", "ISGUDX", "ProductionRule", "ProductionRule")
        Answer("p_obj_productionruleparameters_getbyproductionruleid", Tables(1))
        Answer("p_obj_productionruleparameters_getall", Tables(1))
        Assert.Equal("ProductionRuleParameter", rules.GetProductionRuleParametersByProductionRuleID(3).Tables(0).TableName)
        Was("p_obj_productionruleparameters_getbyproductionruleid", "@productionruleid=3")
        Assert.Equal("ProductionRuleParameter", rules.GetProductionRuleParameters().DataSetName)

        Dim strategies As New Production.ProductionStrategy("tester", StandIn.Url)
        RoundTrip(strategies, "productionstrategy", "ISGUDXME", "ProductionStrategy", "ProductionStrategy")
        Answer("p_obj_productionstrategy_getbymarkitemid", Tables(3))
        Dim byMarkItem = strategies.GetProductionStrategys(6, True)
        Assert.Equal({"ProductionStrategy", "ProductionStrategy_Meta", "Table2"}, Names(byMarkItem))
        Assert.Equal("ProductionStrategyObject", byMarkItem.DataSetName)
        Was("p_obj_productionstrategy_getbymarkitemid", "@CancelRecentlyUsed=1")
        Answer("p_obj_productionstrategy_getbyproductionrequiredtaskid", Tables(1))
        Assert.Equal("Table", strategies.GetProductionStrategiesByRequiredTaskID(2).Tables(0).TableName)

        Dim tasks As New Production.ProductionRequiredTask("tester", StandIn.Url)
        RoundTrip(tasks, "productionrequiredtask", "ISGUDX", "ProductionRequiredTask", "ProductionRequiredTask")
        Answer("p_obj_productionrequiredtask_getwizard", Tables(2))
        Assert.Equal(2, tasks.RequiredTasksGetWizard(3).Tables.Count)
        Was("p_obj_productionrequiredtask_getwizard", "@WorkOrderTypeID=3")
        Answer("p_obj_productionrequiredtask_getbypropertytype", Tables(2))
        Assert.Equal({"ProductionRequiredTask", "ProductionRequiredTaskProperty"}, Names(tasks.RequiredTasksPropertiesByPropertyType(1)))
        tasks.RequiredTasksUpdateWizard(3, True, False, Data("Extracted", "TaskID", {1}, {2}))
        Dim sent = StandIn.Sent("p_obj_productionrequiredtask_updatewizard")
        Assert.Equal({"1", "0"}, {sent("@DeleteAllTasks"), sent("@InstanceMode")})
        Assert.Equal(2, Count(sent("@ExtractedData"), "<TaskID>"))
        Assert.True(tasks.VerifyUserPermissions1(Base.BaseBusinessObject.enuSystemAction.Update))
        Assert.Equal({"RequiredTask", "Update"}, {StandIn.Sent("p_sup_get_user_object_permissions")("@object"), StandIn.Sent("p_sup_get_user_object_permissions")("@action")})
        Assert.Equal("ProductionRequiredTask", tasks.GetByID(2).Tables(0).TableName)
        WithoutXml(Sub() tasks.DeleteUserRestrictionData(4))
        Was("p_obj_userrestriction_data_delete", "@SystemObjectName=RequiredTask")

        Dim extractor As New Production.ProductionRequiredTaskExtractor("tester", StandIn.Url)
        Answer("p_obj_productionrequiredtask_gettestitems", Tables(3))
        Assert.Equal({"Contract", "Mark", "MarkItem"}, Names(extractor.GetTestItemList(7, 0)))
        Assert.Equal({"@UserName", "@ContractID"}, StandIn.Sent("p_obj_productionrequiredtask_gettestitems").Keys)
        extractor.GetTestItemList(0, 5)
        Assert.Equal({"@UserName"}, StandIn.Sent("p_obj_productionrequiredtask_gettestitems").Keys)
        extractor.GetTestItemList(7, 5)
        Was("p_obj_productionrequiredtask_gettestitems", "@MarkID=5")
    End Sub

    <Fact>
    Public Sub Prod18_Templates_CrudRulesSortAndCopies()
        RoundTrip(New Production.ProductionTemplateRule("tester", StandIn.Url), "productiontemplaterule", "ISGUDX", "ProductionTemplateRule", "ProductionTemplate")
        RoundTrip(New Production.ProductionTemplateRuleVoortman("tester", StandIn.Url), "productiontemplaterule", "IGUDX", "ProductionTemplateRule", "")
        RoundTrip(New Production.ProductionTemplate("tester", StandIn.Url, True), "productiontemplate", "GU", "ProductionTemplate", "")
        Assert.Equal({"p_objVM_productiontemplate_getbyid", "p_objVM_productiontemplate_update"}, StandIn.Procedures().Take(2))
        Dim steps As New Production.ProductionTemplateProcess("tester", StandIn.Url)
        RoundTrip(steps, "productiontemplate", "ISGUDX", "ProductionTemplate", "ProductionTemplate")
        Dim templates As New Production.ProductionTemplate("tester", StandIn.Url)
        RoundTrip(templates, "productiontemplate", "ISGUDX", "ProductionTemplate", "ProductionTemplate")

        Answer("p_obj_productiontemplate_getrules", Tables(1))
        Assert.Equal("ProductionTemplateCapability", templates.Getrules(3).Tables(0).TableName)
        Assert.Equal("ProductionTemplateCapability", steps.Getrules(3).DataSetName)
        Answer("p_objVM_productiontemplate_getrules", Tables(2))
        Assert.Equal({"ProductionTemplateRule", "ProductionTemplateRuleParameter"}, Names(templates.GetrulesVM(3)))
        Answer("p_obj_productiontemplate_getallbyid", Tables(18))
        Dim all = templates.GetAll(1, 2)
        Assert.Equal({"ProductionTemplate", "ItemLocationRuleParameter"}, {all.Tables(0).TableName, all.Tables(17).TableName})
        Assert.Equal({"1", "2"}, {StandIn.Sent("p_obj_productiontemplate_getallbyid")("@facilityId"), StandIn.Sent("p_obj_productiontemplate_getallbyid")("@workshopAreaId")})
        templates.UpdateSortOrder(Data("ProductionTemplateRule", "ProductionTemplateRuleID,SortOrder", {1, 2}, {2, 1}))
        Assert.Equal(2, Count(StandIn.Sent("p_objVM_productiontemplaterule_updatesortorder")("@xml"), "<SortOrder>"))
        Answer("p_obj_productiontemplate_save_as_new", T("ID", {8}))
        Answer("p_objVM_productiontemplate_save_as_new", T("ID", {9}))
        Dim copy = Data("ProductionTemplate", "Name", {"Copy"})
        Assert.Equal({8, 8, 9}, {templates.SaveAsNew(copy), steps.SaveAsNew(copy), templates.SaveAsNewVM(copy)})
        Was("p_objVM_productiontemplate_save_as_new", "@XML~<Name>Copy</Name>")
        Answer("p_obj_productiontemplateprocess_getbyproductiontemplateid", Tables(2))
        Dim processes = steps.GetByProductionTemplateID(3)
        Assert.Equal({"ProductionTemplateProcess", "Table1"}, Names(processes))
        Assert.Equal("ProductionTemplateProcess", processes.DataSetName)
    End Sub

    <Fact>
    Public Sub Prod19_WorkOrders_CrudContractsNotesAndVm()
        RoundTrip(New Production.ProductionWorkOrderVM("tester", StandIn.Url), "ProductionWorkOrder", "IU", "", "")
        Assert.Equal({"p_objVM_ProductionWorkOrder_insert", "p_objVM_ProductionWorkOrder_update"}, StandIn.Procedures())
        Dim orders As New Production.ProductionWorkOrder("tester", StandIn.Url)
        RoundTrip(orders, "ProductionWorkOrder", "ISGUDX", "ProductionWorkOrder", "ProductionWorkOrder")

        Answer("p_obj_lookup_get_extended", Tables(1))
        orders.GetContractMarksByContract(5)
        Was("p_obj_lookup_get_extended", "@lookup_name=CONTRACTMARKSBYCONTRACT")
        Assert.Single(orders.GetContractItemsByContract(5).Tables)
        Assert.Equal({"CONTRACTITEMSBYCONTRACT", "5"}, {StandIn.Sent("p_obj_lookup_get_extended")("@lookup_name"), StandIn.Sent("p_obj_lookup_get_extended")("@p1")})
        Answer("p_obj_productionworkorder_getcontractmarks", Tables(1))
        orders.GetWorkOrderContractMarks(1, 40)
        Assert.Equal({"@username", "@id", "@ContractMarkID"}, StandIn.Sent("p_obj_productionworkorder_getcontractmarks").Keys)
        orders.GetWorkOrderContractMarks(40)
        Was("p_obj_productionworkorder_getcontractmarks", "@AddNew=1")
        orders.GetWorkOrderContractItems(1, 70)
        Assert.Equal({"@username", "@id", "@ContractItemID"}, StandIn.Sent("p_obj_productionworkorder_getcontractmarks").Keys)
        Assert.Single(orders.GetWorkOrderContractItems(70).Tables)
        Dim picked = Data("Picked", "ContractMarkID", {40}, {41})
        orders.AddWorkOrderContractMarks(1, picked)
        Assert.Equal("ContractMarks", picked.Tables(0).TableName)
        Was("p_obj_productionworkorder_addcontractmarks", "@ContractMarks=1")
        orders.AddWorkOrderContractItems(1, picked)
        Was("p_obj_productionworkorder_addcontractmarks", "@ContractMarks=0")
        Assert.Equal(2, Count(StandIn.Sent("p_obj_productionworkorder_addcontractmarks")("@XML"), "<ContractItems>"))
        orders.DeleteWorkOrderContract(30)
        Was("p_obj_productionworkorder_deletecontractmark", "@id=30")
        Answer("p_obj_productionworkorder_search_bycontract", Tables(1))
        orders.GetWorkOrdersForContract(5)
        Was("p_obj_productionworkorder_search_bycontract", "!@PhaseID")
        Assert.Single(orders.GetWorkOrdersForContract(5, 6).Tables)
        Was("p_obj_productionworkorder_search_bycontract", "@PhaseID=6")
        orders.AddWorkOrderProcessNote(8, "Check weld")
        Was("p_obj_productionworkorder_add_note", "@Note=Check weld")
        Answer("p_obj_productionworkorder_getitemid", T("ItemID", {77}))
        Assert.Equal(77, orders.GetWorkOrderItemID(1))
    End Sub

    <Fact>
    Public Sub Prod20_Workstations_CrudRulesFeedbackAndCopies()
        RoundTrip(New Production.ProductionWorkStationRuleVoortman("tester", StandIn.Url), "productionworkstationrule", "IGUDX", "ProductionWorkStationRule", "")
        Dim rules As New Production.ProductionWorkStationRule("tester", StandIn.Url)
        RoundTrip(rules, "productionworkstationrule", "ISGUDXME", "ProductionWorkStationRule", "ProductionWorkStation")
        Answer("p_obj_productionworkstationrule_SectionsorItems_search", Tables(1))
        Assert.Equal("WorkShopInventory", rules.SearchSectionsandItems(10, 2, 3, 4, "UB").DataSetName)
        Was("p_obj_productionworkstationrule_SectionsorItems_search", "@rows=10", "@id=3", "@p1=2", "@p2=4", "@p3=UB")
        Answer("p_obj_productionworkstationruleparameters_getbyproductionworkstationruleid", Tables(1))
        Assert.Equal("ProductionWorkStationRuleParameters", rules.GetRuleParameters(3).DataSetName)
        rules.CopyRulesToVM(True)
        Was("p_sup_VMCopyWorkstationRules", "@CleanCopy=1")

        For Each station As Object In {New Production.ProductionWorkStationVoortmanBase("tester", StandIn.Url), New Production.ProductionWorkStation("tester", StandIn.Url)}
            RoundTrip(station, "ProductionWorkStation", "ISGUDX", "ProductionWorkStation", "ProductionWorkStation")
            Was("p_obj_ProductionWorkStation_insert", "@Script=f3")
            Was("p_obj_ProductionWorkStation_update", "@Script=f2")
            Answer("p_obj_productionworkstation_getrules", Tables(1))
            Assert.Equal("ProductionWorkStationCapability", station.Getrules(3).Tables(0).TableName)
            Answer("p_objVM_productionworkstation_getrules", Tables(2))
            Assert.Equal({"ProductionWorkStationRule", "ProductionWorkStationRuleParameter"}, Names(station.GetrulesVM(3)))
            station.UpdateSortOrder(Data("ProductionWorkStationRule", "SortOrder", {1}))
            Was("p_objVM_productionworkstationrule_updatesortorder", "@xml~<SortOrder>1<")
            Answer("p_obj_productionworkstation_save_as_new", T("ID", {8}))
            Answer("p_objVM_productionworkstation_save_as_new", T("ID", {9}))
            Dim copy = Data("ProductionWorkStation", "Name,FeedbackScript", {"Copy", "script"})
            Assert.Equal({8, 9}, {station.SaveAsNew(copy), station.SaveAsNewVM(copy)})
            Was("p_objVM_productionworkstation_save_as_new", "@Script=script")
            Answer("p_obj_productionworkstation_getdefaultnestingdetails", Tables(1))
            Assert.Equal("ProductionWorkstationNestingDetails", station.GetNestingDetails(3).Tables(0).TableName)
            Answer("p_obj_production_workstation_feedback_parse", T("OK", {True}))
            Dim feedback = Data("Feedback", "Barcode", {"B1"}, {"B2"})
            Assert.True(station.ParseFeedbackItems(3, feedback))
            Assert.False(station.FeedbackItems(3, feedback))
            Assert.Equal(2, Count(StandIn.Sent("p_obj_production_workstation_feedback")("@xml"), "<Barcode>"))
            Was("p_obj_production_workstation_feedback", "@ProductionWorkstationID=3")
        Next
    End Sub

    <Fact>
    Public Sub Console_MoveDataTakesBatchAndTickByQuantityIdElseByWholeKey()
        StandIn.Reset()
        Answer("p_obj_production_console_getprocesses_tomove", T("NestingResultAllocationID", {100}),
               T("NestingResultAllocationID,ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,CuttingPlanID,TransactionID,ContractBundleID,WIPStatus,Complete",
                                 {100, 1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 2, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 1, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T9", 7, 2, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", DBNull.Value, 2, True},
                                 {100, DBNull.Value, 11, 20, 30, 41, 50, 1, 61, "T2", 7, 2, True}))
        Dim moves = New Production.ProductionConsole("tester", StandIn.Url).GetProcessesToMoveWithOffcuts(ConsoleRows("ProductionConsoleProcess"), Employees(), 0, False)
        Dim listing = moves.Tables("NestingResultItemListing").Rows.Cast(Of DataRow)
        Assert.Equal({"W1", "W2", "", "", ""}, listing.Select(Function(r) r("WIPBatch").ToString()))
        Assert.Equal({False, True, True, True, True}, listing.Select(Function(r) CBool(r("Complete"))))
        Assert.True(listing.All(Function(r) r.RowState = DataRowState.Unchanged))
    End Sub

    <Fact>
    Public Sub Failures_RefusedPermissionIsFalseAndProcedureErrorsReachTheCaller()
        StandIn.Reset()
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_sup_get_user_object_permissions", "No rights"}, {"p_obj_production_lotting_lot_marks", "Mark already lotted"}),
                     StandIn.MakeTable("productionrequiredtask", "productionrequiredtaskID,Name", {1, "Weld"}))
        Dim tasks As New Production.ProductionRequiredTask("tester", StandIn.Url)
        Assert.False(tasks.VerifyUserPermissions1(Base.BaseBusinessObject.enuSystemAction.Delete))
        Assert.Equal("ProductionRequiredTask", tasks.GetByID(1).Tables(0).TableName)
        Dim lotting As New Production.Lotting("tester", StandIn.Url)
        Dim ex = Assert.Throws(Of Exception)(Sub() lotting.LotMarks(1, 2, 3, 4, 5, Guid.Empty))
        Assert.Equal("Mark already lotted", ex.Message)

        Answer("p_obj_Production_Cutting_getbyid", T("ID", {1}), Tables(1)(0), T("TransactionLineID", {10}),
               Tables(1)(0), Tables(1)(0), Tables(1)(0), T("WeldedBarTransActionLineID", {11}))
        Dim cutting As New Production.ProductionCutting("tester", StandIn.Url)
        Assert.Throws(Of ArgumentException)(Sub() cutting.GetByID(1))
    End Sub

    <Fact>
    Public Sub OptionalResultSetsAndFlags_TotalsAndOutstandingInstances()
        StandIn.Reset()
        Answer("p_obj_production_console_getprocesses", Tables(1))
        Dim processes = New Production.ProductionConsole("tester", StandIn.Url).GetProcesses(1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, False, False, Employees(), 0)
        Assert.Equal({"ProductionConsoleProcess"}, Names(processes))
        Dim sent = StandIn.Sent("p_obj_production_console_getprocesses")
        Assert.Equal({"0", "0"}, {sent("@ReturnTotals"), sent("@DisplayInstances")})
        Assert.False(sent.ContainsKey("@LocationFacilityID"))
        Answer("p_obj_production_control_get_tracked_taskinstances", T("ProductionRequiredTaskInstanceID,Complete", {1, True}, {2, True}))
        Assert.False(New Production.ProductionControl("tester", StandIn.Url).CheckForOutstandingTaskInstances(Data("Q", "ID", {1}), 1))
    End Sub

End Class
