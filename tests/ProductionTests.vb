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
            tables(i).TableName = procedure & If(i = 0, "", "_" & (i + 1))
        Next
        StandIn.Load(tables)
    End Sub

    ''' <summary>n one-row tables with a column ID, for procedures whose result sets are named by position.</summary>
    Private Shared Function Tables(n As Integer) As DataTable()
        Return Enumerable.Range(1, n).Select(Function(i) StandIn.MakeTable("t", "ID", {i})).ToArray()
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
        Answer("p_obj_production_employee_timesheet_getbyid", StandIn.MakeTable("t", "Day,Hours", {"Mon", 8.0}, {"Tue", 7.5}), StandIn.MakeTable("t", "Total", {15.5}))
        Dim week = sheets.GetEmployeeTimeSheet(4, New Date(2026, 12, 14))
        Assert.Equal({"WeeklyTimesheet", "TotalTime"}, Names(week))
        Assert.Equal(15.5, week.Tables("TotalTime").Rows(0)("Total"))
        Assert.Equal("2026-12-14T00:00:00", StandIn.Sent("p_obj_production_employee_timesheet_getbyid")("@StartDate"))
        sheets.UpdateEmployeeTimeSheet(week, 4, New Date(2026, 12, 14))
        Dim sent = StandIn.Sent("p_obj_production_employee_timesheet_update")
        Assert.Equal("4", sent("@EmployeeID"))
        Assert.Contains("<Hours>7.5</Hours>", sent("@XML"))
        Answer("p_obj_lookup_get_extended", StandIn.MakeTable("t", "LookupID,Rate", {1, 20.0}, {2, 30.0}))
        Assert.Equal(2, sheets.GetEmployeeHourlyRates(4).Tables(0).Rows.Count)
        Assert.Equal("EMPLOYEEHOURLYRATE", StandIn.Sent("p_obj_lookup_get_extended")("@lookup_name"))
        Assert.Equal("4", StandIn.Sent("p_obj_lookup_get_extended")("@p1"))
    End Sub

    <Fact>
    Public Sub Prod03_Lotting_GetLotReleaseAndUndo()
        Dim lotting As New Production.Lotting("tester", StandIn.Url)
        RoundTrip(lotting, "productionlotting", "SG", "ProductionLotting", "ProductionLotting")
        Answer("p_obj_production_lotting_get_unlotted_marks", StandIn.MakeTable("t", "MarkID", {1}, {2}))
        Answer("p_obj_production_lotting_get_lotted_marks", StandIn.MakeTable("t", "MarkID", {3}))
        Answer("p_obj_production_lotting_get_released_marks", StandIn.MakeTable("t", "MarkID", {4}))
        Dim unlotted = lotting.GetUnlottedMarks(9, True)
        Assert.Equal("ContractListing", unlotted.DataSetName)
        Assert.Equal(2, unlotted.Tables(0).Rows.Count)
        Assert.Equal("1", StandIn.Sent("p_obj_production_lotting_get_unlotted_marks")("@DisplayInstances"))
        Assert.Equal(3, lotting.GetLottedMarks(9, 2).Tables(0).Rows(0)("MarkID"))
        Assert.Equal("2", StandIn.Sent("p_obj_production_lotting_get_lotted_marks")("@StatusID"))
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
        Assert.Equal("T3", StandIn.Sent("p_obj_production_lotting_unrelease_marks")("@TransactionID"))
        Assert.Equal("9", StandIn.Sent("p_obj_production_lotting_release_all_marks")("@id"))
    End Sub

    <Fact>
    Public Sub Prod04_Assembly_CrudMarksLinesAndUserFields()
        Dim assembly As New Production.ProductionAssembly("tester", StandIn.Url)
        RoundTrip(assembly, "productionassembly", "ISGUDX", "ItemInventoryProduction", "ItemInventoryTransfer")
        Answer("p_obj_production_assembly_get_marks", StandIn.MakeTable("t", "MarkID", {1}, {2}))
        Answer("p_obj_production_assembly_get_locations", StandIn.MakeTable("t", "ItemLocationID", {5}))
        Answer("p_obj_production_assembly_get_lines", StandIn.MakeTable("t", "TransactionLineID", {7}))
        Answer("p_obj_production_assembly_completed_contract_inventory", StandIn.MakeTable("t", "ItemInventoryID", {8}))
        Assert.Equal(2, assembly.GetMarks(3, pintLotID:=6).Tables(0).Rows.Count)
        Assert.Equal({"3", "-1", "-1", "6"}, {"@id", "@LocationID", "@phaseid", "@lotid"}.Select(Function(k) StandIn.Sent("p_obj_production_assembly_get_marks")(k)))
        Assert.Equal(5, assembly.GetLocations(3).Tables(0).Rows(0)("ItemLocationID"))
        Assert.Equal(7, assembly.GetAssemblyLines(20).Tables(0).Rows(0)("TransactionLineID"))
        Assert.Equal(8, assembly.GetCompletedContractListingInventory(30).Tables(0).Rows(0)("ItemInventoryID"))
        Assert.Equal("0", StandIn.Sent("p_obj_production_assembly_completed_contract_inventory")("@DisplayInstances"))
        assembly.AddMarkToAssemble(20, 1, 2, 5, 6, "Y1", DBNull.Value, 3, 4, 9)
        Dim sent = StandIn.Sent("p_obj_production_assembly_mark_add")
        Assert.Equal({"20", "1", "2", "5", "6", "Y1", "3", "4", "9"},
                     {"@id", "@markid", "@Quantity", "@Sourcelocationid", "@ItemLocationID", "@YardReference", "@ItemClassificationID", "@ContractMarkPhaseLotID", "@CostCodeID"}.Select(Function(k) sent(k)))
        Assert.False(sent.ContainsKey("@TrackingNumber"))
        WithoutXml(Sub() assembly.DeleteMarkToAssemble(7, 70))
        Assert.Equal("70", StandIn.Sent("p_obj_production_assembly_mark_delete")("@ItemInventoryTrackingGuidID"))
        Answer("p_obj_userfield_get", StandIn.MakeTable("t", "String1Label"))
        Assert.Equal(40, assembly.GetUserFields().Tables(0).Rows.Count)
        Assert.Equal("InventoryTransfer", StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))
        Assert.Equal("ItemInventoryProduction", assembly.GetByID(3).Tables(0).TableName)
    End Sub

    <Fact>
    Public Sub Prod05_Cutting_CrudInventoryPlansLinesAndUserFields()
        Dim cutting As New Production.ProductionCutting("tester", StandIn.Url)
        RoundTrip(cutting, "productioncutting", "ISUDX", "", "ItemInventoryTransfer")
        Answer("p_obj_Production_Cutting_getbyid", StandIn.MakeTable("t", "ID", {1}), StandIn.MakeTable("t", "F", {1}),
               StandIn.MakeTable("t", "TransactionLineID", {10}, {11}), StandIn.MakeTable("t", "F", {1}), StandIn.MakeTable("t", "TransactionLineID", {12}),
               StandIn.MakeTable("t", "F", {1}), StandIn.MakeTable("t", "WeldedBarTransActionLineID,Length", {10, 500.0}, {10, 700.0}))
        Dim got = cutting.GetByID(1)
        Assert.Equal(2, got.Tables("ItemInventoryOut").Rows(0).GetChildRows("WeldedBar").Length)
        Answer("p_obj_production_cutting_inventory_search", StandIn.MakeTable("t", "ItemInventoryID", {1}, {2}))
        Dim found = cutting.SearchInventory(0, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Free, 1)
        Assert.Equal("WorkShopInventory", found.DataSetName)
        Assert.Equal(2, found.Tables(0).Rows.Count)
        Dim sent = StandIn.Sent("p_obj_production_cutting_inventory_search")
        Assert.Equal({"1000", "5", "7", "Y", "6", "UB", "8", "9", "2"}, {"@rows", "@id", "@p1", "@p2", "@p3", "@p4", "@p5", "@p6", "@p7"}.Select(Function(k) sent(k)))
        Assert.False(sent.ContainsKey("@p8"))
        cutting.SearchInventory(50, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Both, 1, 3)
        Assert.Equal({"50", "3"}, {StandIn.Sent("p_obj_production_cutting_inventory_search")("@rows"), StandIn.Sent("p_obj_production_cutting_inventory_search")("@p8")})
        Answer("p_obj_ItemReservation_Getcuts", StandIn.MakeTable("t", "Cut", {1}, {2}))
        Assert.Equal(2, cutting.GetItemCuts(4, 5).Tables(0).Rows.Count)
        Assert.Equal("WorkShopInventory", cutting.GetComponentMarks(5, 4, 8, 9).DataSetName)
        Assert.Equal({"5", "8", "9"}, {"@ItemID", "@ContractID", "@PhaseID"}.Select(Function(k) StandIn.Sent("p_obj_production_cutting_getmarksforcut")(k)))
        cutting.GetBatchCutPlans(8, 9, 10, 11)
        Assert.False(StandIn.Sent("p_obj_production_cutting_getbatchcutplan").ContainsKey("@FacilityID"))
        cutting.GetBatchCutPlans(8, 9, 10, 11, 2)
        Assert.Equal("2", StandIn.Sent("p_obj_production_cutting_getbatchcutplan")("@FacilityID"))
        cutting.GetNotForProcurementPlans(8, 9, 11)
        Assert.Equal("11", StandIn.Sent("p_obj_production_cutting_getnotforprocurementplan")("@LotID"))
        cutting.GetCompletedContractListingInventory(30, True)
        Assert.Equal("1", StandIn.Sent("p_obj_production_cutting_completed_contract_inventory")("@DisplayInstances"))
        cutting.GetCuttingPlanInventory(20, Data("Allocation", "CuttingPlanID", {3}))
        Assert.Contains("<CuttingPlanID>3</CuttingPlanID>", StandIn.Sent("p_obj_production_cutting_cuttingplan_add")("@XML"))
        WithoutXml(Sub() cutting.Deleteline(21))
        cutting.AddCutline(22, 1)
        cutting.AddMarkline(23, 24, 1.5)
        cutting.AddInventoryline(20, 25, 2, 26)
        Assert.Equal("21", StandIn.Sent("p_obj_production_cutting_line_delete")("@id"))
        Assert.Equal("1", StandIn.Sent("p_obj_production_cutting_line_add")("@LineType"))
        Assert.Equal("24", StandIn.Sent("p_obj_production_cutting_markitem_add")("@ContractMarkPhaseLotItemID"))
        Assert.Equal({"25", "20", "26"}, {"@id", "@TransactionID", "@ItemInventoryTrackingGuidID"}.Select(Function(k) StandIn.Sent("p_obj_production_cutting_inventory_add")(k)))
        Answer("p_obj_userfield_get", StandIn.MakeTable("t", "String1Label"))
        Assert.Equal(40, cutting.GetUserFields().Tables(0).Rows.Count)
        Assert.Equal("InventoryTransfer", StandIn.Sent("p_obj_userfield_get")("@SystemObjectName"))
    End Sub
End Class
