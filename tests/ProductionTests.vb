''' <summary>PROD jobs: the Production business objects run through the database stand-in.</summary>
Public Class ProductionTests
    ''' <summary>
    ''' Builds a table with StandIn.MakeTable under the fixed name "t". The name rarely lasts,
    ''' because Answer renames every table it loads after the procedure and its position in the
    ''' reply.
    ''' </summary>
    Private Shared Function T(columns As String, ParamArray rows()() As Object) As DataTable
        Return StandIn.MakeTable("t", columns, rows)
    End Function

    ''' <summary>A DataSet holding one table.</summary>
    Private Shared Function Data(name As String, columns As String, ParamArray rows()() As Object) As DataSet
        ' Wraps a single named table in a new DataSet, since the write methods take a DataSet. The
        ' table and column names matter: the assertions find them again as XML elements in the
        ' sent parameters, such as <ProductionWorkOrderID>2<.
        Dim result As New DataSet()
        result.Tables.Add(StandIn.MakeTable(name, columns, rows))
        Return result
    End Function

    ''' <summary>n one-row tables, for procedures whose result sets are named by position.</summary>
    Private Shared Function Tables(n As Integer) As DataTable()
        ' Each table has one column, ID, holding its 1-based position. Tables(3) gives three
        ' tables with ID 1, 2 and 3. It is used where only the number of result sets and the names
        ' the business object gives them are checked.
        Return Enumerable.Range(1, n).Select(Function(i) T("ID", {i})).ToArray()
    End Function

    ''' <summary>Loads the given tables as the replies of a procedure: p_x, p_x_2, p_x_3 ...</summary>
    Private Shared Sub Answer(procedure As String, ParamArray replies() As DataTable)
        ' Each reply is detached and renamed before anything is loaded, so a table taken from an
        ' existing DataSet can be passed directly.
        For i = 0 To replies.Length - 1
            ' A DataTable belongs to at most one DataSet. Tables from Data or ConsoleRows still
            ' have their owner until they are removed here.
            If replies(i).DataSet IsNot Nothing Then replies(i).DataSet.Tables.Remove(replies(i))
            ' Index 0 keeps the bare procedure name and later replies get a 1-based suffix.
            ' Answer("p_x", a, b, c) names them p_x, p_x_2 and p_x_3, which is how a procedure
            ' with several result sets is given all of them.
            replies(i).TableName = procedure & If(i = 0, "", "_" & (i + 1))
        Next
        ' All replies are handed over in one call, so a procedure's result sets are loaded
        ' together.
        StandIn.Load(replies)
    End Sub

    Private Shared Function Count(text As String, part As String) As Integer
        ' Regex.Escape makes part a literal, so markup such as ">60<" or
        ' "<OffcutLength>1200</OffcutLength>" is counted as written. Matches do not overlap.
        Return System.Text.RegularExpressions.Regex.Matches(text, System.Text.RegularExpressions.Regex.Escape(part)).Count
    End Function

    ''' <summary>The last n procedures the stand-in received.</summary>
    Private Shared Function Last(n As Integer) As String()
        ' Procedures() lists the recorded procedure names oldest first, so the result keeps call
        ' order. If n exceeds the count, Skip gets a negative number and returns the whole list.
        Dim all = StandIn.Procedures()
        Return all.Skip(all.Count - n).ToArray()
    End Function

    ''' <summary>
    ''' Checks the last call of a procedure, per item: "@k=value", "@k~part" (the value holds part),
    ''' "@k^part" (it does not) or "!@k" (not sent).
    ''' </summary>
    Private Shared Sub Was(procedure As String, ParamArray checks() As String)
        ' sent maps parameter names to the values of the most recent call of this procedure only.
        ' Earlier calls of the same procedure are not visible, so a check must follow the call it
        ' concerns, though other procedures may run in between.
        Dim sent = StandIn.Sent(procedure)
        For Each check In checks
            ' Splits at the first '=', '~' or '^'. Parameter names contain none of these, so the
            ' operator is always found before any value text, even when the value holds the same
            ' characters. For a "!@k" check cut is -1.
            Dim cut = check.IndexOfAny({"="c, "~"c, "^"c})
            ' The "!" form is tested first because its cut is -1, and check(cut) would throw for
            ' it.
            If check.StartsWith("!") Then
                Assert.False(sent.ContainsKey(check.Substring(1)), check)
            ElseIf check(cut) = "="c Then
                ' The whole check is compared with the parameter name, '=' and the actual value,
                ' so a failure message shows both strings. A parameter that was not sent throws
                ' KeyNotFoundException rather than failing the assertion.
                Assert.Equal(check, check.Substring(0, cut + 1) & sent(check.Substring(0, cut)))
            ElseIf check(cut) = "~"c Then
                ' Substring test on the sent value. It is used for XML payloads, where only a
                ' fragment such as "<LotID>4<" is pinned down.
                Assert.Contains(check.Substring(cut + 1), sent(check.Substring(0, cut)))
            Else
                ' The parameter must still have been sent, or the lookup throws. This checks that
                ' a column or row was left out of the payload, not that the parameter is absent.
                Assert.DoesNotContain(check.Substring(cut + 1), sent(check.Substring(0, cut)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the plain CRUD a class configures against a held table named after its procedures
    ''' (entity), rows 1 Alpha and 2 Beta. ops: I insert, S search, G get by ID, U update, D delete
    ''' by ID, X delete by DataSet, M import, E export. A wrong procedure name or alias fails here.
    ''' </summary>
    Private Shared Sub RoundTrip(target As Base.BaseBusinessObject, entity As String, ops As String, getAlias As String, searchAlias As String)
        ' Reset starts each run with no held tables and no recorded calls. The prefix derivation
        ' below and the exact procedure lists asserted after some runs depend on that.
        StandIn.Reset()
        ' The key column is the entity name plus "ID". Script and FeedbackScript are both present
        ' because different classes send one or the other as @Script, which later tests check
        ' (s2/s3 against f2/f3).
        Dim columns = entity & "ID,Name,Script,FeedbackScript"
        ' Two held rows, IDs 1 and 2. An insert is therefore expected to return 3, the next ID
        ' after the highest.
        StandIn.Load(StandIn.MakeTable(entity, columns, {1, "Alpha", "s1", "f1"}, {2, "Beta", "s2", "f2"}))
        ' Each compared string starts with the class name, so a failed comparison names the class
        ' under test.
        Dim label = target.GetType().Name & ": "
        ' The inserted row carries ID 0, and the ID actually assigned must come back from Insert.
        ' For an Employee this compares "Employee: 3".
        If ops.Contains("I") Then Assert.Equal(label & "3", label & target.Insert(Data(entity, columns, {0, "Gamma", "s3", "f3"})))
        If ops.Contains("S") Then
            ' The criteria are 10, DBNull and the pattern "Gam*". Only the inserted Gamma row can
            ' match, so the expected count is 1 after an insert and 0 without one.
            Dim found = target.Search({10, DBNull.Value, "Gam*"})
            ' The name of the returned table and its row count are checked together. For Employee
            ' with an insert this is "Employee: Employee1". An empty searchAlias is used only by
            ' classes whose ops leave out S.
            Assert.Equal(label & searchAlias & If(ops.Contains("I"), 1, 0), label & found.Tables(0).TableName & found.Tables(0).Rows.Count)
        End If
        ' GetByID(2) is called twice, once for the table name, which must equal getAlias, and once
        ' for the Name value "Beta".
        If ops.Contains("G") Then Assert.Equal(label & getAlias & "Beta", label & target.GetByID(2).Tables(0).TableName & target.GetByID(2).Tables(0).Rows(0)("Name"))
        If ops.Contains("U") Then target.Update(Data(entity, columns, {2, "Beta2", "s2", "f2"}))
        ' Reading the row back after Update proves the change reached the held table, not only
        ' that the call was made.
        If ops.Contains("U") AndAlso ops.Contains("G") Then Assert.Equal("Beta2", target.GetByID(2).Tables(0).Rows(0)("Name"))
        ' Deletion by ID removes row 1, Alpha.
        If ops.Contains("D") Then target.Delete(1)
        ' CObj makes the call bind to the Delete overload that takes an Object, here the DataSet
        ' holding row 2, rather than the one taking an ID.
        If ops.Contains("X") Then target.Delete(CObj(Data(entity, columns, {2, "Beta2", "s2", "f2"})))
        If ops.Contains("G") AndAlso (ops.Contains("D") OrElse ops.Contains("X")) Then
            ' The digits are the row counts for IDs 1 and 2, 0 if deleted and 1 if not. With ops
            ' "ISGUDX" both are gone, so the expected text is "<label>00".
            Assert.Equal(label & If(ops.Contains("D"), 0, 1) & If(ops.Contains("X"), 0, 1), label & target.GetByID(1).Tables(0).Rows.Count & target.GetByID(2).Tables(0).Rows.Count)
        End If
        ' The procedure prefix is taken from the last call of this run, such as
        ' "p_obj_employee_update". Removing the text after the final underscore gives
        ' "p_obj_employee", to which _import and _export are appended.
        Dim prefix = StandIn.Procedures().Last()
        prefix = prefix.Substring(0, prefix.LastIndexOf("_"c))
        If ops.Contains("M") Then
            ' Status 0 with an empty message is the reply each import call receives.
            Answer(prefix & "_import", T("Status,Message", {0, ""}))
            Dim file = IO.Path.GetTempFileName()
            ' Each record is an element named after getAlias holding a Name. Two records, A then
            ' B, are written inside an <Export> root.
            Dim record = "<" & getAlias & "><Name>{0}</Name></" & getAlias & ">"
            IO.File.WriteAllText(file, "<Export>" & String.Format(record, "A") & String.Format(record, "B") & "</Export>")
            ' Two import calls are expected, one per record. The last @XML holds only record B
            ' wrapped in <Import>, so records are sent one at a time in file order.
            target.Import(file, 1)
            IO.File.Delete(file)
            Assert.Equal({prefix & "_import", prefix & "_import"}, Last(2))
            Was(prefix & "_import", "@XML=<Import>" & String.Format(record, "B") & "</Import>")
        End If
        If ops.Contains("E") Then
            ' The export reply is one row with an Xml column. Export("7") must return text
            ' containing that XML, and the ID goes out as @ID.
            Answer(prefix & "_export", T("Xml", {"<a><b>1</b></a>"}))
            Assert.Contains("<b>1</b>", target.Export("7"))
            Was(prefix & "_export", "@ID=7")
        End If
    End Sub

    <Fact>
    Public Sub Prod01_Employees_CrudImportExport()
        ' Employee runs all eight operations, with the same alias for get and search.
        RoundTrip(New Production.Employee("tester", StandIn.Url), "employee", "ISGUDXME", "Employee", "Employee")
    End Sub

    <Fact>
    Public Sub Prod02_Timesheets_WeekRatesSearchGetUpdate()
        Dim sheets As New Production.EmployeeTimesheet("tester", StandIn.Url)
        ' Only search, get and update are run on timesheets.
        RoundTrip(sheets, "productionemployeetimesheet", "SGU", "EmployeeTimesheet", "EmployeeTimesheet")
        ' The week procedure returns two result sets: the day rows and the total.
        Answer("p_obj_production_employee_timesheet_getbyid", T("Day,Hours", {"Mon", 8.0}, {"Tue", 7.5}), T("Total", {15.5}))
        ' The date goes out in sortable ISO form with a zero time part, as the @StartDate check
        ' below shows.
        Dim week = sheets.GetEmployeeTimeSheet(4, New Date(2026, 12, 14))
        ' The two returned tables are expected to be named WeeklyTimesheet and TotalTime, in that
        ' order.
        Assert.Equal({"WeeklyTimesheet", "TotalTime"}, Names(week))
        Assert.Equal(15.5, week.Tables("TotalTime").Rows(0)("Total"))
        Was("p_obj_production_employee_timesheet_getbyid", "@EmployeeID=4", "@StartDate=2026-12-14T00:00:00")
        ' The week DataSet is serialised into @XML, so a value from the day rows (7.5 hours) must
        ' appear as an element.
        sheets.UpdateEmployeeTimeSheet(week, 4, New Date(2026, 12, 14))
        Was("p_obj_production_employee_timesheet_update", "@EmployeeID=4", "@XML~<Hours>7.5</Hours>")
        ' Hourly rates come from the generic lookup procedure. The employee ID is sent as @p1
        ' under the lookup name EMPLOYEEHOURLYRATE.
        Answer("p_obj_lookup_get_extended", T("LookupID,Rate", {1, 20.0}, {2, 30.0}))
        Assert.Equal(2, sheets.GetEmployeeHourlyRates(4).Tables(0).Rows.Count)
        Was("p_obj_lookup_get_extended", "@lookup_name=EMPLOYEEHOURLYRATE", "@p1=4")
    End Sub

    <Fact>
    Public Sub Prod03_Lotting_GetLotReleaseAndUndo()
        Const P = "p_obj_production_lotting_"
        Dim lotting As New Production.Lotting("tester", StandIn.Url)
        ' Lotting is only searched and read by ID in the generic run.
        RoundTrip(lotting, "productionlotting", "SG", "ProductionLotting", "ProductionLotting")
        ' All three mark procedures are loaded before any is called, since each has its own name.
        Answer(P & "get_unlotted_marks", T("MarkID", {1}, {2}))
        Answer(P & "get_lotted_marks", T("MarkID", {3}))
        Answer(P & "get_released_marks", T("MarkID", {4}))
        ' The True flag is sent as @DisplayInstances=1. The returned set is expected to be named
        ' ContractListing, and its first table holds the two unlotted marks.
        Dim unlotted = lotting.GetUnlottedMarks(9, True)
        Assert.Equal("ContractListing2", unlotted.DataSetName & unlotted.Tables(0).Rows.Count)
        Was(P & "get_unlotted_marks", "@id=9", "@DisplayInstances=1")
        ' The second argument goes out as @StatusID.
        Assert.Equal(3, lotting.GetLottedMarks(9, 2).Tables(0).Rows(0)("MarkID"))
        Was(P & "get_lotted_marks", "@StatusID=2")
        Assert.Equal(4, lotting.GetReleasedMarks(9).Tables(0).Rows(0)("MarkID"))
        Dim mark = New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
        ' A non-empty GUID is sent as its string form and True as @AutoRelease=1. The decimal 2.5
        ' is sent as "2.5".
        lotting.LotMarks(11, 12, 2.5, 13, 14, mark, True)
        Was(P & "lot_marks", "@id=11", "@ContractMarkPhaseID=12", "@QuantityToLot=2.5", "@lotid=13", "@PhaseID=14", "@MarkGUID=" & mark.ToString(), "@AutoRelease=1")
        ' With Guid.Empty and the optional flag left out, neither @MarkGUID nor @AutoRelease is
        ' sent at all.
        lotting.LotMarks(11, 12, 1, 13, 14, Guid.Empty)
        Was(P & "lot_marks", "!@MarkGUID", "!@AutoRelease")
        ' No replies are loaded for these four calls; only their order and two of their parameters
        ' are checked.
        lotting.UnLotMarks("T1")
        lotting.ReleaseMarks("T2")
        lotting.ReleaseAllMarks(9)
        lotting.UnReleaseMarks("T3")
        Assert.Equal({P & "unlot_marks", P & "release_marks", P & "release_all_marks", P & "unrelease_marks"}, Last(4))
        Was(P & "unrelease_marks", "@TransactionID=T3")
        Was(P & "release_all_marks", "@id=9")
    End Sub

    ''' <summary>Runs the four custom-field overrides; each reaches the procedures as InventoryTransfer.</summary>
    Private Shared Sub UserFieldsAsInventoryTransfer(target As Base.BaseBusinessObject)
        ' Both replies have a column and no rows.
        Answer("p_obj_userfield_get", T("String1Label"))
        Answer("p_obj_userfield_data_get", T("String1"))
        Dim fields = target.GetUserFields()
        ' The 40 rows do not come from the empty reply, so the business object is expected to
        ' build them itself.
        Assert.Equal(40, fields.Tables(0).Rows.Count)
        target.UpdateUserFields(fields)
        ' Reads the data for ID 5 and writes the same set straight back, giving two more userfield
        ' calls.
        target.UpdateUserFieldData(5, target.GetUserFieldData(5))
        ' Commands() gives one XML node per recorded call. The query keeps calls whose procedure
        ' name starts with p_obj_userfield and reads their @SystemObjectName. Any userfield call
        ' made since the last Reset would be counted too.
        Dim objects = StandIn.Commands().Where(Function(c) c.SelectSingleNode("Procedure/@Name").Value.StartsWith("p_obj_userfield")).
            Select(Function(c) c.SelectSingleNode("Parameter[@Name='@SystemObjectName']/@Value").Value)
        ' Exactly four calls, get fields, update fields, get data and update data, must each name
        ' InventoryTransfer whatever class ran them.
        Assert.Equal({"InventoryTransfer", "InventoryTransfer", "InventoryTransfer", "InventoryTransfer"}, objects)
    End Sub

    <Fact>
    Public Sub Prod04_Assembly_CrudMarksLinesAndUserFields()
        Dim assembly As New Production.ProductionAssembly("tester", StandIn.Url)
        ' Assembly uses different aliases: ItemInventoryProduction for get and
        ' ItemInventoryTransfer for search.
        RoundTrip(assembly, "productionassembly", "ISGUDX", "ItemInventoryProduction", "ItemInventoryTransfer")
        Answer("p_obj_production_assembly_get_marks", T("MarkID", {1}, {2}))
        Answer("p_obj_production_assembly_get_locations", T("ItemLocationID", {5}))
        Answer("p_obj_production_assembly_get_lines", T("TransactionLineID", {7}))
        Answer("p_obj_production_assembly_completed_contract_inventory", T("ItemInventoryID", {8}))
        ' Only the lot is named. LocationID and phaseid are then expected as -1.
        Assert.Equal(2, assembly.GetMarks(3, pintLotID:=6).Tables(0).Rows.Count)
        Was("p_obj_production_assembly_get_marks", "@id=3", "@LocationID=-1", "@phaseid=-1", "@lotid=6")
        Assert.Equal(5, assembly.GetLocations(3).Tables(0).Rows(0)("ItemLocationID"))
        Assert.Equal(7, assembly.GetAssemblyLines(20).Tables(0).Rows(0)("TransactionLineID"))
        Assert.Equal(8, assembly.GetCompletedContractListingInventory(30).Tables(0).Rows(0)("ItemInventoryID"))
        Was("p_obj_production_assembly_completed_contract_inventory", "@id=30", "@DisplayInstances=0")
        ' The DBNull after the yard reference leaves @TrackingNumber unsent, while the IDs around
        ' it still go out.
        assembly.AddMarkToAssemble(20, 1, 2, 5, 6, "Y1", DBNull.Value, 3, 4, 9)
        Was("p_obj_production_assembly_mark_add", "@id=20", "@markid=1", "@Quantity=2", "@Sourcelocationid=5", "@ItemLocationID=6", "@YardReference=Y1",
            "@ItemClassificationID=3", "@ContractMarkPhaseLotID=4", "@CostCodeID=9", "!@TrackingNumber")
        ' The second argument goes out as @ItemInventoryTrackingGuidID.
        assembly.DeleteMarkToAssemble(7, 70)
        Was("p_obj_production_assembly_mark_delete", "@id=7", "@ItemInventoryTrackingGuidID=70")
        UserFieldsAsInventoryTransfer(assembly)
        ' The user-field calls, which report InventoryTransfer, must not change the table name
        ' GetByID gives.
        Assert.Equal("ItemInventoryProduction", assembly.GetByID(3).Tables(0).TableName)
    End Sub

    <Fact>
    Public Sub Prod05_Cutting_CrudInventoryPlansLinesAndUserFields()
        Const P = "p_obj_production_cutting_"
        Dim cutting As New Production.ProductionCutting("tester", StandIn.Url)
        ' G is left out because this class's GetByID needs the related result sets loaded below,
        ' which the held table cannot supply. The empty getAlias is never read without G or M.
        RoundTrip(cutting, "productioncutting", "ISUDX", "", "ItemInventoryTransfer")
        Answer("p_obj_Production_Cutting_getbyid", T("ID", {1}), T("F", {1}), T("TransactionLineID", {10}, {11}), T("F", {1}), T("TransactionLineID", {12}),
               T("F", {1}), T("WeldedBarTransActionLineID,Length", {10, 500.0}, {10, 700.0}))
        Assert.Equal(2, cutting.GetByID(1).Tables("ItemInventoryOut").Rows(0).GetChildRows("WeldedBar").Length)
        Answer(P & "inventory_search", T("ItemInventoryID", {1}, {2}))
        ' A row limit of 0 is expected to go out as @rows=1000. The enum value Free goes out as
        ' @p7=2, and no eleventh argument means no @p8.
        Dim found = cutting.SearchInventory(0, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Free, 1)
        Assert.Equal("WorkShopInventory2", found.DataSetName & found.Tables(0).Rows.Count)
        ' The @p numbers do not follow argument order: 7 and "Y" become @p1 and @p2, while 6 and
        ' "UB" become @p3 and @p4.
        Was(P & "inventory_search", "@rows=1000", "@id=5", "@p1=7", "@p2=Y", "@p3=6", "@p4=UB", "@p5=8", "@p6=9", "@p7=2", "!@p8")
        ' A non-zero row limit (50) is sent unchanged, and the optional eleventh argument appears
        ' as @p8.
        cutting.SearchInventory(50, 5, 6, "UB", 7, "Y", 8, 9, Production.ProductionCutting.enuItemsToInclude.Both, 1, 3)
        Was(P & "inventory_search", "@rows=50", "@p8=3")
        Answer("p_obj_ItemReservation_Getcuts", T("Cut", {1}, {2}))
        Assert.Equal(2, cutting.GetItemCuts(4, 5).Tables(0).Rows.Count)
        Was("p_obj_ItemReservation_Getcuts", "@ItemReservationID=4", "@ItemID=5")
        ' No reply is loaded for this procedure, yet the DataSet name WorkShopInventory is still
        ' expected. Only the ItemID, ContractID and PhaseID arguments are checked.
        Assert.Equal("WorkShopInventory", cutting.GetComponentMarks(5, 4, 8, 9).DataSetName)
        Was(P & "getmarksforcut", "@ItemID=5", "@ContractID=8", "@PhaseID=9")
        cutting.GetBatchCutPlans(8, 9, 10, 11)
        ' FacilityID is optional and, when it is left out, it is not sent.
        Was(P & "getbatchcutplan", "@BatchID=10", "!@FacilityID")
        cutting.GetBatchCutPlans(8, 9, 10, 11, 2)
        Was(P & "getbatchcutplan", "@FacilityID=2")
        cutting.GetNotForProcurementPlans(8, 9, 11)
        Was(P & "getnotforprocurementplan", "@LotID=11")
        cutting.GetCompletedContractListingInventory(30, True)
        Was(P & "completed_contract_inventory", "@DisplayInstances=1")
        ' The allocation table is serialised into @XML of cuttingplan_add, with the transaction ID
        ' sent separately.
        cutting.GetCuttingPlanInventory(20, Data("Allocation", "CuttingPlanID", {3}))
        Was(P & "cuttingplan_add", "@TransactionID=20", "@XML~<CuttingPlanID>3</CuttingPlanID>")
        cutting.Deleteline(21)
        Was(P & "line_delete", "@id=21")
        cutting.AddCutline(22, 1)
        cutting.AddMarkline(23, 24, 1.5)
        cutting.AddInventoryline(20, 25, 2, 26)
        ' Was reads the most recent call per procedure, so the three adds can be checked after all
        ' of them have run.
        Was(P & "line_add", "@id=22", "@LineType=1")
        Was(P & "markitem_add", "@id=23", "@ContractMarkPhaseLotItemID=24", "@Quantity=1.5")
        Was(P & "inventory_add", "@id=25", "@TransactionID=20", "@Quantity=2", "@ItemInventoryTrackingGuidID=26")
        ' Cutting reports its custom fields as InventoryTransfer too.
        UserFieldsAsInventoryTransfer(cutting)
    End Sub

    ''' <summary>Console rows as GetProcesses names them: the second has no quantity ID and no cutting plan.</summary>
    Private Shared Function ConsoleRows(table As String) As DataSet
        ' The first row has quantity ID 1, cutting plan 60 and link 60. The second has no quantity
        ' ID, no cutting plan and bundle 7. Extra is a column the procedures do not know, so its
        ' presence in a payload shows whether unknown columns were stripped.
        Return Data(table, "ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,CuttingPlanID,TransactionID,ContractBundleID,QuantityAtProcess,WIPBatch,LinkID,Extra",
                    {1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 2, "W1", 60, "x"},
                    {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 3, "W2", DBNull.Value, "y"})
    End Function

    Private Shared Function Employees() As DataSet
        ' Employees are keyed by LookupID 1 and 2. Several console calls take an employee ID after
        ' this set, and the tests check which rows reach @Employees.
        Return Data("Employee", "LookupID,Name", {1, "Ann"}, {2, "Bob"})
    End Function

    ''' <summary>A move procedure's answer: one allocation, the listing's item instances (all ticked).</summary>
    Private Shared Sub AnswerMoveData(procedure As String, ParamArray listing()() As Object)
        ' The first reply table is one allocation, 100, with offcut sizes. For the listing, each
        ' given row of 11 values gets the allocation ID in front and Complete True at the end,
        ' matching the 13 columns.
        Answer(procedure, T("NestingResultAllocationID,OffcutLength,OffcutWidth,OffcutArea,OffcutDXF", {100, 1200.0, 50.0, 6.0, "d.dxf"}),
               T("NestingResultAllocationID,ProductionWorkOrderProcessQuantityID,ProductionWorkOrderProcessID,ItemLocationID,ProductionWorkstationID,MarkID,LotID,ProcessType,CuttingPlanID,TransactionID,ContractBundleID,WIPStatus,Complete",
                 listing.Select(Function(row) New Object() {100}.Concat(row).Concat(New Object() {True}).ToArray()).ToArray()))
    End Sub

    ''' <summary>Three instances: by quantity ID 1, and twice by the whole key of the second console row (the last at WIP status 2).</summary>
    Private Shared Sub AnswerThreeInstances(procedure As String)
        ' The first instance matches console row one by quantity ID 1. The other two carry console
        ' row two's full key, with null quantity ID, cutting plan null and bundle 7, at WIP status
        ' 1 and 2.
        AnswerMoveData(procedure, {1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 1}, {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 1},
                       {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 2})
    End Sub

    <Fact>
    Public Sub Prod06_Console_GetActOnMoveAndExchangeBars()
        Const P = "p_obj_production_console_"
        Dim console As New Production.ProductionConsole("tester", StandIn.Url)
        ' Without a RoundTrip, this test has to Reset itself.
        StandIn.Reset()
        ' The console rows double as the reply; Answer detaches that table from ConsoleRows'
        ' DataSet first.
        Answer(P & "getprocesses", ConsoleRows("t").Tables(0), T("Total", {5}))
        ' Both trailing booleans are True. The totals result set is kept and named Totals, which
        ' the last test contrasts with the False case.
        Dim processes = console.GetProcesses(1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, True, True, Employees(), 2, 12)
        Assert.Equal({"ProductionConsoleProcess", "Totals"}, Names(processes))
        ' Passing 2 after the employee set sends only LookupID 2. Employee 1 must be absent from
        ' @Employees.
        Was(P & "getprocesses", "@ProcessView=1", "@WorkOrderTypeID=2", "@ProductionWorkStationID=11", "@LocationFacilityID=12", "@ReturnTotals=1",
            "@Employees~<LookupID>2</LookupID>", "@Employees^<LookupID>1</LookupID>")
        ' The timestamp is sent in ISO form with seconds, and this call sends Ann's Name element
        ' as well as her ID.
        console.StartProcesses(processes, Employees(), 1, False, 2, New DateTime(2026, 12, 15, 9, 0, 0))
        Was(P & "action_processes", "@ModificationType=1", "@ActionTimeStamp=2026-12-15T09:00:00", "@Employees~<Name>Ann</Name>")
        ' With 0 as the employee argument, no LookupID is sent. Extra still reaches @xml, so this
        ' call does not strip unknown columns.
        console.CancelProcesses(processes, Employees(), 0)
        Was(P & "action_processes", "@ModificationType=2", "@Employees^LookupID", "@xml~<Extra>x</Extra>")
        ' No new reply is loaded. The getprocesses reply is reused under ProcessView 3, with the
        ' rows as @xml, and the first table is expected to be named BatchTotals.
        Assert.Equal("BatchTotals", console.GetBatchTotals(processes, Employees(), 0, 3).Tables(0).TableName)
        Was(P & "getprocesses", "@ProcessView=3", "@xml~<Extra>x</Extra>")
        Answer(P & "get_inventory_items", T("ItemInventoryID", {1}))
        ' Three plan rows cover two cutting plans, 60 twice and 61 once.
        Assert.Equal("ProductionConsoleExchangeBarSelect", console.GetItemInventoryList(Data("Plan", "cuttingPlanID,Bar", {60, 1}, {60, 2}, {61, 3})).Tables(0).TableName)
        Dim sent = StandIn.Sent(P & "get_inventory_items")("@xml")
        ' Each plan appears once and Bar not at all. The rows are reduced to distinct cutting plan
        ' IDs before being sent.
        Assert.Equal({1, 1, 0}, {Count(sent, ">60<"), Count(sent, ">61<"), Count(sent, "Bar")})

        ' Unnamed options take their defaults: MoveToQuantity -1 and EmployeeID 0, with no
        ' LocationFacilityID.
        console.MoveProcesses(processes, ContractID:=3, MovedOn:="Bay 2")
        Was(P & "move_processes", "@ContractID=3", "@MoveToQuantity=-1", "@EmployeeID=0", "@MovedOn=Bay 2", "!@LocationFacilityID", "@xml^<Extra>")
        ' Extra was left out of the payload, but the caller's table still has it, so the column
        ' was stripped from a copy.
        Assert.True(processes.Tables(0).Columns.Contains("Extra"))
        ' StopProcesses sends Bob's ID without his Name, and the batch flag as 1.
        console.StopProcesses(processes, 2, 3, 4, 5, 6, 7, 8, 9, 10, True, 1, "", False, Employees(), 2)
        Was(P & "action_processes", "@ModificationType=3", "@BatchProcess=1", "!@MovedOn", "@Employees^Bob", "@Employees~<LookupID>2</LookupID>", "@xml^<Extra>")
        ' Unlike MoveProcesses, StopProcesses removes Extra from the caller's own table.
        Assert.False(processes.Tables(0).Columns.Contains("Extra"))

        ' The three instances are loaded for getprocesses_tomove.
        AnswerThreeInstances(P & "getprocesses_tomove")
        Dim moves = console.GetProcessesToMoveWithOffcuts(ConsoleRows("ProductionConsoleProcess"), Employees(), 0, True)
        ' The rows are sent as ProductionMoveProcess elements without the WIPBatch column.
        Was(P & "getprocesses_tomove", "@xml~<ProductionMoveProcess>", "@xml^WIPBatch")
        Dim listing = moves.Tables("NestingResultItemListing").Rows.Cast(Of DataRow)
        ' WIPBatch is copied from the matching console row: W1 by quantity ID for the first
        ' instance, and W2 by whole key for the other two.
        Assert.Equal({"W1", "W2", "W2"}, listing.Select(Function(r) r("WIPBatch").ToString()))
        ' Matched instances are expected to become Complete True at WIP status 1 and False at
        ' status 2, so the third is False.
        Assert.Equal({True, True, False}, listing.Select(Function(r) CBool(r("Complete"))))
        ' The listing rows are expected to be related to allocation 100 through ItemSource, which
        ' gives three children.
        Assert.Equal(3, moves.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource").Length)
        ' The facility 4 and "Bay 3" arguments are sent. Allocation columns are merged into the
        ' listing rows, not sent as their own element.
        console.StopProcessesWithOffcuts(moves, 2, 3, 4, 5, 6, 7, 8, 9, 10, "Bay 3", Employees(), 0, 4)
        Was(P & "action_processes", "@ModificationType=3", "@DisplayInstances=1", "@LocationFacilityID=4", "@MovedOn=Bay 3",
            "@xml~<Complete>false</Complete>", "@xml^NestingResultAllocation>")
        ' The offcut length of the single allocation is copied onto each of the three listing
        ' rows, hence three matches.
        Assert.Equal(3, Count(StandIn.Sent(P & "action_processes")("@xml"), "<OffcutLength>1200</OffcutLength>"))
        ' Only the employee is named. It is sent as @EmployeeID=5.
        console.MoveProcessesWithOffcuts(moves, pintEmployeeID:=5)
        Was(P & "move_processes", "@EmployeeID=5")
        ' Only the two complete listing rows become ProductionConsoleProcess elements.
        Assert.Equal(2, Count(StandIn.Sent(P & "move_processes")("@xml"), "<ProductionConsoleProcess>"))
        ' The caller's listing keeps all three rows.
        Assert.Equal(3, moves.Tables("NestingResultItemListing").Rows.Count)

        ' The reply has two result sets: bars to cut, with actual bar details and Length, and one
        ' alternate bar, 8.
        Answer(P & "getbars_tocut",
               T("NestingResultAllocationID,ItemInventoryTrackingGuidID,ActualItemInventoryTrackingGuidID,ActualCastReference,SwapBarLocations,Length", {100, 5, 6, "C1", True, 6000.0}),
               T("ItemInventoryTrackingGuidID", {8}))
        Dim bars = console.GetBarsToBeCut(ConsoleRows("ProductionConsoleProcess"))
        ' The two tables are expected to be named BarsToCut and AlternateBars.
        Assert.Equal({"BarsToCut", "AlternateBars"}, Names(bars))
        ' This procedure takes @XML with capitals. Extra is stripped from the console rows before
        ' sending.
        Was(P & "getbars_tocut", "@XML~<ProductionMoveProcess>", "@XML^<Extra>")
        console.UpdateBarsToCut(bars)
        ' Only the actual-bar columns go out. Length and anything from the alternate bar table,
        ' such as 8, stay out.
        Was(P & "updatebars_tocut", "@XML~<ActualCastReference>C1<", "@XML~<ActualItemInventoryTrackingGuidID>6<", "@XML^Length", "@XML^>8<")
        console.ExchangeBarsToCut(bars)
        ' The exchange sends the swap flag as the XML boolean "true", again without Length.
        Was(P & "exchangebars_tocut", "@XML~<SwapBarLocations>true</SwapBarLocations>", "@XML^Length")
        Answer(P & "offcuts_tocut", T("ItemInventoryID", {9}))
        Assert.Equal("Inventory", console.GetOffcuts(bars).Tables(0).TableName)
        ' Offcuts are asked for by allocation ID alone. No tracking GUID columns are sent.
        Was(P & "offcuts_tocut", "@XML~<NestingResultAllocationID>100<", "@XML^Tracking")
        ' The three bar calls are expected to leave the AlternateBars table in place.
        Assert.True(bars.Tables.Contains("AlternateBars"))
    End Sub

    <Fact>
    Public Sub Prod07_Control_ProcessesMovesCamAndTaskInstances()
        Const P = "p_obj_production_control_"
        Dim control As New Production.ProductionControl("tester", StandIn.Url)
        ' Production control takes only the GetByID step of the generic run.
        RoundTrip(control, "productioncontrol", "G", "ProductionControl", "")
        ' Move history is held as its own table. A search for "Ba*" matches only "Back".
        StandIn.Load(StandIn.MakeTable("productioncontrolmovehistory", "productioncontrolmovehistoryID,Name", {1, "Moved"}, {2, "Back"}))
        ' The pattern goes out as @name.
        Assert.Equal(1, control.SearchProductionProcessMoveHistory({10, DBNull.Value, "Ba*"}).Tables(0).Rows.Count)
        Was(P & "move_history_search", "@name=Ba*")

        ' Three result sets are loaded for the named-argument call below.
        Answer(P & "getprocesses", Tables(3))
        Assert.Equal({"ProductionControlProcess", "ProductionControlStages", "ProcessTotals"}, Names(control.GetProcesses(2, ContractID:=5, DiplayClosedWorkOrders:=True)))
        ' ContractID is sent, LotID defaults to -1, and the closed-orders flag goes out as
        ' @Status=1.
        Was(P & "getprocesses", "@FilterBy=2", "@ContractID=5", "@LotID=-1", "@Status=1")
        Answer(P & "getprocesses1", Tables(3))
        ' GetProcesses1 is expected to fill in @MaximumRows 1000 and @LocationFacility -1 when
        ' they are not given.
        Assert.Equal("ProcessTotals", control.GetProcesses1(ContractBatchID:=4, DisplayInstances:=True).Tables(2).TableName)
        Was(P & "getprocesses1", "@ContractBatchID=4", "@DisplayInstances=1", "@MaximumRows=1000", "@LocationFacility=-1")

        ' Two selected processes, 10 and 11. Most calls below serialise them into @XML.
        Dim selection = Data("ProductionControlProcess", "ProductionWorkOrderProcessID", {10}, {11})
        Answer(P & "getprocesses_tomove", Tables(6))
        Assert.Equal({"ProductionControlProcess", "ItemLocation", "ItemInventoryTransaction", "ProductionWorkStation", "ProductionWorkOrderProcesses", "ProductionProcessSequence"},
                     Names(control.GetProcessesToMove(selection, False)))
        ' False goes out as @MoveForwards=0. The later element, 11, confirms every selected row is
        ' sent.
        Was(P & "getprocesses_tomove", "@MoveForwards=0", "@XML~<ProductionWorkOrderProcessID>11<")
        Answer(P & "processes_move", Tables(2))
        ' The default move keeps both result sets and leaves @MovedOn unsent.
        Assert.Equal(2, control.ProcessesMove(selection).Tables.Count)
        Was(P & "processes_move", "!@MovedOn")
        Answer(P & "processes_move", Tables(3))
        ' With completion requested the three result sets get names, and each option becomes a
        ' parameter. DeleteHistory 0 and CompleteDocuments 1 are expected as defaults.
        Assert.Equal({"Transaction", "ShippingDocuments", "RecieveFromWorkOrder"}, Names(control.ProcessesMove(selection, blnComplete:=True, EmployeeID:=7, MovedOn:="Bay 1")))
        Was(P & "processes_move", "@MoveForwards=1", "@Complete=1", "@EmployeeID=7", "@MovedOn=Bay 1", "@DeleteHistory=0", "@CompleteDocuments=1")
        Answer(P & "processes_move_get_processes", Tables(1))
        ' This procedure's single result set keeps the name "Table".
        Assert.Equal("Table", control.GetProcessesToMoveProcesses(10, False).Tables(0).TableName)
        Was(P & "processes_move_get_processes", "@id=10", "@MoveForwards=0")

        ' Workstations have OutputID 1 and 2. Both alternates, Saw 2 and Saw 3, point at OutputID
        ' 1, and a third set holds settings.
        Answer(P & "processes_send_cam_details", T("OutputID,Name", {1, "Saw"}, {2, "Drill"}), T("OutputID,Name", {1, "Saw 2"}, {1, "Saw 3"}), T("Setting", {"x"}))
        Dim cam = control.ProductionControlProcessSendCAMDetails(selection)
        Assert.Equal({"Workstations", "AlternateWorkstations", "FenicePlusSettings"}, Names(cam))
        ' Rows.Find needs a primary key, so Workstations is expected to be keyed on OutputID and
        ' related to AlternateWorkstations, giving two children for 1.
        Assert.Equal(2, cam.Tables("Workstations").Rows.Find(1).GetChildRows("AlternateWorkstations").Length)
        ' A TableType column is expected on both tables, 1 for Workstations and 2 for
        ' AlternateWorkstations.
        Assert.Equal({1, 2}, {CInt(cam.Tables(0).Rows(0)("TableType")), CInt(cam.Tables(1).Rows(0)("TableType"))})
        ' @ClientPath must contain the platform's directory separator.
        Was(P & "processes_send_cam_details", "@ClientPath~" & IO.Path.DirectorySeparatorChar)
        control.ClearSessionCAM("S-1")
        ' The procedure name is spelled as the business object sends it.
        Was(P & "processes_cleare_session_cam", "@SessionGUID=S-1")
        Answer(P & "processes_get_nested_bar_data", Tables(2))
        Assert.Equal({"InventoryItem", "MarkItem"}, Names(control.ProductionControlGetDSTVPlusData(selection)))
        Answer("p_obj_ContractItemCAM_getXML", Tables(1))
        Assert.Single(control.GetCAMXML(selection).Tables)
        Answer(P & "getdxf", Tables(1))
        Assert.Single(control.GetDXF(selection).Tables)
        ' GetDXF sends the selection as @XML like the move calls.
        Was(P & "getdxf", "@XML~<ProductionWorkOrderProcessID>11<")
        Answer("p_obj_production_get_workloaded_data", Tables(3))
        ' Named 3 goes out as @ContractBatchID, and the three result sets are named Stages,
        ' Processes and Workstations.
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(control.GetProductionWorkLoadedData(ContractBatchID:=3)))
        Was("p_obj_production_get_workloaded_data", "@ContractBatchID=3")
        ' The three numbers go out as @ProductionProcessID, @AfterProductionProcessID and
        ' @BatchOption.
        control.ProductionControlBatchUpdate(selection, 5, 6, 2)
        Was(P & "batch_update", "@ProductionProcessID=5", "@AfterProductionProcessID=6", "@BatchOption=2")

        ' The console rows are reshaped for control: CuttingPlanID is dropped, and the workstation
        ' column is renamed with a capital S.
        Dim offcutInput = ConsoleRows("ProductionControlProcess")
        offcutInput.Tables(0).Columns.Remove("CuttingPlanID")
        offcutInput.Tables(0).Columns("ProductionWorkstationID").ColumnName = "ProductionWorkStationID"
        AnswerThreeInstances(P & "getprocesses_tomove_with_offcuts")
        Dim moves = control.GetProcessesToMoveWithOffcuts(offcutInput)
        ' The only 60 left in the rows is the first row's LinkID, so the expected CuttingPlanID
        ' element must be built from it. The workstation element has the lower-case spelling, and
        ' LinkID and WIPBatch are absent.
        Was(P & "getprocesses_tomove_with_offcuts", "@xml~<CuttingPlanID>60</CuttingPlanID>", "@xml~<ProductionWorkstationID>30<", "@xml^LinkID", "@xml^WIPBatch")
        ' LinkID remains on the caller's table, so the renaming and dropping act on what is sent.
        Assert.True(offcutInput.Tables(0).Columns.Contains("LinkID"))
        Assert.Equal(3, moves.Tables("NestingResultAllocation").Rows(0).GetChildRows("ItemSource").Length)
        ' Marking the third instance incomplete should drop it from the move.
        moves.Tables("NestingResultItemListing").Rows(2)("Complete") = False
        control.MoveProcessesWithOffcuts(moves, ContractID:=5, pintEmployeeID:=7)
        Was(P & "move_processes_with_offcuts", "@ContractID=5", "@EmployeeID=7", "@xml^Complete")
        Dim sent = StandIn.Sent(P & "move_processes_with_offcuts")("@xml")
        ' Two complete rows give two process elements, and the allocation's DXF file is carried on
        ' each of them. Complete itself is not sent.
        Assert.Equal({2, 2}, {Count(sent, "<ProductionControlProcess>"), Count(sent, "<OffcutDXF>d.dxf</OffcutDXF>")})

        ' 23 result sets are loaded. The first is replaced by task instances 1 and 2, complete and
        ' not complete.
        Dim instances = Tables(23)
        instances(0) = T("ProductionRequiredTaskInstanceID,Complete", {1, True}, {2, False})
        Answer(P & "get_tracked_taskinstances", instances)
        Dim tracked = control.GetTrackedRequiredTaskInstances(selection, 2)
        ' Only the first and last names are checked: the instance table and Employee.
        Assert.Equal({"ProductionWorkOrderProcessQuantityRequiredTaskInstance", "Employee"}, {tracked.Tables(0).TableName, tracked.Tables(22).TableName})
        ' LaunchMode is sent, and the InstancesOnly flag is not.
        Was(P & "get_tracked_taskinstances", "@LaunchMode=2", "!@InstancesOnly")
        ' Instance 2 is incomplete, so an outstanding instance is reported. The call asks with
        ' @InstancesOnly=1.
        Assert.True(control.CheckForOutstandingTaskInstances(selection, 2))
        Was(P & "get_tracked_taskinstances", "@InstancesOnly=1")
        control.UpdateTrackedRequiredTaskInstances(tracked)
        ' The tracked set is sent back as XML, with the incomplete flag as "false".
        Was(P & "update_tracked_taskinstances", "@XML~<Complete>false</Complete>")
    End Sub

    <Fact>
    Public Sub Prod08_Containers_CrudAddAndRemoveContents()
        Const P = "p_obj_productioncontainer_"
        Dim containers As New Production.ProductionContainer("tester", StandIn.Url)
        ' Containers skip the generic GetByID, whose relations are tested next.
        RoundTrip(containers, "productioncontainer", "ISUDX", "", "ProductionContainer")
        ' Six result sets. Container item 10 links to movement items 20 and 21, and package rows
        ' link to movement item 20 twice and to 99, which has no parent.
        Answer(P & "getbyid", T("ProductionContainerID", {1}), T("F", {1}), T("ProductionContainerItemID", {10}, {11}), T("F", {1}),
               T("ProductionContainerItemID,ProductionProposedMovementItemID", {10, 20}, {10, 21}), T("ProductionProposedMovementItemID,Qty", {20, 1}, {20, 2}, {99, 3}))
        Dim got = containers.GetByID(1)
        ' Expected names include _Meta tables for the container and its items.
        Assert.Equal({"ProductionContainer", "ProductionContainer_Meta", "ProductionContainerItem", "ProductionContainerItem_Meta", "MovementPackageItem", "ProductionPackageItem"}, Names(got))
        ' Item 10 has two movement children, and movement item 20 has two package children. The
        ' row for 99 must not stop the relations from being built.
        Dim movementItems = got.Tables("ProductionContainerItem").Rows(0).GetChildRows("MovementPackage")
        Assert.Equal({2, 2}, {movementItems.Length, movementItems(0).GetChildRows("ProductionPackage").Length})

        Dim orders = Data("WorkOrder", "ProductionWorkOrderID", {1}, {2})
        Answer(P & "getprocesses_toadd", Tables(4))
        ' The DisplayInstance property, not an argument, drives @DisplayInstances of the next
        ' call.
        containers.DisplayInstance = True
        Assert.Equal({"ProductionContainerItem", "ProductionContainers", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnContainers"}, Names(containers.GetProcessesToAdd(orders)))
        Was(P & "getprocesses_toadd", "@DisplayInstances=1", "@xml~<ProductionWorkOrderID>2<")
        Answer(P & "getpackages_toadd", Tables(3))
        Assert.Equal({"ProductionContainerPackage", "ProductionContainers", "InvalidPackageContainers"}, Names(containers.GetPackagesToAdd(orders)))
        Answer(P & "getmovements_toadd", Tables(3))
        Assert.Equal({"ProductionContainerMovement", "ProductionContainers", "InvalidMovementContainers"}, Names(containers.GetMovementsToAdd(orders)))
        Answer(P & "items_get", Tables(1))
        ' Here the flag is an argument, and False goes out as 0.
        Assert.Equal("ProductionContainerItem", containers.GetContainerItems(orders, False).Tables(0).TableName)
        Was(P & "items_get", "@DisplayInstances=0")
        containers.AddContainerItems(orders)
        containers.AddContainerPackages(orders)
        containers.AddContainerMovements(orders)
        containers.DeleteContainerItems(orders)
        ' The four write calls have no replies and are checked by order only.
        Assert.Equal({P & "items_add", P & "packages_add", P & "movements_add", P & "delete_items"}, Last(4))
        Was(P & "delete_items", "@xml~<ProductionWorkOrderID>2<")
    End Sub

    <Fact>
    Public Sub Prod09_Packages_CrudAddAndRemoveItems()
        Dim packages As New Production.ProductionPackage("tester", StandIn.Url)
        ' Packages run the full generic set except import and export.
        RoundTrip(packages, "productionpackage", "ISGUDX", "ProductionPackage", "ProductionPackage")
        Dim orders = Data("WorkOrder", "ProductionWorkOrderID", {1}, {2})
        Answer("p_obj_productionpackage_getprocesses_toadd", Tables(4))
        Assert.Equal({"ProductionPackageItem", "ProductionPackages", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnPackages"}, Names(packages.GetProcessesToAdd(orders)))
        ' Unlike containers, packages send no @DisplayInstances when asking for processes to add.
        Was("p_obj_productionpackage_getprocesses_toadd", "!@DisplayInstances")
        Answer("p_obj_productionpackage_items_get", Tables(1))
        Assert.Equal("ProductionPackageItem", packages.GetPackageItems(orders, True).Tables(0).TableName)
        Was("p_obj_productionpackage_items_get", "@DisplayInstances=1")
        packages.AddPackageItems(orders)
        Was("p_obj_productionpackage_items_add", "@xml~<ProductionWorkOrderID>2<")
        packages.DeletePackageItems(orders, True)
        ' True goes out as @Remove=1, and the whole order set goes as @xml.
        Was("p_obj_productionpackage_delete_items", "@Remove=1", "@xml~<ProductionWorkOrderID>1<")
    End Sub

    <Fact>
    Public Sub Prod10_ProposedMovements_CrudItemsPackagesAndReports()
        Const P = "p_obj_production_proposed_movement_"
        Dim movements As New Production.ProductionProposedMovement("tester", StandIn.Url)
        ' Proposed movements skip the generic GetByID, whose five result sets are loaded below.
        RoundTrip(movements, "productionproposedmovement", "ISUDX", "", "ProductionProposedMovement")
        ' Movement item 21 owns both package rows.
        Answer(P & "getbyid", T("ProductionProposedMovementID", {1}), T("F", {1}), T("ProductionProposedMovementItemID", {20}, {21}), T("F", {1}),
               T("ProductionProposedMovementItemID,Qty", {21, 1}, {21, 2}))
        Dim got = movements.GetByID(1)
        Assert.Equal("ProductionPackageItem", got.Tables(4).TableName)
        ' The second movement item row, 21, has the two package children, and the fifth table is
        ' named ProductionPackageItem.
        Assert.Equal(2, got.Tables("ProductionProposedMovementItem").Rows(1).GetChildRows("ProductionPackage").Length)

        Dim items = Data("Item", "ProductionProposedMovementItemID", {20}, {21})
        Answer(P & "items_get", Tables(1))
        Assert.Equal("ProductionProposedMovementItem", movements.GetMovementItems(items, True).Tables(0).TableName)
        Answer(P & "getprocesses_toadd", Tables(4))
        Assert.Equal({"ProductionProposedMovementItem", "ProductionProposedMovementDocuments", "ProductionWorkOrderProcesses", "ProductionWorkOrderProcessesOnDocuments"}, Names(movements.GetProcessesToAdd(items)))
        Answer(P & "getpackages_toadd", Tables(3))
        Assert.Equal({"ProductionProposedMovementPackage", "ProductionProposedMovementDocuments", "InvalidPackageDocuments"}, Names(movements.GetPackagesToAdd(items)))
        movements.AddMovementItems(items)
        movements.AddMovementPackages(items)
        movements.BatchUpdate(items)
        ' BatchUpdate uses a differently cased procedure name from the other movement calls.
        Assert.Equal({P & "items_add", P & "packages_add", "p_obj_Production_Proposed_Movement_BatchUpdate"}, Last(3))
        movements.DeleteMovementItems(items)
        ' Without the optional flag, @Remove is not sent at all.
        Was(P & "delete_items", "!@Remove", "@xml~<ProductionProposedMovementItemID>21<")
        movements.DeleteMovementItems(items, False)
        ' An explicit False is sent as @Remove=0.
        Was(P & "delete_items", "@Remove=0")
        Answer(P & "get_reports_by_id", Tables(1))
        Answer(P & "get_reports_by_pwocid", Tables(1))
        ' The reports by ID and by work order contract are both expected to be named
        ' ProposedMovementReport.
        Assert.Equal("ProposedMovementReport", movements.GetReportsByID(1).Tables(0).TableName)
        Assert.Equal("ProposedMovementReport", movements.GetReportsByProductionWorkOrderContractID(5).Tables(0).TableName)
        Was(P & "get_reports_by_pwocid", "@ProductionWorkOrderContractID=5")
    End Sub

    <Fact>
    Public Sub Prod11_IssueToWorkOrders_MarksItemsTemplatesAndRules()
        Const P = "p_obj_production_contract_work_order_"
        Dim issue As New Production.ProductionContractWorkOrder("tester", StandIn.Url)
        ' The contract work order only takes search and get in the generic run.
        RoundTrip(issue, "productioncontractworkorder", "SG", "ProductionContractWorkOrder", "ProductionContractWorkOrder")
        ' Resetting again makes the key lists below come only from calls in this test.
        StandIn.Reset()
        Answer(P & "get_mark_items", Tables(3))
        ' Ten filter slots, some Nothing and some empty strings.
        Dim filters As New List(Of Object) From {1, Nothing, 3, Nothing, "", 6, "PL10", "", 9, 10}
        Assert.Equal({"UnIssuedMarkItems", "IssuedMarkItems", "MarkItemCount"}, Names(issue.GetMarkItems(5, True, filters)))
        ' The key list is compared in order. Only the six filled slots are sent, so Nothing and ""
        ' are both omitted.
        Assert.Equal({"@username", "@id", "@DisplayInstances", "@PhaseID", "@ItemTypeID", "@ItemID", "@Item", "@ContractBatchID", "@ContractBundleID"},
                     StandIn.Sent(P & "get_mark_items").Keys)
        ' Both mark tables come back with CoveredMark.
        Answer(P & "get_marks", T("MarkID,CoveredMark", {1, True}), T("MarkID,CoveredMark", {2, False}), T("N", {1}))
        Dim marks = issue.GetMarks(5, False, New List(Of Object) From {1, 2})
        Assert.Equal({"UnIssuedMarks", "IssuedMarks", "MarkCount"}, Names(marks))
        ' CoveredMark is expected to be removed from the issued and unissued tables.
        Assert.False(marks.Tables(0).Columns.Contains("CoveredMark") OrElse marks.Tables(1).Columns.Contains("CoveredMark"))
        ' The second filter slot maps to @LotID.
        Was(P & "get_marks", "@LotID=2")

        issue.UnIssueMarks(1, 2, 3)
        ' The ID overload sends each part separately, while the DataSet overload below sends XML
        ' to the same procedure.
        Was(P & "deletebyid", "@WorkOrderID=1", "@ContractMarkPhaseLotID=2", "@LotID=3")
        issue.UnIssueMarks(Data("Mark", "ContractMarkPhaseLotID", {2}, {3}))
        Was(P & "deletebyid", "@XML~<ContractMarkPhaseLotID>3<")
        issue.UnIssueMarkItems(1, 4, 5)
        ' The third ID goes out as @CuttingPlan.
        Was(P & "deletebyid", "@ContractMarkPhaseLotItemID=4", "@CuttingPlan=5")
        issue.UnIssueMarkItems(Data("MarkItem", "ContractMarkPhaseLotItemID", {4}))
        Was(P & "deletebyid", "@XML~<ContractMarkPhaseLotItemID>4<")

        ' A three-level nesting set. Listing rows 7 and 9 are uncut, and row 8 is not.
        Dim nesting As New DataSet()
        nesting.Tables.Add(StandIn.MakeTable("NestingResult", "NestingResultID", {1}))
        nesting.Tables.Add(StandIn.MakeTable("NestingResultAllocation", "NestingResultAllocationID", {100}))
        nesting.Tables.Add(StandIn.MakeTable("NestingResultItemListing", "NestingResultItemListingID,NestingResultAllocationID,Uncut", {7, 100, True}, {8, 100, False}, {9, 100, True}))
        ' False means the relation has no constraints, so it only links rows.
        nesting.Relations.Add("ItemSource", nesting.Tables(1).Columns(0), nesting.Tables(2).Columns(1), False)
        issue.UnIssueMarkItems_By_NRIL(nesting)
        ' Only uncut rows reach the payload, 7 and 9 but not 8, and the Uncut column itself is
        ' left out.
        Was(P & "contract_deleteby_NRIL", "@NestingResultItemListing~>7<", "@NestingResultItemListing^>8<", "@NestingResultItemListing~>9<", "@NestingResultItemListing^Uncut")
        ' Four tables with a LinkID, then the contracts: 30 is not flagged to unissue and 31 is.
        Dim contracts As New DataSet()
        For Each name In {"ContractDetailedCADListing", "RecordTypeCounts", "NestedMarkItems", "ProductionWorkOrder"}
            contracts.Tables.Add(StandIn.MakeTable(name, "LinkID", {1}))
        Next
        contracts.Tables.Add(StandIn.MakeTable("ProductionWorkOrderContract", "ProductionWorkOrderContractID,UnIssue", {30, False}, {31, True}))
        contracts.Relations.Add("ItemSource", contracts.Tables(0).Columns(0), contracts.Tables(2).Columns(0), False)
        issue.UnIssue_By_PWOC(contracts)
        ' Once whitespace is removed, the payload must be exactly the NewDataSet root with
        ' contract 31 alone. The other tables, the UnIssue column and row 30 must all be gone.
        Assert.Equal("<NewDataSet><ProductionWorkOrderContract><ProductionWorkOrderContractID>31</ProductionWorkOrderContractID></ProductionWorkOrderContract></NewDataSet>",
                     System.Text.RegularExpressions.Regex.Replace(StandIn.Sent(P & "contract_deleteby_PWOC")("@ProductionWorkOrderContract"), "\s", ""))
        issue.UnIssue_By_PWOC(31, True)
        ' The ID overload sends the contract ID and the delete-work-order flag.
        Was(P & "contract_deletebyid", "@WorkOrderContractID=31", "@DeleteWorkOrder=1")
        issue.RemoveTempWizardRecords("G-1")
        Was("p_obj_productionworkorder_template_delete", "@SessionGUID=G-1")

        ' Every template create call goes through this one procedure and differs only in the
        ' parameters it sends.
        Const Wrapper = "p_obj_productionworkorder_template_create_wrapper"
        ' The zero arguments are expected to become an unsent @ContractMarkPhaseLotID and
        ' @WorkshopID -1, rather than zeros.
        issue.CreateProductionWorkOrderTemplateMark("G-1", 2, 40, 3, 0, 50, True, 4, 6, "T1", 0)
        Was(Wrapper, "@GUID=G-1", "@MarkID=40", "@Quantity=3", "@LotID=50", "@IsAssemblyMark=1", "@MISVersion=4", "@WorkshopID=-1", "@FacilityID=2", "@TransactionID=T1",
            "@ContractMarkInstanceID=6", "!@ContractMarkPhaseLotID", "!@ContractBundleID")
        issue.CreateProductionWorkOrderTemplateMarkItem("G-1", 2, 70, 71, 72, 4, 0, "T2", 73, 40, 74, True, 8)
        ' The last argument 8 goes out as @WorkshopID. The mark item instance ID is left unsent.
        Was(Wrapper, "@ContractItemID=70", "@LinkID=72", "@UseCAM=1", "@WorkshopID=8", "@ContractMarkPhaseLotItemID=71", "@ContractBundleID=73", "@MarkItemID=74", "!@ContractMarkItemInstanceID")
        Dim selected = Data("Selected", "ContractMarkPhaseLotItemID,MarkID,Description", {71, 40, "drop"})
        issue.CreateProductionWorkOrderTemplateMarkItemByDataSet("G-1", 2, selected, 8)
        ' Rows are sent in @SetLoadXML inside an UnIssuedItems element, without Description, with
        ' template logic switched off.
        Was(Wrapper, "@IgnoreTemplateLogic=1", "@WorkshopID=8", "@SetLoadXML~<UnIssuedItems>", "@SetLoadXML~<MarkID>40<", "@SetLoadXML^drop")
        ' Description stays on the caller's table, so it is dropped from a copy.
        Assert.True(selected.Tables(0).Columns.Contains("Description"))
        issue.CreateProductionWorkOrderTemplateMarkByDataSet("G-1", 2, Data("Selected", "LotID,Quantity,Description", {50, 3, "drop"}), 8)
        Was(Wrapper, "@SetLoadXML~<Quantity>3<", "@SetLoadXML^drop")

        ' Five result sets, each with a column named Other. The third also has the Total Time and
        ' Total Minutes columns.
        Answer("p_obj_productionworkorder_template_get", T("ProductionWorkOrderID,Mark,Other", {1, "A1", "x"}), T("N", {1}),
               T("ProductionProcessID,Total Time,Total Minutes,Other", {5, "1:00", 60, "x"}), T("N", {1}), T("ProductionWorkOrderID,MarkID,ContractItemID,Other", {1, 40, 70, "x"}))
        Dim template = issue.GetProductionWorkOrderTemplateMarks("G-1", 2)
        ' The five tables get names, the last being UnIssuedMarks.
        Assert.Equal({"ProductionWorkOrder", "ProductionWorkOrderTemplate", "ProductionWorkOrderTemplateProcess", "TypeCounts", "UnIssuedMarks"}, Names(template))
        Was("p_obj_productionworkorder_template_get", "@SessionGUID=G-1", "@RecordTypeID=1", "@OptimizationMode=2")
        issue.CreateProductionWorkOrdersMark(template, True)
        ' The call is expected to rename the caller's template set down to three named tables,
        ' ending in UnIssued.
        Assert.Equal({"ProductionWorkOrder", "ProductionWorkOrderTemplateProcess", "UnIssued"}, Names(template))
        ' Work orders go out keeping Mark, while the Other, Total and ContractItemID columns are
        ' dropped for mark records.
        Was("p_obj_productionworkorder_batch_insert", "@RecordTypeID=1", "@DisplayInstances=1", "@XML~<Mark>A1</Mark>", "@XML^Other", "@XML^Total", "@XML^ContractItemID")
        ' No new reply is loaded, so the same template rows come back for item records, with
        ' RecordTypeID 2.
        Dim itemTemplate = issue.GetProductionWorkOrderTemplateMarkItems("G-1", 2, False)
        Was("p_obj_productionworkorder_template_get", "@RecordTypeID=2", "@DisplayInstances=0")
        Assert.Equal("UnIssuedMarkItems", itemTemplate.Tables(4).TableName)
        issue.CreateProductionWorkOrdersItem(itemTemplate, False)
        ' For item records ContractItemID is kept, while Other is still dropped.
        Was("p_obj_productionworkorder_batch_insert", "@RecordTypeID=2", "@XML~<ContractItemID>70<", "@XML^Other")
        issue.CreateProductionWorkOrdersMarkVM(selected, True)
        ' The VM variants send the rows as they are, so Description ("drop") stays in.
        Was("p_obj_productionworkorder_batch_insert_set", "@RecordTypeID=1", "@XML~drop")
        issue.CreateProductionWorkOrdersItemVM(selected, False)
        Was("p_obj_productionworkorder_batch_insert_set", "@RecordTypeID=2", "@DisplayInstances=0")

        ' The second set holds templates 1 and 2. The third holds two rules, both for template 2.
        Answer("p_obj_productionworkorder_template_checkrules", T("N", {1}), T("ProductionWorkOrderTemplateID", {1}, {2}), T("ProductionWorkOrderTemplateID,Rule", {2, "a"}, {2, "b"}))
        Dim rules = issue.TestTemplateRules(9, 4, 8)
        Assert.Equal({"CamProcesses", "TemplateRules", "WorkStationRules"}, Names(rules))
        ' The second template row has both workstation rules as children through
        ' TemplateWorkStations.
        Assert.Equal(2, rules.Tables(1).Rows(1).GetChildRows("TemplateWorkStations").Length)
        Answer("p_obj_productionworkorder_template_checkrules_showvalues", Tables(2))
        Assert.Equal(2, issue.TestTemplateRulesShowRules(1).Tables.Count)
        Answer("p_obj_productionworkorder_workstation_checkrules_showvalues", Tables(1))
        issue.TestWorkstationRulesShowRulesByVal(1, 2, 3, 4)
        ' The first argument is not checked. The other three go out as process, workstation and
        ' failed-rule IDs.
        Was("p_obj_productionworkorder_workstation_checkrules_showvalues", "@ProcessID=2", "@WorkstationID=3", "@FailedRuleID=4")
        Answer("p_obj_production_get_workloaded_data", Tables(3))
        ' The selection is passed as a DataSet, and the same three names come back as for
        ' production control.
        Assert.Equal({"Stages", "Processes", "Workstations"}, Names(issue.GetProductionWorkLoadingGraphData(selected)))
        Answer("p_obj_production_get_work_order_wizard_graph_data", Tables(3))
        Assert.Equal("Workstations", issue.GetWorkOrderWizardGraphData(selected, 2).Tables(2).TableName)
        ' The second argument goes out as @RecordType.
        Was("p_obj_production_get_work_order_wizard_graph_data", "@RecordType=2")
    End Sub

    <Fact>
    Public Sub Prod12_ProductionItems_CrudImportExportAndSets()
        Dim items As New Production.ProductionItem("tester", StandIn.Url)
        ' Production items take the full generic set, including import and export.
        RoundTrip(items, "productionitem", "ISGUDXME", "ProductionItem", "ProductionItem")
        Answer("p_obj_productionitem_getbymarkitemid", Tables(2))
        ' This procedure's result sets keep the default names Table and Table1.
        Assert.Equal({"Table", "Table1"}, Names(items.GetProductionItems(6)))
        ' @username defaults to the user the object was built with.
        Was("p_obj_productionitem_getbymarkitemid", "@id=6", "@username=tester")
        ' strRunAsUser replaces that user for one call.
        items.GetProductionItems(6, strRunAsUser:="other")
        Was("p_obj_productionitem_getbymarkitemid", "@username=other")
        Answer("p_obj_productionitemset_getbyids", Tables(27))
        ' The set manager builds its own instance. The ID list is sent as text, and True becomes
        ' @productionItemType=1.
        Dim sets = New Production.ProductionItemSetManager("tester", StandIn.Url).GetByIds("1,2", True)
        Assert.Equal({"ProductionItemSet", "ContractMarkItem", "ContractLot"}, {sets.DataSetName, sets.Tables(0).TableName, sets.Tables(26).TableName})
        Was("p_obj_productionitemset_getbyids", "@ids=1,2", "@productionItemType=1")
    End Sub

    <Fact>
    Public Sub Prod13_NestingOrdering_ListingsSearchGet()
        Dim ordering As New Production.ProductionNestingOrdering("tester", StandIn.Url)
        ' Ordering uses ContractPhaseLot as its GetByID alias.
        RoundTrip(ordering, "productionnestingordering", "SG", "ContractPhaseLot", "ProductionNestingOrdering")
        Answer("p_obj_production_nestingordering_get_listings", Tables(2))
        Dim selection = Data("ContractPhaseLot", "ContractID,LotID", {1, 2}, {1, 3})
        ' Nine filter slots, some "" and some Nothing.
        Dim filters As New List(Of Object) From {1, "", 3, Nothing, 5, "CP1", Nothing, 8, 9}
        Assert.Equal("ContractListing", ordering.GetListings(selection, True, False, filters).DataSetName)
        ' The key list is compared in order. The six filled slots follow the four fixed keys, and
        ' the empty slots are skipped.
        Assert.Equal({"@username", "@ContractPhaseLotXML", "@DisplayInstances", "@SplitPartCovered", "@ItemType", "@SectionTypeID", "@ItemID", "@CuttingPlans", "@BundleID", "@WorkstationID"},
                     StandIn.Sent("p_obj_production_nestingordering_get_listings").Keys)
        Was("p_obj_production_nestingordering_get_listings", "@SplitPartCovered=1", "@CuttingPlans=CP1", "@ContractPhaseLotXML~<LotID>3<")
        ' Without a filter list, only the four fixed keys are sent, as the count below checks.
        ordering.GetListings(selection, False)
        Assert.Equal(4, StandIn.Sent("p_obj_production_nestingordering_get_listings").Count)
        ' The ID overload sends @ContractID in place of the selection XML, and the result keeps
        ' the ContractListing name.
        Assert.Equal("ContractListing", ordering.GetListings(7, True).DataSetName)
        Was("p_obj_production_nestingordering_get_listings", "@ContractID=7", "@DisplayInstances=1")
    End Sub

    ''' <summary>The 30 tables GetDetailPlanning names, shaped as its relations read them.</summary>
    Private Shared Function PlanningTables() As DataTable()
        ' All 30 tables start with one ID row. Only the tables that the relations read are
        ' replaced.
        Dim result = Tables(30)
        result(1) = T("ItemLocationID", {3})
        result(4) = T("LotID", {4})
        result(5) = T("ContractID", {5})
        ' Work order 6 belongs to contract 5.
        result(6) = T("WorkOrderID,ContractID", {6, 5})
        result(7) = T("WorkOrderContractID,LotID,WorkOrderID", {7, 4, 6})
        ' Two processes for work order 6 share workstation 12, location 3 and process 10, so order
        ' 6 gets two process children.
        result(8) = T("WorkOrderProcessID,WorkOrderID,WorkStationID,ItemLocationID,ProductionProcessID", {8, 6, 12, 3, 10}, {9, 6, 12, 3, 10})
        ' The quantity row links work order contract 7 to process 8, and contract 7 points at lot
        ' 4.
        result(9) = T("WorkOrderContractID,WorkOrderProcessID", {7, 8})
        result(10) = T("ProductionProcessID", {10})
        result(12) = T("ProductionWorkStationID", {12})
        Return result
    End Function

    <Fact>
    Public Sub Prod14_DetailedPlanning_ReadsPlansAndWritesChanges()
        Const P = "p_obj_production_detailedplanning_"
        Dim planning As New Production.ProductionPlanningDetail("tester", StandIn.Url)
        ' Detailed planning only inserts, updates and deletes in the generic run.
        RoundTrip(planning, "productiondetailedplanning", "IUD", "", "")
        Dim planned = Data("Planned", "LotID", {4})
        ' Lot-process key "4-1" has two phase rows and "4-2" has none.
        Answer(P & "unplanned", T("LotProcessKey,Name", {"4-1", "A"}, {"4-2", "B"}), T("LotProcessKey,PhaseID", {"4-1", 1}, {"4-1", 2}))
        Dim unplanned = planning.GetUnplannedItems(1, "1,2", New Date(2026, 12, 1), New Date(2026, 12, 31), planned)
        ' The first unplanned row is expected to relate to its phases by key, giving two children.
        Assert.Equal(2, unplanned.Tables("UnplannedWork").Rows(0).GetChildRows("Phases").Length)
        ' The end date is sent as ISO with a zero time, and the planned lots as @xml.
        Was(P & "unplanned", "@Processes=1,2", "@ToDate=2026-12-31T00:00:00", "@xml~<LotID>4<")
        Answer(P & "workorders", Tables(3))
        Assert.Equal({"WorkOrders", "WorkStations", "Locations"}, Names(planning.GetWorkOrders(planned, New Date(2026, 12, 1), New Date(2026, 12, 31))))
        Answer(P & "workorderpriority", Tables(1))
        Assert.Equal("WorkOrders", planning.GetWorkOrdersPriority(planned, New Date(2026, 12, 1), New Date(2026, 12, 31)).Tables(0).TableName)
        ' For priority the planned rows go out as @PlanningDetail instead of @xml.
        Was(P & "workorderpriority", "@StartDate=2026-12-01T00:00:00", "@PlanningDetail~<LotID>4<")
        planning.SaveWorkOrdersPriority(planned, New Date(2026, 12, 2))
        Was(P & "workorderpriority_update", "@PriorityData~<LotID>4<")

        Answer(P & "get_plans", PlanningTables())
        Dim plans = planning.GetDetailPlanning(New Date(2026, 12, 1), New Date(2026, 12, 31), "1", "2")
        ' The first and last of the 30 names are checked: Plan and FacilityProcessWeeklyCapacity.
        Assert.Equal({"Plan", "FacilityProcessWeeklyCapacity"}, {plans.Tables(0).TableName, plans.Tables(29).TableName})
        Dim order = plans.Tables("WorkOrder").Rows(0)
        Assert.Equal(2, order.GetChildRows("WorkOrderWorkOrderProcess").Length)
        Assert.Equal(5, order.GetChildRows("WorkOrderContract")(0)("ContractID"))
        Dim process = plans.Tables("WorkOrderProcess").Rows(0)
        ' Process 8 must reach workstation 12, location 3 and process 10 through three relations
        ' named WorkOrderProcess plus the target.
        Assert.Equal({12, 3, 10}, {"WorkStation", "ItemLocation", "ProductionProcess"}.Select(Function(r) CInt(process.GetChildRows("WorkOrderProcess" & r)(0)(0))))
        ' The chain goes from quantity to work order contract 7 to its lot, which has LotID 4.
        Assert.Equal(4, plans.Tables("WorkOrderProcessQuantity").Rows(0).GetChildRows("WorkOrderProcessQuantityWorkOrderContract")(0).GetChildRows("WorkOrderContractLot")(0)("LotID"))

        Answer(P & "lot", Tables(8))
        ' Eight result sets are loaded and the last is named LotMaterialsAvailable.
        Assert.Equal("LotMaterialsAvailable", planning.GetDetailPlanningLot(4).Tables(7).TableName)
        Answer(P & "itemlocation", Tables(14))
        Assert.Equal("FacilityProcessWeeklyCapacity", planning.GetDetailPlanningLocation(3).Tables(13).TableName)
        Answer(P & "workStation", Tables(12))
        Assert.Equal("WorkWeekTimePeriod", planning.GetDetailPlanningWorkStation(12).Tables(11).TableName)
        Answer(P & "productionprocess", Tables(15))
        Assert.Equal("EmployeeProcess", planning.GetDetailPlanningProductionProcess(10).Tables(14).TableName)
        Was(P & "productionprocess", "@ProductionProcessID=10")
        Answer(P & "getitems_for_reissue", Tables(5))
        ' The ID list is sent as text, and five named result sets come back.
        Assert.Equal({"UnIssuedMarkItems", "UnIssuedMarks", "DisplayInstances", "AffectedPlans", "ExistingPlans"}, Names(planning.GetItemsForReissue("6,7")))
        planning.ReissuedPlans(planned, 1)
        ' The facility argument and the plans XML go out together.
        Was("p_obj_production_planning_detail_reissue_plans", "@FacilityID=1", "@Plans~<LotID>4<")
        planning.CancelWorkOrder(6, 4, 1)
        Was("p_obj_production_planning_detail_cancel_workorder", "@ProductionWorkOrderID=6", "@LotID=4")
        planning.ReallocateProcess(4, 2, 6, 10, 13, 3, 12, 3, False, 5, 0.5)
        ' False goes out as @UpdateProcessTime=0. The old and new workstation IDs are both sent.
        Was(P & "update_process", "@ProductionWorkStationID=13", "@OldProductionWorkStationID=12", "@UpdateProcessTime=0", "@FixedMinutes=5", "@PerUnitMinutes=0.5")
    End Sub

    <Fact>
    Public Sub Prod15_LongRangePlanning_RetrieveLotsUpdateAndDelete()
        Const P = "p_obj_production_planning_longrange_"
        Dim planning As New Production.ProductionPlanningLongRange("tester", StandIn.Url)
        ' No generic run here, so the test resets itself.
        StandIn.Reset()
        ' The week column names contain a space, such as "WKCom_14 Dec".
        Answer(P & "get", T("WeekNo,WKCom_14 Dec", {1, 5.0}), T("Hours", {40.0}), T("EventID", {1}), T("LinkID,WKCom_21 Dec", {1, 2.0}))
        Dim plan = planning.RetrieveData("2026-12-01", "2026-12-31", tintViewID:=2)
        Assert.Equal({"ProductionPlanningLongRange", "CapacityAvailable", "ProductionPlanningLongRangeEvent", "ProductionPlanningLongRangeLineLink"}, Names(plan))
        ' In the first and fourth tables, spaces in column names are expected to become "~#~".
        Assert.Equal({"WKCom_14~#~Dec", "WKCom_21~#~Dec"}, {plan.Tables(0).Columns(1).ColumnName, plan.Tables(3).Columns(1).ColumnName})
        ' The date strings are sent as given. The unnamed options are expected as -1.
        Was(P & "get", "@StartDate=2026-12-01", "@Facility=-1", "@View=2", "@ContractID=-1")
        ' The overload with no arguments is expected to leave the space in place.
        Assert.Equal("WKCom_14 Dec", planning.RetrieveData().Tables(0).Columns(1).ColumnName)
        ' That call leaves the last @get call with exactly one parameter.
        Assert.Single(StandIn.Sent(P & "get"))
        Answer(P & "get_lots", Tables(1))
        Assert.Equal("Lots", planning.GetLotData(5, 6).Tables(0).TableName)
        Was(P & "get_lots", "@ContractID=5", "@PhaseID=6")
        planning.Updatedata(Data("ProductionPlanningLongRange", "ProductionPlanningLongRangeID,Hours", {2, 8.0}))
        planning.Delete(CObj(Data("ProductionPlanningLongRange", "ProductionPlanningLongRangeID", {1})))
        planning.UpdateDetailLink(Data("Link", "LinkID", {9}))
        ' The three writes are checked by order and then by payload.
        Assert.Equal({P & "update", P & "delete", P & "update_detail_link"}, Last(3))
        Was(P & "update", "@xml~<Hours>8</Hours>")
        ' Delete with a DataSet sends @XML in capitals, while update and link send @xml.
        Was(P & "delete", "@XML~<ProductionPlanningLongRangeID>1<")
        Was(P & "update_detail_link", "@xml~<LinkID>9<")
    End Sub

    <Fact>
    Public Sub Prod16_ProcessesAndStages_CrudAndPwocLookups()
        ' Stage and process both take every generic step except import and export.
        RoundTrip(New Production.ProductionStage("tester", StandIn.Url), "productionstage", "ISGUDX", "ProductionStage", "ProductionStage")
        Dim processes As New Production.ProductionProcess("tester", StandIn.Url)
        ' The held table name keeps its capitals, so the procedure prefix does too.
        RoundTrip(processes, "ProductionProcess", "ISGUDX", "ProductionProcess", "ProductionProcess")
        Answer("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", Tables(2))
        ' The second result set keeps the default name Table1.
        Assert.Equal({"ProductionProcess", "Table1"}, Names(processes.GetByProductionRequiredTaskStrategyID(3)))
        Was("p_obj_productionprocess_getbyproductionrequiredtaskstrategyid", "@ProductionRequiredTaskStrategyID=3")
        Answer("p_obj_production_process_get_PWOs_for_PWOC", Tables(1))
        Assert.Equal("ProductionWorkOrder", processes.GetProductionWorkOrderForPWOC(4, 2, 5).Tables(0).TableName)
        ' The three arguments go out as PWOC ID, quantity and process ID.
        Was("p_obj_production_process_get_PWOs_for_PWOC", "@PWOCID=4", "@Quantity=2", "@ProcessID=5")
        Answer("p_obj_production_process_get_current_for_PWOC", Tables(1))
        Assert.Equal("ProductionProcess", processes.GetCurrentProductionProcessForPWOC(4).Tables(0).TableName)
        Answer("p_obj_production_process_get_WIP_batch_for_PWOC", Tables(1))
        Assert.Equal("ProductionWorkstationWIP", processes.GetWIPBatchIDsForPWOC(4).Tables(0).TableName)
        Was("p_obj_production_process_get_WIP_batch_for_PWOC", "@PWOCID=4")
        Answer("p_obj_production_process_get_processes_for_pwoc", Tables(1))
        Assert.Equal("ProductionProcess", processes.GetProcessesForPWOC(4, 1).Tables(0).TableName)
        ' The second argument goes out as @Direction.
        Was("p_obj_production_process_get_processes_for_pwoc", "@Direction=1")
        Answer("p_obj_barcode_rf_get_processes_for_pwoc", Tables(1))
        Assert.Equal("Table", processes.RFGetProcessesForDeliveryNote(4, 8).Tables(0).TableName)
        ' The delivery note lookup reaches a barcode procedure with the note ID as @NoteID.
        Was("p_obj_barcode_rf_get_processes_for_pwoc", "@PWOCID=4", "@NoteID=8")
    End Sub

    <Fact>
    Public Sub Prod17_TasksRulesStrategies_CrudAndLookups()
        RoundTrip(New Production.ProductionRequiredTaskExtractor("tester", StandIn.Url), "productionrequiredtaskextractor", "ISGUDX", "ProductionRequiredTaskExtractor", "ProductionRequiredTaskExtractor")
        ' The extractor's update sends row 2's Script column value, s2.
        Was("p_obj_productionrequiredtaskextractor_update", "@Script=s2")
        RoundTrip(New Production.ProductionRuleProcessor("tester", StandIn.Url), "productionruleprocessor", "ISGUDX", "ProductionRuleProcessor", "ProductionRuleProcessor")
        ' The rule processor's insert sends the Script column of the inserted row, s3.
        Was("p_obj_productionruleprocessor_insert", "@Script=s3")
        ' The extractor type only gets and updates, so it has no search alias.
        RoundTrip(New Production.ProductionRequiredTaskExtractorType("tester", StandIn.Url), "productionrequiredtaskextractortype", "GU", "ProductionRequiredTaskExtractorType", "")
        RoundTrip(New Production.ProductionStrategyProcess("tester", StandIn.Url), "productionstrategyprocess", "ISGUDXME", "ProductionStrategyProcess", "ProductionStrategyProcess")

        Dim rules As New Production.ProductionRule("tester", StandIn.Url)
        RoundTrip(rules, "productionrule", "ISGUDX", "ProductionRule", "ProductionRule")
        Answer("p_obj_productionruleparameters_getbyproductionruleid", Tables(1))
        Answer("p_obj_productionruleparameters_getall", Tables(1))
        ' Both parameter replies are loaded first. The by-rule call sends the ID in lower case.
        Assert.Equal("ProductionRuleParameter", rules.GetProductionRuleParametersByProductionRuleID(3).Tables(0).TableName)
        Was("p_obj_productionruleparameters_getbyproductionruleid", "@productionruleid=3")
        ' The full parameter list is checked by DataSet name only.
        Assert.Equal("ProductionRuleParameter", rules.GetProductionRuleParameters().DataSetName)

        Dim strategies As New Production.ProductionStrategy("tester", StandIn.Url)
        RoundTrip(strategies, "productionstrategy", "ISGUDXME", "ProductionStrategy", "ProductionStrategy")
        Answer("p_obj_productionstrategy_getbymarkitemid", Tables(3))
        Dim byMarkItem = strategies.GetProductionStrategys(6, True)
        ' The DataSet name comes first, then three tables, where the third keeps the default name
        ' Table2.
        Assert.Equal({"ProductionStrategyObject", "ProductionStrategy", "ProductionStrategy_Meta", "Table2"}, {byMarkItem.DataSetName}.Concat(Names(byMarkItem)))
        ' True goes out as @CancelRecentlyUsed=1.
        Was("p_obj_productionstrategy_getbymarkitemid", "@id=6", "@CancelRecentlyUsed=1")
        Answer("p_obj_productionstrategy_getbyproductionrequiredtaskid", Tables(1))
        Assert.Equal("Table", strategies.GetProductionStrategiesByRequiredTaskID(2).Tables(0).TableName)
        Was("p_obj_productionstrategy_getbyproductionrequiredtaskid", "@ProductionRequiredTaskID=2")

        Dim tasks As New Production.ProductionRequiredTask("tester", StandIn.Url)
        RoundTrip(tasks, "productionrequiredtask", "ISGUDX", "ProductionRequiredTask", "ProductionRequiredTask")
        Answer("p_obj_productionrequiredtask_getwizard", Tables(2))
        Assert.Equal(2, tasks.RequiredTasksGetWizard(3).Tables.Count)
        Was("p_obj_productionrequiredtask_getwizard", "@WorkOrderTypeID=3")
        Answer("p_obj_productionrequiredtask_getbypropertytype", Tables(2))
        Assert.Equal({"ProductionRequiredTask", "ProductionRequiredTaskProperty"}, Names(tasks.RequiredTasksPropertiesByPropertyType(1)))
        tasks.RequiredTasksUpdateWizard(3, True, False, Data("Extracted", "TaskID", {1}, {2}))
        ' True and False go out as 1 and 0, and the extracted rows as XML.
        Was("p_obj_productionrequiredtask_updatewizard", "@DeleteAllTasks=1", "@InstanceMode=0", "@ExtractedData~<TaskID>2<")
        ' No error is loaded for the permission procedure here, so True is expected. The failure
        ' test loads one and expects False.
        Assert.True(tasks.VerifyUserPermissions1(Base.BaseBusinessObject.enuSystemAction.Update))
        Was("p_sup_get_user_object_permissions", "@object=RequiredTask", "@action=Update")
        Answer("p_obj_userrestriction_data_get", Tables(2))
        ' The data read for ID 4 is written straight back.
        tasks.UpdateUserRestrictionData(4, tasks.GetUserRestrictionData(4))
        tasks.DeleteUserRestrictionData(4)
        ' All three restriction calls must name RequiredTask and ID 4.
        For Each verb In {"get", "update", "delete"}
            Was("p_obj_userrestriction_data_" & verb, "@SystemObjectName=RequiredTask", "@ID=4")
        Next
        ' The restriction calls must not change GetByID's table name.
        Assert.Equal("ProductionRequiredTask", tasks.GetByID(2).Tables(0).TableName)

        Dim extractor As New Production.ProductionRequiredTaskExtractor("tester", StandIn.Url)
        Answer("p_obj_productionrequiredtask_gettestitems", Tables(3))
        Assert.Equal({"Contract", "Mark", "MarkItem"}, Names(extractor.GetTestItemList(7, 0)))
        ' A zero mark ID is not sent.
        Assert.Equal({"@UserName", "@ContractID"}, StandIn.Sent("p_obj_productionrequiredtask_gettestitems").Keys)
        extractor.GetTestItemList(0, 5)
        ' With a zero contract, @MarkID 5 is not sent either, so only the user name goes.
        Assert.Equal({"@UserName"}, StandIn.Sent("p_obj_productionrequiredtask_gettestitems").Keys)
        extractor.GetTestItemList(7, 5)
        ' With both IDs non-zero, the mark ID is sent too.
        Was("p_obj_productionrequiredtask_gettestitems", "@MarkID=5")
    End Sub

    <Fact>
    Public Sub Prod18_Templates_CrudRulesSortAndCopies()
        RoundTrip(New Production.ProductionTemplateRule("tester", StandIn.Url), "productiontemplaterule", "ISGUDX", "ProductionTemplateRule", "ProductionTemplate")
        ' The Voortman rule variant skips search and is expected to use the VM procedure prefix.
        RoundTrip(New Production.ProductionTemplateRuleVoortman("tester", StandIn.Url), "productiontemplaterule", "IGUDX", "ProductionTemplateRule", "")
        ' After RoundTrip's Reset, the first recorded call is the insert.
        Assert.Equal("p_objVM_productiontemplaterule_insert", StandIn.Procedures()(0))
        ' The third constructor argument switches ProductionTemplate to the VM procedures for get
        ' and update.
        RoundTrip(New Production.ProductionTemplate("tester", StandIn.Url, True), "productiontemplate", "GU", "ProductionTemplate", "")
        ' Distinct keeps the first occurrence order, so the get comes before the update.
        Assert.Equal({"p_objVM_productiontemplate_getbyid", "p_objVM_productiontemplate_update"}, StandIn.Procedures().Distinct().Take(2))
        Dim steps As New Production.ProductionTemplateProcess("tester", StandIn.Url)
        RoundTrip(steps, "productiontemplate", "ISGUDX", "ProductionTemplate", "ProductionTemplate")
        Dim templates As New Production.ProductionTemplate("tester", StandIn.Url)
        RoundTrip(templates, "productiontemplate", "ISGUDX", "ProductionTemplate", "ProductionTemplate")

        Answer("p_obj_productiontemplate_getrules", Tables(1))
        Assert.Equal("ProductionTemplateCapability", templates.Getrules(3).Tables(0).TableName)
        ' The process class returns rules named by DataSet rather than by table.
        Assert.Equal("ProductionTemplateCapability", steps.Getrules(3).DataSetName)
        Answer("p_objVM_productiontemplate_getrules", Tables(2))
        Assert.Equal({"ProductionTemplateRule", "ProductionTemplateRuleParameter"}, Names(templates.GetrulesVM(3)))
        Answer("p_obj_productiontemplate_getallbyid", Tables(18))
        Dim all = templates.GetAll(1, 2)
        ' The first and last of 18 names are checked, and both IDs are sent.
        Assert.Equal({"ProductionTemplate", "ItemLocationRuleParameter"}, {all.Tables(0).TableName, all.Tables(17).TableName})
        Was("p_obj_productiontemplate_getallbyid", "@facilityId=1", "@workshopAreaId=2")
        templates.UpdateSortOrder(Data("ProductionTemplateRule", "ProductionTemplateRuleID,SortOrder", {1, 2}, {2, 1}))
        ' Sort orders from both rows reach @xml.
        Was("p_objVM_productiontemplaterule_updatesortorder", "@xml~<SortOrder>2<", "@xml~<SortOrder>1<")
        Answer("p_obj_productiontemplate_save_as_new", T("ID", {8}))
        Answer("p_objVM_productiontemplate_save_as_new", T("ID", {9}))
        Dim copy = Data("ProductionTemplate", "Name", {"Copy"})
        ' Each save returns the ID from its reply. The process class uses the same non-VM
        ' procedure as templates, giving 8, 8 and 9.
        Assert.Equal({8, 8, 9}, {templates.SaveAsNew(copy), steps.SaveAsNew(copy), templates.SaveAsNewVM(copy)})
        Was("p_objVM_productiontemplate_save_as_new", "@XML~<Name>Copy</Name>")
        Answer("p_obj_productiontemplateprocess_getbyproductiontemplateid", Tables(2))
        Dim processes = steps.GetByProductionTemplateID(3)
        ' The DataSet and its first table share the name ProductionTemplateProcess, and the second
        ' table keeps Table1.
        Assert.Equal({"ProductionTemplateProcess", "ProductionTemplateProcess", "Table1"}, {processes.DataSetName}.Concat(Names(processes)))
    End Sub

    <Fact>
    Public Sub Prod19_WorkOrders_CrudContractsNotesAndVm()
        Const P = "p_obj_productionworkorder_"
        ' The VM work order only inserts and updates.
        RoundTrip(New Production.ProductionWorkOrderVM("tester", StandIn.Url), "ProductionWorkOrder", "IU", "", "")
        ' After the Reset, exactly two procedures were called, with the entity's capitals kept.
        Assert.Equal({"p_objVM_ProductionWorkOrder_insert", "p_objVM_ProductionWorkOrder_update"}, StandIn.Procedures())
        Dim orders As New Production.ProductionWorkOrder("tester", StandIn.Url)
        RoundTrip(orders, "ProductionWorkOrder", "ISGUDX", "ProductionWorkOrder", "ProductionWorkOrder")

        Answer("p_obj_lookup_get_extended", Tables(1))
        orders.GetContractMarksByContract(5)
        ' Contract marks use the generic lookup under a different lookup name.
        Was("p_obj_lookup_get_extended", "@lookup_name=CONTRACTMARKSBYCONTRACT")
        Assert.Single(orders.GetContractItemsByContract(5).Tables)
        Was("p_obj_lookup_get_extended", "@lookup_name=CONTRACTITEMSBYCONTRACT", "@p1=5")
        Answer(P & "getcontractmarks", Tables(1))
        orders.GetWorkOrderContractMarks(1, 40)
        ' With a work order ID, exactly these three keys go out.
        Assert.Equal({"@username", "@id", "@ContractMarkID"}, StandIn.Sent(P & "getcontractmarks").Keys)
        orders.GetWorkOrderContractMarks(40)
        ' Without a work order ID, @AddNew=1 is sent as well.
        Was(P & "getcontractmarks", "@ContractMarkID=40", "@AddNew=1")
        ' Contract items share the contract marks procedure but send @ContractItemID.
        orders.GetWorkOrderContractItems(1, 70)
        Assert.Equal({"@username", "@id", "@ContractItemID"}, StandIn.Sent(P & "getcontractmarks").Keys)
        Assert.Single(orders.GetWorkOrderContractItems(70).Tables)
        Was(P & "getcontractmarks", "@ContractItemID=70", "@AddNew=1")
        Dim picked = Data("Picked", "ContractMarkID", {40}, {41})
        orders.AddWorkOrderContractMarks(1, picked)
        ' AddWorkOrderContractMarks is expected to rename the caller's table to ContractMarks
        ' before it is serialised.
        Assert.Equal("ContractMarks", picked.Tables(0).TableName)
        Was(P & "addcontractmarks", "@id=1", "@ContractMarks=1", "@XML~<ContractMarks>")
        orders.AddWorkOrderContractItems(1, picked)
        ' The item variant renames the same table to ContractItems and sends 0 as its flag.
        Was(P & "addcontractmarks", "@ContractMarks=0", "@XML~<ContractItems>")
        orders.DeleteWorkOrderContract(30)
        Was(P & "deletecontractmark", "@id=30")
        Answer(P & "search_bycontract", Tables(1))
        orders.GetWorkOrdersForContract(5)
        ' Without a phase, @PhaseID is not sent.
        Was(P & "search_bycontract", "@ID=5", "!@PhaseID")
        Assert.Single(orders.GetWorkOrdersForContract(5, 6).Tables)
        Was(P & "search_bycontract", "@PhaseID=6")
        orders.AddWorkOrderProcessNote(8, "Check weld")
        Was(P & "add_note", "@ID=8", "@Note=Check weld")
        Answer(P & "getitemid", T("ItemID", {77}))
        ' The item ID is read from the first row of the reply.
        Assert.Equal(77, orders.GetWorkOrderItemID(1))
    End Sub

    <Fact>
    Public Sub Prod20_Workstations_CrudRulesFeedbackAndCopies()
        ' The Voortman workstation rule inserts through the VM procedure, as the next check shows.
        RoundTrip(New Production.ProductionWorkStationRuleVoortman("tester", StandIn.Url), "productionworkstationrule", "IGUDX", "ProductionWorkStationRule", "")
        Assert.Equal("p_objVM_productionworkstationrule_insert", StandIn.Procedures()(0))
        Dim rules As New Production.ProductionWorkStationRule("tester", StandIn.Url)
        ' Standard workstation rules search under the alias ProductionWorkStation.
        RoundTrip(rules, "productionworkstationrule", "ISGUDXME", "ProductionWorkStationRule", "ProductionWorkStation")
        Answer("p_obj_productionworkstationrule_SectionsorItems_search", Tables(1))
        Assert.Equal("WorkShopInventory", rules.SearchSectionsandItems(10, 2, 3, 4, "UB").DataSetName)
        ' The arguments are sent out of order: 10 rows, 3 as @id, then 2, 4 and "UB" as @p1 to
        ' @p3.
        Was("p_obj_productionworkstationrule_SectionsorItems_search", "@rows=10", "@id=3", "@p1=2", "@p2=4", "@p3=UB")
        Answer("p_obj_productionworkstationruleparameters_getbyproductionworkstationruleid", Tables(1))
        Assert.Equal("ProductionWorkStationRuleParameters", rules.GetRuleParameters(3).DataSetName)
        rules.CopyRulesToVM(True)
        ' True goes out as @CleanCopy=1.
        Was("p_sup_VMCopyWorkstationRules", "@CleanCopy=1")

        ' The stations are held As Object, so each member call in the loop is resolved by name at
        ' run time. Both classes must offer the same members and reach the same procedures.
        For Each station As Object In {New Production.ProductionWorkStationVoortmanBase("tester", StandIn.Url), New Production.ProductionWorkStation("tester", StandIn.Url)}
            RoundTrip(station, "ProductionWorkStation", "ISGUDX", "ProductionWorkStation", "ProductionWorkStation")
            ' Workstations send FeedbackScript as @Script: f3 on insert and f2 on update.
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
            ' Save as new returns 8 and 9, from the standard reply and the VM reply.
            Assert.Equal({8, 9}, {station.SaveAsNew(copy), station.SaveAsNewVM(copy)})
            ' The VM copy sends the FeedbackScript column value as @Script.
            Was("p_objVM_productionworkstation_save_as_new", "@Script=script")
            Answer("p_obj_productionworkstation_getdefaultnestingdetails", Tables(1))
            Assert.Equal("ProductionWorkstationNestingDetails", station.GetNestingDetails(3).Tables(0).TableName)
            Answer("p_obj_production_workstation_feedback_parse", T("OK", {True}))
            Dim feedback = Data("Feedback", "Barcode", {"B1"}, {"B2"})
            ' Parsing is expected to return the OK flag from its reply.
            Assert.True(station.ParseFeedbackItems(3, feedback))
            ' The feedback call is expected to return False. It sends the workstation ID and all
            ' barcodes as @xml.
            Assert.False(station.FeedbackItems(3, feedback))
            Was("p_obj_production_workstation_feedback", "@ProductionWorkstationID=3", "@xml~<Barcode>B2<")
        Next
    End Sub

    <Fact>
    Public Sub Console_MoveDataTakesBatchAndTickByQuantityIdElseByWholeKey()
        ' Five instances test the matching rule one case at a time.
        StandIn.Reset()
        ' Row 1 matches console row one by quantity ID at status 2. Row 2 matches console row two
        ' by whole key at status 1. Rows 3, 4 and 5 differ from console row two in transaction,
        ' bundle and cutting plan.
        AnswerMoveData("p_obj_production_console_getprocesses_tomove", {1, 10, 20, 30, 40, 50, 1, 60, "T1", DBNull.Value, 2}, {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", 7, 1},
                       {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T9", 7, 2}, {DBNull.Value, 11, 20, 30, 41, 50, 1, DBNull.Value, "T2", DBNull.Value, 2},
                       {DBNull.Value, 11, 20, 30, 41, 50, 1, 61, "T2", 7, 2})
        Dim moves = New Production.ProductionConsole("tester", StandIn.Url).GetProcessesToMoveWithOffcuts(ConsoleRows("ProductionConsoleProcess"), Employees(), 0, False)
        Dim listing = moves.Tables("NestingResultItemListing").Rows.Cast(Of DataRow)
        ' Only the two matched rows get a WIP batch. A single differing key column leaves the
        ' batch empty.
        Assert.Equal({"W1", "W2", "", "", ""}, listing.Select(Function(r) r("WIPBatch").ToString()))
        ' The matched row at status 2 becomes False, and unmatched rows keep True even at status
        ' 2.
        Assert.Equal({False, True, True, True, True}, listing.Select(Function(r) CBool(r("Complete"))))
        ' The edits are expected to be accepted, so every row ends Unchanged.
        Assert.True(listing.All(Function(r) r.RowState = DataRowState.Unchanged))
    End Sub

    <Fact>
    Public Sub Failures_RefusedPermissionIsFalseAndProcedureErrorsReachTheCaller()
        StandIn.Reset()
        ' The stub_errors table gives a procedure name and the message its call should fail with.
        StandIn.Load(StandIn.MakeTable("stub_errors", "Procedure,Message", {"p_sup_get_user_object_permissions", "No rights"}, {"p_obj_production_lotting_lot_marks", "Mark already lotted"}),
                     StandIn.MakeTable("productionrequiredtask", "productionrequiredtaskID,Name", {1, "Weld"}))
        Dim tasks As New Production.ProductionRequiredTask("tester", StandIn.Url)
        ' A failing permission procedure is expected to yield False, not an exception.
        Assert.False(tasks.VerifyUserPermissions1(Base.BaseBusinessObject.enuSystemAction.Delete))
        ' The permission failure must not affect later calls on the same object.
        Assert.Equal("ProductionRequiredTask", tasks.GetByID(1).Tables(0).TableName)
        Dim lotting As New Production.Lotting("tester", StandIn.Url)
        ' The procedure's message is expected to reach the caller as the exception message.
        Assert.Equal("Mark already lotted", Assert.Throws(Of Exception)(Sub() lotting.LotMarks(1, 2, 3, 4, 5, Guid.Empty)).Message)

        Answer("p_obj_Production_Cutting_getbyid", T("ID", {1}), T("F", {1}), T("TransactionLineID", {10}), T("F", {1}), T("F", {1}), T("F", {1}), T("WeldedBarTransActionLineID", {11}))
        Dim cutting As New Production.ProductionCutting("tester", StandIn.Url)
        ' Building the WeldedBar relation over a bar with no parent line is expected to raise
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() cutting.GetByID(1))
    End Sub

    <Fact>
    Public Sub OptionalResultSetsAndFlags_TotalsAndOutstandingInstances()
        StandIn.Reset()
        ' Only the process result set is loaded, matching the False totals flag below.
        Answer("p_obj_production_console_getprocesses", Tables(1))
        Dim processes = New Production.ProductionConsole("tester", StandIn.Url).GetProcesses(1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, False, False, Employees(), 0)
        ' With totals off, no Totals table is added.
        Assert.Equal({"ProductionConsoleProcess"}, Names(processes))
        ' A zero employee sends no LookupID. Without the last argument, no facility is sent.
        Was("p_obj_production_console_getprocesses", "@ReturnTotals=0", "@DisplayInstances=0", "!@LocationFacilityID", "@Employees^LookupID")
        ' Both instances are complete.
        Answer("p_obj_production_control_get_tracked_taskinstances", T("ProductionRequiredTaskInstanceID,Complete", {1, True}, {2, True}))
        ' With nothing incomplete, no outstanding instance is reported.
        Assert.False(New Production.ProductionControl("tester", StandIn.Url).CheckForOutstandingTaskInstances(Data("Q", "ID", {1}), 1))
    End Sub
End Class
