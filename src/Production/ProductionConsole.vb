' Wraps the stored procedures behind a production console. It reads process rows for a set of
' contract and workstation filters, then starts, cancels, completes or moves selected rows, and
' handles bar exchange and offcut lookup for cutting. Nearly every method follows one path: take a
' DataSet from the caller, trim it to the columns one procedure expects, serialise it with GetXml,
' add scalar filters as parameters and execute. Table names link the calls: GetProcesses names its
' first table ProductionConsoleProcess, which the action methods look up by name;
' GetProcessesToMoveWithOffcuts yields the NestingResultAllocation and NestingResultItemListing
' pair the offcut methods consume; and GetBarsToBeCut yields BarsToCut and AlternateBars for the
' three bar methods.
Imports VelveTra.Base

Namespace Production
Public Class ProductionConsole
    Inherits BaseBusinessObject

    ''' <summary>
    ''' The two extra base arguments are passed as empty strings.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
        TableAlias1 = "ProductionConsole"
        TableAlias2 = ""
        TableAlias3 = ""
        TableAlias4 = ""
        TableAlias5 = ""
        TableAlias6 = ""
        TableAliasSearch = ""
        ' Every stored-procedure name property is left empty; each method below names its
        ' procedure explicitly instead.
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = ""
    End Sub

#Region "Get Processes"

    ''' <summary>
    ''' Sends every filter as a scalar parameter and returns the procedure's result sets with fixed
    ''' table names. pintProcessView and DisplayInstances go through unchanged, so their meaning is
    ''' settled by the procedure. The returned ProductionConsoleProcess table is the input that
    ''' StartProcesses, CancelProcesses, StopProcesses, MoveProcesses and the two Get methods for
    ''' offcuts and bars later receive back.
    ''' </summary>
    Public Function GetProcesses(ByVal pintProcessView As Byte, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, _
                        ByVal LotID As Integer, ByVal MarkID As Integer, ByVal ContractItemID As Integer, ByVal ContractBatchID As Integer, _
                        ByVal ProductionStageID As Integer, ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer, _
                         ByVal DisplayInstances As Boolean, ByVal ReturnTotals As Boolean, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1) As DataSet

        Dim objDatabase As New Support.Database("p_obj_production_console_getprocesses", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDatabase.Add("@ContractID", ContractID)
        objDatabase.Add("@PhaseID", PhaseID)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@MarkID", MarkID)
        objDatabase.Add("@ContractItemID", ContractItemID)
        objDatabase.Add("@ContractBatchID", ContractBatchID)
        objDatabase.Add("@ProductionStageID", ProductionStageID)
        objDatabase.Add("@ProductionProcessID", ProductionProcessID)
        objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
        objDatabase.Add("@ReturnTotals", ReturnTotals)
        objDatabase.Add("@ProcessView", pintProcessView)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        ' -1 is the "no facility" value: in that case @LocationFacilityID is not added to the call
        ' at all, rather than being sent as -1.
        If FacilityID <> -1 Then
            objDatabase.Add("@LocationFacilityID", FacilityID)
        End If

        ' Clone copies the employee table's schema but none of its rows, so when no employee is
        ' selected @Employees carries the table layout with zero rows.
        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            ' For SelectedEmployeeID = 7 the filter is "LookupID=7". The ID must exist in the
            ' caller's first employee table, because First throws when Select returns no rows.
            ' Only that one row is imported, keeping its values.
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If
        ' The employee list travels as XML text, matching the way the action methods pass rows in
        ' @xml.
        objDatabase.Add("@Employees", objDataSet.GetXml)


        ' The result is a DataSet, unlike the action methods below, which execute for a scalar and
        ' ignore it.
        Dim objProcesses As DataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        ' Later methods find this table by the name ProductionConsoleProcess, so this rename must
        ' stay in step with them.
        objProcesses.Tables(0).TableName = "ProductionConsoleProcess"

        ' A second result set is named only when there are exactly two tables; with one table no
        ' Totals table exists and callers must not assume it.
        If objProcesses.Tables.Count = 2 Then
            objProcesses.Tables(1).TableName = "Totals"
        End If

        Return objProcesses

    End Function

#End Region

#Region "Actions"

    ''' <summary>
    ''' Sends the caller's selected process rows with mode Start. Nothing is trimmed here: the whole
    ''' dataset, every column included, is serialised. actionTimeStamp is optional and is sent only
    ''' when it has a value.
    ''' </summary>
    Public Sub StartProcesses(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, _
                    ByVal DisplayInstances As Boolean, ByVal WorkOrderTypeID As Integer, Optional ByVal actionTimeStamp As DateTime? = Nothing)

        Dim objDatabase As New Support.Database("p_obj_production_console_action_processes", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        ' GetXml serialises every table in the caller's dataset, not just
        ' ProductionConsoleProcess, and the caller's dataset is left unchanged.
        objDatabase.Add("@xml", pobjDataSet.GetXml())
        objDatabase.Add("@ModificationType", Support.DatabaseOperations.Mode.Start)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        ' A Nothing timestamp leaves @ActionTimeStamp out of the call entirely.
        If actionTimeStamp.HasValue Then
            objDatabase.Add("@ActionTimeStamp", actionTimeStamp.Value)
        End If

        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If
        objDatabase.Add("@Employees", objDataSet.GetXml)

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Sub CancelProcesses(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer)

        Dim objDatabase As New Support.Database("p_obj_production_console_action_processes", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", pobjDataSet.GetXml())
        objDatabase.Add("@ModificationType", Support.DatabaseOperations.Mode.Cancel)

        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If
        objDatabase.Add("@Employees", objDataSet.GetXml)

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub


    ''' <summary>
    ''' Completes the selected process rows (mode Complete) through the same action procedure.
    ''' Unlike Start and Cancel, it first cuts the process table down to a fixed column list and the
    ''' employee table down to LookupID, then sends the current filters plus batch, move-to-quantity
    ''' and completion flags.
    ''' </summary>
    Public Sub StopProcesses(ByVal pobjDataSet As DataSet, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, ByVal LotID As Integer, _
                            ByVal MarkID As Integer, ByVal ContractItemID As Integer, ByVal ProductionStageID As Integer, _
                            ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer, ByVal BatchProcess As Boolean, _
                            ByVal MoveToQuantity As Integer, ByVal MovedOn As String, ByVal DisplayInstances As Boolean, ByVal EmployeeDataSet As DataSet, _
                            ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1, Optional ByVal actionTimeStamp As DateTime? = Nothing, _
                            Optional ByVal CompleteDocuments As Boolean = True, Optional ByVal CompleteTransfers As Boolean = True)

        ' The first list names the columns to keep; the second collects names to drop. Both are
        ' reused for the employee table after being cleared.
        Dim objColumnList As New ArrayList
        Dim objColumnRemovalList As New ArrayList

        ' The employee row is copied before any column trimming, so the Select on LookupID still
        ' sees the full source table.
        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If

        ' Columns kept in the process XML. Names listed here but absent from the table cause no
        ' error, because only columns actually present are checked.
        objColumnList.Add("ProductionWorkOrderProcessQuantityID")
        objColumnList.Add("ProductionWorkOrderProcessID")
        objColumnList.Add("ItemLocationID")
        objColumnList.Add("ProductionWorkstationID")
        objColumnList.Add("ProcessType")
        objColumnList.Add("QuantityAtProcess")
        objColumnList.Add("CuttingPlanID")
        objColumnList.Add("ContractMarkPhaseLotID")
        objColumnList.Add("MarkID")
        objColumnList.Add("LotID")
        objColumnList.Add("WIPBatch")
        objColumnList.Add("OffcutLength")
        objColumnList.Add("OffcutWidth")
        objColumnList.Add("OffcutArea")
        objColumnList.Add("OffcutDXF")
        objColumnList.Add("TransactionID")
        objColumnList.Add("ContractBundleID")

        ' Names are gathered first and removed in a second loop, because removing from a Columns
        ' collection while enumerating it throws.
        For Each objColumn As DataColumn In pobjDataSet.Tables("ProductionConsoleProcess").Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        ' These removals act on the caller's pobjDataSet directly, not on a copy, so after this
        ' call the caller's ProductionConsoleProcess table holds only the kept columns.
        For Each strColumnName As String In objColumnRemovalList
            pobjDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
        Next
        ' Clearing lets the same two lists drive the employee-table trim below.
        objColumnList.Clear()
        objColumnRemovalList.Clear()

        ' Only LookupID survives in the employee XML for this call, whereas StartProcesses and
        ' CancelProcesses send every employee column.
        objColumnList.Add("LookupID")
        For Each objColumn As DataColumn In objDataSet.Tables(0).Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objDataSet.Tables(0).Columns.Remove(strColumnName)
        Next


        ' The procedure is created only after both tables are trimmed, since GetXml on the next
        ' lines reads their current shape.
        Dim objDatabase As New Support.Database("p_obj_production_console_action_processes", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", pobjDataSet.GetXml())
        objDatabase.Add("@ModificationType", Support.DatabaseOperations.Mode.Complete)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDatabase.Add("@ContractID", ContractID)
        objDatabase.Add("@PhaseID", PhaseID)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@MarkID", MarkID)
        objDatabase.Add("@ContractItemID", ContractItemID)
        objDatabase.Add("@ProductionStageID", ProductionStageID)
        objDatabase.Add("@ProductionProcessID", ProductionProcessID)
        objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
        objDatabase.Add("@BatchProcess", BatchProcess)
        objDatabase.Add("@MoveToQuantity", MoveToQuantity)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        ' objDataSet here is the trimmed one-row (or empty) employee copy, not the caller's
        ' EmployeeDataSet.
        objDatabase.Add("@Employees", objDataSet.GetXml)
        objDatabase.Add("@CompleteDocuments", CompleteDocuments)
        objDatabase.Add("@CompleteTransfers", CompleteTransfers)
        If actionTimeStamp.HasValue Then
            objDatabase.Add("@ActionTimeStamp", actionTimeStamp.Value)
        End If
        ' As in GetProcesses, -1 means the facility parameter is left out.
        If FacilityID <> -1 Then
            objDatabase.Add("@LocationFacilityID", FacilityID)
        End If
        ' In Visual Basic, comparing a Nothing string with "" yields True, so both an empty and a
        ' Nothing MovedOn leave @MovedOn unsent.
        If Not MovedOn = "" Then
            objDatabase.Add("@MovedOn", MovedOn)
        End If
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Function GetBatchTotals(ByVal pobjDataSet As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, ByVal pintProcessView As Byte) As DataSet

        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If

        ' The same procedure name as GetProcesses; which result comes back depends on the
        ' parameters sent.
        Dim objDatabase As New Support.Database("p_obj_production_console_getprocesses", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", pobjDataSet.GetXml())

        objDatabase.Add("@ProcessView", pintProcessView)

        objDatabase.Add("@Employees", objDataSet.GetXml)

        Dim objReturnDataSet As DataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' Any tables after the first keep whatever names the execution gave them.
        objReturnDataSet.Tables(0).TableName = "BatchTotals"

        Return objReturnDataSet
    End Function

#End Region

    ''' <summary>
    ''' Collects the distinct cutting plan IDs from the caller's first table and asks the inventory
    ''' procedure for the items that belong to them. The dataset is not modified, although it is
    ''' passed ByRef.
    ''' </summary>
    Public Function GetItemInventoryList(ByRef pobjDataSet As DataSet) As DataSet
        ' ToTable with distinct = True keeps one row per value. For cutting plans 5, 5, 8 and null
        ' the result has rows 5, 8 and null, with cuttingPlanID as its only column.
        Dim objTable As DataTable = pobjDataSet.Tables(0).DefaultView.ToTable(True, "cuttingPlanID")
        ' The dataset name becomes the root element of the XML sent as @xml.
        Dim objDataSet = New DataSet("cuttingPlans")
        objDataSet.Tables.Add(objTable)
        Dim strXML As String = objDataSet.GetXml

        Dim objDatabase As New Support.Database("p_obj_production_console_get_inventory_items", connectstring, True, False, True)
        objDatabase.Add("@username", USERNAME)
        objDatabase.Add("@xml", strXML)
        Dim objReturnedDataset As dataset = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' The first result table is renamed ProductionConsoleExchangeBarSelect; other tables keep
        ' their given names.
        objReturnedDataset.Tables(0).tableName = "ProductionConsoleExchangeBarSelect"
        Return objReturnedDataset
    End Function

    ''' <summary>
    ''' Moves the selected process rows through a separate move procedure. Every filter defaults to
    ''' -1 and is always sent, so -1 reaches the procedure as a value, except FacilityID, which is
    ''' omitted at -1. The employee is passed as a plain ID (default 0), not as employee XML.
    ''' </summary>
    Public Sub MoveProcesses(ByVal pobjDataSet As DataSet, _
                            Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, _
                            Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal ProductionStageID As Integer = -1, _
                            Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal MoveToQuantity As Integer = -1, Optional ByVal pintEmployeeID As Integer = 0, _
                            Optional ByVal MovedOn As String = "", Optional ByVal DisplayInstances As Boolean = False, Optional ByVal FacilityID As Integer = -1, _
                            Optional ByVal CompleteDocuments As Boolean = True, Optional ByVal CompleteTransfers As Boolean = True)

        Dim objColumnList As New ArrayList
        Dim objColumnRemovalList As New ArrayList
        ' Copy clones schema and rows, so trimming columns below leaves the caller's dataset
        ' intact, unlike StopProcesses.
        Dim objDataSet As DataSet = pobjDataSet.Copy()

        ' Same key columns as StopProcesses, minus WIPBatch.
        objColumnList.Add("ProductionWorkOrderProcessQuantityID")
        objColumnList.Add("ProductionWorkOrderProcessID")
        objColumnList.Add("ItemLocationID")
        objColumnList.Add("ProductionWorkstationID")
        objColumnList.Add("ProcessType")
        objColumnList.Add("QuantityAtProcess")
        objColumnList.Add("CuttingPlanID")
        objColumnList.Add("ContractMarkPhaseLotID")
        objColumnList.Add("MarkID")
        objColumnList.Add("LotID")
        objColumnList.Add("OffcutLength")
        objColumnList.Add("OffcutWidth")
        objColumnList.Add("OffcutArea")
        objColumnList.Add("OffcutDXF")
        objColumnList.Add("TransactionID")
        objColumnList.Add("ContractBundleID")

        ' Same gather-then-remove pattern, applied to the copy.
        For Each objColumn As DataColumn In objDataSet.Tables("ProductionConsoleProcess").Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
        Next


        Dim objDatabase As New Support.Database("p_obj_production_console_move_processes", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", objDataSet.GetXml)
        ' pintEmployeeID is sent even when it is 0.
        objDatabase.Add("@EmployeeID", pintEmployeeID)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDatabase.Add("@ContractID", ContractID)
        objDatabase.Add("@PhaseID", PhaseID)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@MarkID", MarkID)
        objDatabase.Add("@ContractItemID", ContractItemID)
        objDatabase.Add("@ProductionStageID", ProductionStageID)
        objDatabase.Add("@ProductionProcessID", ProductionProcessID)
        objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
        objDatabase.Add("@MoveToQuantity", MoveToQuantity)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Add("@CompleteDocuments", CompleteDocuments)
        objDatabase.Add("@CompleteTransfers", CompleteTransfers)
        ' Of all the optional values, only FacilityID and MovedOn are left out when unset; every
        ' other default is sent as-is.
        If FacilityID <> -1 Then
            objDatabase.Add("@LocationFacilityID", FacilityID)
        End If
        If Not MovedOn = "" Then
            objDatabase.Add("@MovedOn", MovedOn)
        End If
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

#Region "Move Processes  With Offcuts"

    ''' <summary>
    ''' Prepares the two-table dataset used by the offcut move and stop flows. It trims a copy of
    ''' the process rows to key columns, asks the procedure for allocations and item listings, links
    ''' them by NestingResultAllocationID, then copies WIPBatch from each original process row onto
    ''' its matching listing rows. Rows with WIPStatus 2 start with Complete set to False. All edits
    ''' are accepted, so the caller gets rows in the Unchanged state.
    ''' </summary>
    Public Function GetProcessesToMoveWithOffcuts(ByVal ProcessesDataset As DataSet, ByVal EmployeeDataSet As DataSet, ByVal SelectedEmployeeID As Integer, _
                                  ByVal DisplayInstances As Boolean) As DataSet

        Dim objColumnList As New ArrayList
        Dim objColumnRemovalList As New ArrayList
        ' Works on a copy because the copy is stripped of columns the matching loop below still
        ' needs from the original.
        Dim objDataSet As DataSet = ProcessesDataset.Copy()
        Dim objNestingResultDataRows() As DataRow

        ' This copy goes into @Employees with all of its columns, as in StartProcesses.
        Dim objEmployeeDataSet As DataSet = EmployeeDataSet.Clone
        If SelectedEmployeeID > 0 Then
            objEmployeeDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If

        ' OnHold is kept for this procedure; WIPBatch and the offcut columns are not.
        objColumnList.Add("ProductionWorkOrderProcessQuantityID")
        objColumnList.Add("ProductionWorkOrderProcessID")
        objColumnList.Add("ItemLocationID")
        objColumnList.Add("ProductionWorkstationID")
        objColumnList.Add("ProcessType")
        objColumnList.Add("QuantityAtProcess")
        objColumnList.Add("CuttingPlanID")
        objColumnList.Add("ContractMarkPhaseLotID")
        objColumnList.Add("MarkID")
        objColumnList.Add("LotID")
        objColumnList.Add("OnHold")
        objColumnList.Add("TransactionID")
        objColumnList.Add("ContractBundleID")

        ' Renamed on the copy only, so the XML root table element is ProductionMoveProcess while
        ' the caller's table keeps its name.
        objDataSet.Tables("ProductionConsoleProcess").TableName = "ProductionMoveProcess"
        For Each objColumn As DataColumn In objDataSet.Tables("ProductionMoveProcess").Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objDataSet.Tables("ProductionMoveProcess").Columns.Remove(strColumnName)
        Next

        ' Built after the trim, because GetXml reads the copy's current columns.
        Dim objDatabase As New Support.Database("p_obj_production_console_getprocesses_tomove", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", objDataSet.GetXml())
        objDatabase.Add("@Employees", objEmployeeDataSet.GetXml)
        objDatabase.Add("@DisplayInstances", DisplayInstances)

        ' objDataSet is reassigned to the procedure's result; the trimmed copy is no longer used.
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        objDataSet.Tables(0).TableName = "NestingResultAllocation"
        ' The method relies on at least two result tables; Tables(1) throws if only one comes
        ' back.
        objDataSet.Tables(1).TableName = "NestingResultItemListing"

        ' The relation is named ItemSource and created without constraints (last argument False),
        ' so listing rows whose NestingResultAllocationID has no parent row are still accepted.
        ' The two offcut methods remove this relation by name.
        objDataSet.Relations.Add("ItemSource", objDataSet.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"), objDataSet.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)

        ' WIPBatch is added as an empty string column and filled only from matching original rows;
        ' listing rows with no match stay null.
        objDataSet.Tables("NestingResultItemListing").Columns.Add("WIPBatch", GetType(String))
        ' Iterates the caller's untouched ProcessesDataset, not the trimmed copy, because WIPBatch
        ' was stripped from the copy and is read here.
        For Each objDataRow As DataRow In ProcessesDataset.Tables("ProductionConsoleProcess").Rows
            ' When a quantity ID exists it alone identifies the listing rows; otherwise the
            ' composite key below is used.
            If Not IsDBNull(objDataRow("ProductionWorkOrderProcessQuantityID")) Then
                objNestingResultDataRows = objDataSet.Tables("NestingResultItemListing").Select("ProductionWorkOrderProcessQuantityID=" & objDataRow("ProductionWorkOrderProcessQuantityID").ToString)
            Else
                ' With process 10, location 5, workstation 3, mark 7, lot 2, type 1, null cutting
                ' plan, transaction T1 and bundle 4, the filter is
                ' "ProductionWorkOrderProcessID=10 And ItemLocationID=5 And
                ' ProductionWorkstationID=3 And MarkID=7 And LotID=2 And ProcessType=1 And
                ' CuttingPlanID Is Null And TransactionID='T1' And ContractBundleID=4". Nulls use
                ' "Is Null", because "=null" would match nothing. Only TransactionID is quoted as
                ' text.
                objNestingResultDataRows = objDataSet.Tables("NestingResultItemListing").Select("ProductionWorkOrderProcessID=" & objDataRow("ProductionWorkOrderProcessID").ToString _
                                          & " And ItemLocationID=" & objDataRow("ItemLocationID").ToString _
                                          & " And ProductionWorkstationID=" & objDataRow("ProductionWorkstationID").ToString _
                                          & " And MarkID=" & objDataRow("MarkID").ToString _
                                          & " And LotID=" & objDataRow("LotID").ToString _
                                          & " And ProcessType=" & objDataRow("ProcessType").ToString _
                                          & " And CuttingPlanID" & If(IsDBNull(objDataRow("CuttingPlanID")), " Is Null", "=" & objDataRow("CuttingPlanID").ToString) _
                                          & " And TransactionID='" & objDataRow("TransactionID").ToString & "'" _
                                          & " And ContractBundleID" & If(IsDBNull(objDataRow("ContractBundleID")), " Is Null", "=" & objDataRow("ContractBundleID").ToString))
            End If
            ' Several listing rows can match one process row; each receives the same WIPBatch.
            For Each objReturnedDataRow As DataRow In objNestingResultDataRows
                If Not IsDBNull(objDataRow("WIPBatch")) Then
                    objReturnedDataRow("WIPBatch") = objDataRow("WIPBatch")
                End If
                ' Only a non-null WIPStatus equal to 2 clears Complete; other values leave
                ' Complete as the procedure returned it.
                If Not IsDBNull(objReturnedDataRow("WIPStatus")) AndAlso objReturnedDataRow("WIPStatus") = 2 Then
                    objReturnedDataRow("Complete") = False
                End If
            Next
        Next
        ' Accepting these edits makes the WIPBatch and Complete values the baseline, so the caller
        ' sees only its own later changes as modifications.
        objDataSet.Tables("NestingResultItemListing").AcceptChanges()

        Return objDataSet

    End Function

    ''' <summary>
    ''' Completes rows from the offcut dataset built by GetProcessesToMoveWithOffcuts. Offcut
    ''' figures live on allocation rows, so they are first copied down onto every listing row of
    ''' that allocation. The allocation table is then dropped, and the listing table is renamed and
    ''' trimmed so its XML looks like the process XML StopProcesses sends. Every listing row is
    ''' sent, whatever its Complete value; Complete travels as a column.
    ''' </summary>
    Public Sub StopProcessesWithOffcuts(ByVal pobjDataSet As DataSet, ByVal WorkOrderTypeID As Integer, ByVal ContractID As Integer, ByVal PhaseID As Integer, ByVal LotID As Integer, _
                                        ByVal MarkID As Integer, ByVal ContractItemID As Integer, ByVal ProductionStageID As Integer, _
                                        ByVal ProductionProcessID As Integer, ByVal ProductionWorkStationID As Integer,
                                        ByVal MovedOn As String, ByVal EmployeeDataSet As DataSet, _
                                        ByVal SelectedEmployeeID As Integer, Optional ByVal FacilityID As Integer = -1, _
                                        Optional ByVal CompleteDocuments As Boolean = True, Optional ByVal CompleteTransfers As Boolean = True)

        Dim objColumnList As New ArrayList
        Dim objColumnRemovalList As New ArrayList

        Dim objDataSet As DataSet = EmployeeDataSet.Clone
        ' A copy is used, so the caller's offcut dataset keeps both tables, the relation and all
        ' columns.
        Dim objProcessesDataset As DataSet = pobjDataSet.Copy
        If SelectedEmployeeID > 0 Then
            objDataSet.Tables(0).ImportRow(EmployeeDataSet.Tables(0).Select("LookupID=" & SelectedEmployeeID.ToString).First)
        End If

        'Set Offcut Fields
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
        ' These columns are added to the listing copy empty; they hold values only where an
        ' allocation row exists and supplies them.
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutItemLocationID", GetType(Integer))
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutYardReference", GetType(String))
        objProcessesDataset.Tables("NestingResultItemListing").Columns.Add("OffcutIsScrap", GetType(Boolean))
        ' For each allocation, its listing rows are found by NestingResultAllocationID, so an
        ' allocation with ID 12 updates every listing row whose NestingResultAllocationID is 12.
        For Each objAllocationDataRow As DataRow In objProcessesDataset.Tables("NestingResultAllocation").Rows
            ' The four basic offcut columns must exist on the allocation table; reading a missing
            ' one throws.
            For Each objResultListingDataRow As DataRow In (objProcessesDataset.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & objAllocationDataRow("NestingResultAllocationID").ToString))
                objResultListingDataRow("OffcutLength") = objAllocationDataRow("OffcutLength")
                objResultListingDataRow("OffcutWidth") = objAllocationDataRow("OffcutWidth")
                objResultListingDataRow("OffcutArea") = objAllocationDataRow("OffcutArea")
                objResultListingDataRow("OffcutDXF") = objAllocationDataRow("OffcutDXF")
                ' These three columns are copied only if the allocation table has them; otherwise
                ' they stay null on the listing rows.
                If objAllocationDataRow.Table.Columns.Contains("OffcutItemLocationID") Then
                    objResultListingDataRow("OffcutItemLocationID") = objAllocationDataRow("OffcutItemLocationID")
                End If
                If objAllocationDataRow.Table.Columns.Contains("OffcutYardReference") Then
                    objResultListingDataRow("OffcutYardReference") = objAllocationDataRow("OffcutYardReference")
                End If
                If objAllocationDataRow.Table.Columns.Contains("OffcutIsScrap") Then
                    objResultListingDataRow("OffcutIsScrap") = objAllocationDataRow("OffcutIsScrap")
                End If
            Next
        Next
        ' The relation must be removed first: a DataSet refuses to remove a table that a relation
        ' still references.
        objProcessesDataset.Relations.Remove("ItemSource")
        objProcessesDataset.Tables.Remove("NestingResultAllocation")
        ' Renaming to ProductionConsoleProcess makes the XML element names match what the action
        ' procedure receives from StopProcesses.
        objProcessesDataset.Tables("NestingResultItemListing").TableName = "ProductionConsoleProcess"
        ' Accepting changes here settles the row states before the trim and serialisation.
        objProcessesDataset.AcceptChanges()

        ' Same key list as StopProcesses plus the three optional offcut columns and Complete.
        objColumnList.Add("ProductionWorkOrderProcessQuantityID")
        objColumnList.Add("ProductionWorkOrderProcessID")
        objColumnList.Add("ItemLocationID")
        objColumnList.Add("ProductionWorkstationID")
        objColumnList.Add("ProcessType")
        objColumnList.Add("QuantityAtProcess")
        objColumnList.Add("CuttingPlanID")
        objColumnList.Add("ContractMarkPhaseLotID")
        objColumnList.Add("MarkID")
        objColumnList.Add("LotID")
        objColumnList.Add("WIPBatch")
        objColumnList.Add("OffcutLength")
        objColumnList.Add("OffcutWidth")
        objColumnList.Add("OffcutArea")
        objColumnList.Add("OffcutDXF")
        objColumnList.Add("OffcutItemLocationID")
        objColumnList.Add("OffcutYardReference")
        objColumnList.Add("OffcutIsScrap")
        objColumnList.Add("Complete")
        objColumnList.Add("TransactionID")
        objColumnList.Add("ContractBundleID")

        For Each objColumn As DataColumn In objProcessesDataset.Tables("ProductionConsoleProcess").Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objProcessesDataset.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
        Next
        objColumnList.Clear()
        objColumnRemovalList.Clear()

        ' As in StopProcesses, the employee XML is cut down to LookupID.
        objColumnList.Add("LookupID")
        For Each objColumn As DataColumn In objDataSet.Tables(0).Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objDataSet.Tables(0).Columns.Remove(strColumnName)
        Next


        Dim objDatabase As New Support.Database("p_obj_production_console_action_processes", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", objProcessesDataset.GetXml())
        objDatabase.Add("@ModificationType", Support.DatabaseOperations.Mode.Complete)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDatabase.Add("@ContractID", ContractID)
        objDatabase.Add("@PhaseID", PhaseID)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@MarkID", MarkID)
        objDatabase.Add("@ContractItemID", ContractItemID)
        objDatabase.Add("@ProductionStageID", ProductionStageID)
        objDatabase.Add("@ProductionProcessID", ProductionProcessID)
        objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
        ' DisplayInstances is fixed at 1 here rather than taken from a parameter.
        objDatabase.Add("@DisplayInstances", 1)
        objDatabase.Add("@Employees", objDataSet.GetXml)
        objDatabase.Add("@CompleteDocuments", CompleteDocuments)
        objDatabase.Add("@CompleteTransfers", CompleteTransfers)
        If FacilityID <> -1 Then
            objDatabase.Add("@LocationFacilityID", FacilityID)
        End If
        If Not MovedOn = "" Then
            objDatabase.Add("@MovedOn", MovedOn)
        End If
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Moves only the ticked rows of the offcut dataset: listing rows with Complete False are
    ''' deleted, offcut figures are copied from their allocation, and the result is reshaped to
    ''' ProductionConsoleProcess before going to the move procedure. Unlike
    ''' StopProcessesWithOffcuts, Complete is used to filter and is not sent.
    ''' </summary>
    Public Sub MoveProcessesWithOffcuts(ByVal pobjDataSet As DataSet, _
                                        Optional ByVal WorkOrderTypeID As Integer = -1, Optional ByVal ContractID As Integer = -1, Optional ByVal PhaseID As Integer = -1, Optional ByVal LotID As Integer = -1, _
                                        Optional ByVal MarkID As Integer = -1, Optional ByVal ContractItemID As Integer = -1, Optional ByVal ProductionStageID As Integer = -1, _
                                        Optional ByVal ProductionProcessID As Integer = -1, Optional ByVal ProductionWorkStationID As Integer = -1, Optional ByVal pintEmployeeID As Integer = 0, _
                                        Optional ByVal MovedOn As String = "", Optional ByVal FacilityID As Integer = -1, _
                                        Optional ByVal CompleteDocuments As Boolean = True, Optional ByVal CompleteTransfers As Boolean = True)

        Dim objColumnList As New ArrayList
        Dim objColumnRemovalList As New ArrayList
        ' The caller's dataset stays whole; deletions and trims apply to this copy.
        Dim objDataSet As DataSet = pobjDataSet.Copy()

        'Remove unchecked instances
        For Each objDataRow As DataRow In objDataSet.Tables("NestingResultItemListing").Rows
            ' CBool needs a value in Complete on every row; a null there throws. Rows from
            ' GetProcessesToMoveWithOffcuts were accepted, so Delete only marks them as Deleted
            ' and the loop keeps going; the AcceptChanges below then drops them.
            If Not CBool(objDataRow("Complete")) Then
                objDataRow.Delete()
            End If
        Next
        'Set Offcut Fields
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
        ' Same offcut columns as in StopProcessesWithOffcuts.
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutItemLocationID", GetType(Integer))
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutYardReference", GetType(String))
        objDataSet.Tables("NestingResultItemListing").Columns.Add("OffcutIsScrap", GetType(Boolean))
        ' Select skips rows marked Deleted by default, so offcut values are copied only onto
        ' ticked rows.
        For Each objAllocationDataRow As DataRow In objDataSet.Tables("NestingResultAllocation").Rows
            For Each objResultListingDataRow As DataRow In (objDataSet.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & objAllocationDataRow("NestingResultAllocationID").ToString))
                objResultListingDataRow("OffcutLength") = objAllocationDataRow("OffcutLength")
                objResultListingDataRow("OffcutWidth") = objAllocationDataRow("OffcutWidth")
                objResultListingDataRow("OffcutArea") = objAllocationDataRow("OffcutArea")
                objResultListingDataRow("OffcutDXF") = objAllocationDataRow("OffcutDXF")
                If objAllocationDataRow.Table.Columns.Contains("OffcutItemLocationID") Then
                    objResultListingDataRow("OffcutItemLocationID") = objAllocationDataRow("OffcutItemLocationID")
                End If
                If objAllocationDataRow.Table.Columns.Contains("OffcutYardReference") Then
                    objResultListingDataRow("OffcutYardReference") = objAllocationDataRow("OffcutYardReference")
                End If
                If objAllocationDataRow.Table.Columns.Contains("OffcutIsScrap") Then
                    objResultListingDataRow("OffcutIsScrap") = objAllocationDataRow("OffcutIsScrap")
                End If
            Next
        Next
        ' The relation is removed before its parent table for the same reason as in
        ' StopProcessesWithOffcuts.
        objDataSet.Relations.Remove("ItemSource")
        objDataSet.Tables.Remove("NestingResultAllocation")
        objDataSet.Tables("NestingResultItemListing").TableName = "ProductionConsoleProcess"
        ' This AcceptChanges also removes the rows deleted above, so unticked rows never reach the
        ' XML.
        objDataSet.AcceptChanges()

        ' No WIPBatch or Complete here, matching the plain MoveProcesses list apart from the three
        ' optional offcut columns.
        objColumnList.Add("ProductionWorkOrderProcessQuantityID")
        objColumnList.Add("ProductionWorkOrderProcessID")
        objColumnList.Add("ItemLocationID")
        objColumnList.Add("ProductionWorkstationID")
        objColumnList.Add("ProcessType")
        objColumnList.Add("QuantityAtProcess")
        objColumnList.Add("CuttingPlanID")
        objColumnList.Add("ContractMarkPhaseLotID")
        objColumnList.Add("MarkID")
        objColumnList.Add("LotID")
        objColumnList.Add("OffcutLength")
        objColumnList.Add("OffcutWidth")
        objColumnList.Add("OffcutArea")
        objColumnList.Add("OffcutDXF")
        objColumnList.Add("OffcutItemLocationID")
        objColumnList.Add("OffcutYardReference")
        objColumnList.Add("OffcutIsScrap")
        objColumnList.Add("TransactionID")
        objColumnList.Add("ContractBundleID")

        For Each objColumn As DataColumn In objDataSet.Tables("ProductionConsoleProcess").Columns
            If Not objColumnList.Contains(objColumn.ColumnName) Then
                objColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In objColumnRemovalList
            objDataSet.Tables("ProductionConsoleProcess").Columns.Remove(strColumnName)
        Next


        Dim objDatabase As New Support.Database("p_obj_production_console_move_processes", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", objDataSet.GetXml)
        ' As in MoveProcesses, the employee is a single ID rather than employee XML.
        objDatabase.Add("@EmployeeID", pintEmployeeID)
        objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
        objDatabase.Add("@ContractID", ContractID)
        objDatabase.Add("@PhaseID", PhaseID)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@MarkID", MarkID)
        objDatabase.Add("@ContractItemID", ContractItemID)
        objDatabase.Add("@ProductionStageID", ProductionStageID)
        objDatabase.Add("@ProductionProcessID", ProductionProcessID)
        objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
        ' Fixed at 1, as in StopProcessesWithOffcuts.
        objDatabase.Add("@DisplayInstances", 1)
        objDatabase.Add("@CompleteDocuments", CompleteDocuments)
        objDatabase.Add("@CompleteTransfers", CompleteTransfers)
        If FacilityID <> -1 Then
            objDatabase.Add("@LocationFacilityID", FacilityID)
        End If
        If Not MovedOn = "" Then
            objDatabase.Add("@MovedOn", MovedOn)
        End If
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

#End Region

#Region "Exchange Bars and Get Offcuts"

    ''' <summary>
    ''' Sends a trimmed copy of the process rows to the bars procedure and returns two tables,
    ''' BarsToCut and AlternateBars. The three bar methods below all expect a dataset with both of
    ''' these names.
    ''' </summary>
    Public Function GetBarsToBeCut(ByVal ProcessesDataset As DataSet) As DataSet

        Dim strColumnList As New ArrayList
        Dim strColumnRemovalList As New ArrayList

        ' The caller's process dataset is copied, so its table name and columns stay unchanged.
        Dim objDataSet As DataSet = ProcessesDataset.Copy()

        ' This list additionally keeps WorkOrderTypeID.
        strColumnList.Add("ProductionWorkOrderProcessQuantityID")
        strColumnList.Add("ProductionWorkOrderProcessID")
        strColumnList.Add("ItemLocationID")
        strColumnList.Add("ProductionWorkstationID")
        strColumnList.Add("CuttingPlanID")
        strColumnList.Add("ContractMarkPhaseLotID")
        strColumnList.Add("MarkID")
        strColumnList.Add("LotID")
        strColumnList.Add("OnHold")
        strColumnList.Add("ProcessType")
        strColumnList.Add("WorkOrderTypeID")
        strColumnList.Add("QuantityAtProcess")
        strColumnList.Add("TransactionID")
        strColumnList.Add("ContractBundleID")

        ' Renamed to ProductionMoveProcess on the copy, the same root element name
        ' GetProcessesToMoveWithOffcuts sends.
        objDataSet.Tables("ProductionConsoleProcess").TableName = "ProductionMoveProcess"
        For Each objColumn As DataColumn In objDataSet.Tables("ProductionMoveProcess").Columns
            If Not strColumnList.Contains(objColumn.ColumnName) Then
                strColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In strColumnRemovalList
            objDataSet.Tables("ProductionMoveProcess").Columns.Remove(strColumnName)
        Next

        Dim objDatabase As New Support.Database("p_obj_production_console_getbars_tocut", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@XML", objDataSet.GetXml)
        Dim returnedDataSet As DataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        ' The procedure must return at least two result sets; Tables(1) throws otherwise.
        returnedDataSet.Tables(0).TableName = "BarsToCut"
        returnedDataSet.Tables(1).TableName = "AlternateBars"

        Return returnedDataSet

    End Function

    ''' <summary>
    ''' Sends only the actual tracking ID and cast reference of each bar in BarsToCut. AlternateBars
    ''' is dropped from a copy first, so the caller's dataset keeps both tables.
    ''' </summary>
    Public Sub UpdateBarsToCut(ByVal BarsDataset As DataSet)

        ' A fixed string array of kept columns; every other BarsToCut column is stripped from the
        ' copy.
        Dim strColumnList() As String = {"ActualItemInventoryTrackingGuidID", "ActualCastReference"}
        Dim strColumnRemovalList As New ArrayList
        Dim objDataSet As DataSet = BarsDataset.Copy()

        ' Tables.Remove throws if AlternateBars is absent, so the dataset must be shaped like the
        ' one GetBarsToBeCut returns.
        objDataSet.Tables.Remove("AlternateBars")
        For Each objColumn As DataColumn In objDataSet.Tables("BarsToCut").Columns
            If Not strColumnList.Contains(objColumn.ColumnName) Then
                strColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In strColumnRemovalList
            objDataSet.Tables("BarsToCut").Columns.Remove(strColumnName)
        Next

        Dim objDatabase As New Support.Database("p_obj_production_console_updatebars_tocut", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@XML", objDataSet.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Sends each bar's allocation ID, planned and actual tracking IDs and a SwapBarLocations value
    ''' to the exchange procedure, using the same copy, drop and trim steps as UpdateBarsToCut.
    ''' </summary>
    Public Sub ExchangeBarsToCut(ByVal BarsDataset As DataSet)

        ' SwapBarLocations is kept only if the caller's BarsToCut table has such a column; names
        ' missing from the table are simply never removed.
        Dim strColumnList() As String = {"NestingResultAllocationID", "ItemInventoryTrackingGuidID", "ActualItemInventoryTrackingGuidID", "SwapBarLocations"}
        Dim strColumnRemovalList As New ArrayList
        Dim objDataSet As DataSet = BarsDataset.Copy()


        objDataSet.Tables.Remove("AlternateBars")
        For Each objColumn As DataColumn In objDataSet.Tables("BarsToCut").Columns
            If Not strColumnList.Contains(objColumn.ColumnName) Then
                strColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In strColumnRemovalList
            objDataSet.Tables("BarsToCut").Columns.Remove(strColumnName)
        Next

        Dim objDatabase As New Support.Database("p_obj_production_console_exchangebars_tocut", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@XML", objDataSet.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Sends just the allocation IDs from BarsToCut and returns the offcut inventory the procedure
    ''' finds for them.
    ''' </summary>
    Public Function GetOffcuts(ByVal BarsDataset As DataSet) As DataSet

        ' NestingResultAllocationID is the only column left, so the XML holds one ID per bar row.
        Dim strColumnList() As String = {"NestingResultAllocationID"}
        Dim strColumnRemovalList As New ArrayList
        Dim objDataSet As DataSet = BarsDataset.Copy()

        objDataSet.Tables.Remove("AlternateBars")
        For Each objColumn As DataColumn In objDataSet.Tables("BarsToCut").Columns
            If Not strColumnList.Contains(objColumn.ColumnName) Then
                strColumnRemovalList.Add(objColumn.ColumnName)
            End If
        Next
        For Each strColumnName As String In strColumnRemovalList
            objDataSet.Tables("BarsToCut").Columns.Remove(strColumnName)
        Next

        Dim objDatabase As New Support.Database("p_obj_production_console_offcuts_tocut", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@XML", objDataSet.GetXml)
        Dim returnedDataSet As DataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        ' Only the first result table is renamed, to Inventory.
        returnedDataSet.Tables(0).TableName = "Inventory"

        Return returnedDataSet

    End Function

#End Region

End Class
End Namespace
