' Wraps a set of production-control stored procedures behind methods that each build a
' VelveTra.Support.Database command, add the user name and their own parameters, execute it, and
' usually rename the returned tables by position so callers can use them by name. Data goes into
' the procedures mostly as a caller DataSet serialized with GetXml, so the table and column names
' in that DataSet become the XML element names the procedure reads. Each procedure fixes the order
' and count of its result sets, and the renaming code depends on both. The offcut pair must run in
' order: GetProcessesToMoveWithOffcuts builds the NestingResultAllocation and
' NestingResultItemListing DataSet with its ItemSource relation, and MoveProcessesWithOffcuts
' takes that shape back as input. The methods share only the user name, connection string and
' procedure settings given to or set in the constructor.
Imports System.Xml
Imports System.Data.OleDb
Imports VelveTra.Base

Namespace Production
''' <summary>
''' Business object for production control, set up through its base class with a move-history search
''' procedure and a get-by-id procedure. The insert, update and delete procedure names are left
''' empty, and writes happen through the dedicated procedure calls below.
''' </summary>
Public Class ProductionControl
    Inherits BaseBusinessObject

#Region " Public Functions "
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a new instance of the ProductionControl class.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Sub New(ByVal tstrUserName As String, _
                  ByVal tstrConnectString As String)

        ' The last two base arguments are empty strings. Only the user name and connection string
        ' come from the caller, and every method reuses them as @username and as the connection.
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Only the first alias gets a name. The other aliases and the search alias are cleared to
        ' empty strings.
        Me.TableAlias1 = "ProductionControl"
        Me.TableAlias2 = ""
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAliasSearch = ""

        ' Only search and get-by-id get procedure names here. The search name is the one set for
        ' the base Search that SearchProductionProcessMoveHistory hands its array to.
        Me.StoredProcInsert = ""
        Me.StoredProcUpdate = ""
        Me.StoredProcDelete = ""
        Me.StoredProcSearch = "p_obj_production_control_move_history_search"
        Me.StoredProcGetByID = "p_obj_production_control_getbyid"

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Get the processes based on the current location of the product.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetProcesses(Optional ByVal FilterBy As Integer = 0, _
                            Optional ByVal WorkOrderTypeID As Integer = -1, _
                            Optional ByVal ContractID As Integer = -1, _
                            Optional ByVal PhaseID As Integer = -1, _
                            Optional ByVal LotID As Integer = -1, _
                            Optional ByVal MarkID As Integer = -1, _
                            Optional ByVal ContractItemID As Integer = -1, _
                            Optional ByVal WorkOrderID As Integer = -1, _
                            Optional ByVal ItemID As Integer = -1, _
                            Optional ByVal Status As Integer = 1, _
                            Optional ByVal ProductionStageID As Integer = -1, _
                            Optional ByVal ProductionProcessID As Integer = -1, _
                            Optional ByVal ProductionWorkStationID As Integer = -1, _
                            Optional ByVal ItemLocationID As Integer = -1, _
                            Optional ByVal DiplayClosedWorkOrders As Boolean = False, _
                            Optional ByVal DiplayAllProcesses As Boolean = False, _
                            Optional ByVal DisplayAllStagesAndProcesses As Boolean = False) As System.Data.DataSet

        ' The three Boolean flags go to the Database helper as given, and every method in this
        ' class uses the same True, False, True combination.
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_getprocesses", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then

            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' Every filter is forwarded unchanged, including the -1 defaults, so the procedure
            ' decides how an unset filter is handled. FilterBy defaults to 0 and Status to 1.
            objDatabase.Add("@FilterBy", FilterBy)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@WorkOrderID", WorkOrderID)
            objDatabase.Add("@ItemID", ItemID)
            objDatabase.Add("@Status", Status)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDatabase.Add("@ItemLocationID ", ItemLocationID)

            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and False into 0.
            ' For example, DiplayClosedWorkOrders = True is sent as Abs(-1) = 1.
            objDatabase.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))
            objDatabase.Add("@DiplayAllProcesses ", Math.Abs(CInt(DiplayAllProcesses)))
            objDatabase.Add("@DisplayAllStagesAndProcess", Math.Abs(CInt(DisplayAllStagesAndProcesses)))

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the table.
            objDataSet.Tables(0).TableName = "ProductionControlProcess"
            ' Tables are renamed by position, so the procedure must return at least three result
            ' sets in the order processes, stages, totals. If one is missing, Tables(2) throws an
            ' index exception.
            objDataSet.Tables(1).TableName = "ProductionControlStages"
            objDataSet.Tables(2).TableName = "ProcessTotals"

            'Return the Data Set
            Return objDataSet

        End If
    End Function


    ''' <summary>
    ''' Variant of GetProcesses that drops FilterBy, WorkOrderID and Status and adds
    ''' ContractBatchID, DisplayInstances, MaximumRows and LocationFacility, calling its own
    ''' procedure. It names the three returned tables the same way, so code that reads the result by
    ''' table name works with either method.
    ''' </summary>
    Public Function GetProcesses1(Optional ByVal WorkOrderTypeID As Integer = -1, _
                            Optional ByVal ContractID As Integer = -1, _
                            Optional ByVal PhaseID As Integer = -1, _
                            Optional ByVal LotID As Integer = -1, _
                            Optional ByVal MarkID As Integer = -1, _
                            Optional ByVal ContractItemID As Integer = -1, _
                            Optional ByVal ContractBatchID As Integer = -1, _
                            Optional ByVal ItemID As Integer = -1, _
                            Optional ByVal ProductionStageID As Integer = -1, _
                            Optional ByVal ProductionProcessID As Integer = -1, _
                            Optional ByVal ProductionWorkStationID As Integer = -1, _
                            Optional ByVal ItemLocationID As Integer = -1, _
                            Optional ByVal DiplayClosedWorkOrders As Boolean = False, _
                            Optional ByVal DiplayAllProcesses As Boolean = False, _
                            Optional ByVal DisplayAllStagesAndProcesses As Boolean = False, _
                            Optional ByVal DisplayInstances As Boolean = False, _
                            Optional MaximumRows As Integer = 1000, Optional ByVal LocationFacility As Integer = -1) As System.Data.DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_getprocesses1", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then

            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' The filters mirror GetProcesses, with ContractBatchID taking the place of
            ' WorkOrderID. The -1 defaults again pass through unchanged.
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ContractBatchID", ContractBatchID)
            objDatabase.Add("@ItemID", ItemID)
            objDatabase.Add("@ProductionStageID", ProductionStageID)
            objDatabase.Add("@ProductionProcessID", ProductionProcessID)
            objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
            objDatabase.Add("@ItemLocationID", ItemLocationID)

            objDatabase.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))
            objDatabase.Add("@DiplayAllProcesses", Math.Abs(CInt(DiplayAllProcesses)))
            objDatabase.Add("@DisplayAllStagesAndProcess", Math.Abs(CInt(DisplayAllStagesAndProcesses)))
            ' Same Abs(CInt()) conversion as the other flags: True becomes 1 and False becomes 0.
            objDatabase.Add("@DisplayInstances", Math.Abs(CInt(DisplayInstances)))
            ' MaximumRows is passed as a plain integer, so with the default the procedure receives
            ' 1000.
            objDatabase.Add("@MaximumRows", MaximumRows)
            ' LocationFacility defaults to -1 like the other filters and is always sent.
            objDatabase.Add("@LocationFacility", LocationFacility)

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the table.
            objDataSet.Tables(0).TableName = "ProductionControlProcess"
            ' Same positional naming as GetProcesses: result sets 0, 1 and 2 must be processes,
            ' stages and totals.
            objDataSet.Tables(1).TableName = "ProductionControlStages"
            objDataSet.Tables(2).TableName = "ProcessTotals"

            'Return the Data Set
            Return objDataSet

        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Processes to move forwards or backwards.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetProcessesToMove(ByVal objDS As DataSet, Optional ByVal blnMoveForward As Boolean = True) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_getprocesses_tomove", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' The caller's DataSet is sent whole as XML. Its table and column names become the
            ' element names the procedure reads, so they must match what the procedure expects.
            objDatabase.Add("@XML", objDS.GetXml)
            ' Direction is converted explicitly to 1 or 0 here rather than through
            ' Math.Abs(CInt()). Both give the same value for the procedure.
            If blnMoveForward Then
                objDatabase.Add("@MoveForwards", 1)
            Else
                objDatabase.Add("@MoveForwards", 0)
            End If

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            'Name the table.
            objDataSet.Tables(0).TableName = "ProductionControlProcess"
            ' Six result sets are expected, and all six are named by position. The process rows
            ' come first, followed by item locations, inventory transactions, workstations,
            ' work-order processes and process sequence in exactly that order.
            objDataSet.Tables(1).TableName = "ItemLocation"
            objDataSet.Tables(2).TableName = "ItemInventoryTransaction"
            objDataSet.Tables(3).TableName = "ProductionWorkStation"

            objDataSet.Tables(4).TableName = "ProductionWorkOrderProcesses"
            objDataSet.Tables(5).TableName = "ProductionProcessSequence"

            'Return the Data Set
            Return objDataSet

        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Processes to move forwards or backwards.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function ProcessesMove(ByVal objDS As DataSet, _
                                Optional ByVal blnMoveForward As Boolean = True, _
                                Optional ByVal blnComplete As Boolean = False, _
                                Optional ByVal MoveSource As Integer = 1, _
                                Optional ByVal EmployeeID As Integer = 0, _
                                Optional ByVal MovedOn As String = "", _
                                Optional ByVal DeleteHistory As Boolean = False, _
                                Optional ByVal blnCompleteDocuments As Boolean = True, _
                                Optional ByVal blnCompleteTransfers As Boolean = True) As DataSet

        ' The move is described entirely by the caller's DataSet, sent as XML. The direction and
        ' completion choices ride along as parameters.
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_processes_move", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", objDS.GetXml)
            ' blnMoveForward and blnComplete are sent as the integers 1 or 0. DeleteHistory and
            ' the two completion flags further down are passed as Boolean values directly.
            If blnMoveForward Then
                objDatabase.Add("@MoveForwards", 1)
            Else
                objDatabase.Add("@MoveForwards", 0)
            End If

            If blnComplete Then
                objDatabase.Add("@Complete", 1)
            Else
                objDatabase.Add("@Complete", 0)
            End If
            'MoveSource, EmployeeID, MovedOn are used for populating the Scan Off History screen
            objDatabase.Add("@MoveSource", MoveSource)
            ' MoveSource defaults to 1 and EmployeeID to 0. Both are always sent, unlike MovedOn.
            objDatabase.Add("@EmployeeID", EmployeeID)
            ' MovedOn is added only when it is not empty. An empty string leaves the @MovedOn
            ' parameter out of the call entirely rather than sending a blank value.
            If MovedOn <> "" Then objDatabase.Add("@MovedOn", MovedOn)
            objDatabase.Add("@DeleteHistory", DeleteHistory)
            objDatabase.Add("@CompleteDocuments", blnCompleteDocuments)
            ' blnCompleteDocuments and blnCompleteTransfers both default to True, so callers must
            ' pass False explicitly to change them.
            objDatabase.Add("@CompleteTransfers", blnCompleteTransfers)

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the table.
            objDataSet.Tables(0).TableName = "Transaction"
            ' The first two result sets are always present for this naming, so the procedure must
            ' return at least two.
            objDataSet.Tables(1).TableName = "ShippingDocuments"

            ' A third result set is named only when it exists, so callers must check that the
            ' RecieveFromWorkOrder table is present before using it. With exactly two result sets,
            ' Tables.Count is 2 and this step is skipped.
            If objDataSet.Tables.Count > 2 Then
                objDataSet.Tables(2).TableName = "RecieveFromWorkOrder"
            End If

            'Return the Data Set
            Return objDataSet

        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Processes to move that share processes of a primary work order process
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetProcessesToMoveProcesses(ByVal intProductionWorkOrderProcessID As Integer, Optional ByVal blnMoveForward As Boolean = True) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_processes_move_get_processes", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' Takes a single work order process id instead of XML, and the procedure receives it
            ' as @id. The returned tables are not renamed, so callers read them by index.
            objDatabase.Add("@id", intProductionWorkOrderProcessID)
            If blnMoveForward Then
                objDatabase.Add("@MoveForwards", 1)
            Else
                objDatabase.Add("@MoveForwards", 0)
            End If

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Return the Data Set
            Return objDataSet

        End If
    End Function


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Searchs the ProductionProcessMoveHistory table in the database for specifiec values. Search
    ''' parameters are passed in via the array
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function SearchProductionProcessMoveHistory(ByVal tarrParameters() As Object) As System.Data.DataSet

        'Calls the Base Classes search method
        Return MyBase.Search(tarrParameters)

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Saves Production Work Order Process
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function ProductionControlProcessSendCAMDetails(ByVal objDSProductionControl As DataSet) As DataSet

        ' Sends the caller's production control rows as XML together with the client path. It then
        ' reshapes the three returned tables into a parent/alternate workstation structure.
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_processes_send_cam_details", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@xml", objDSProductionControl.GetXml)
            ' The client path is the folder the running assembly was loaded from, taken from
            ' Assembly.Location through Path.GetDirectoryName.
            objDatabase.Add("@ClientPath", System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location))
            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the tables for clarity
            objDataSet.Tables(0).TableName = "Workstations"
            ' Three result sets are expected: parent workstations, their alternates, then
            ' settings. Indexes 0 and 1 are also used by position when the relation is built
            ' below.
            objDataSet.Tables(1).TableName = "AlternateWorkstations"
            objDataSet.Tables(2).TableName = "FenicePlusSettings"

            'Add the TableType column so the parent workstations can be easily differentiated from the alternates
            objDataSet.Tables("Workstations").Columns.Add("TableType", GetType(Byte))
            ' Both workstation tables get a Byte TableType column, filled with 1 for parents and 2
            ' for alternates. This keeps the two kinds of rows distinguishable once they are shown
            ' or combined together.
            objDataSet.Tables("AlternateWorkstations").Columns.Add("TableType", GetType(Byte))

            For Each objRow As DataRow In objDataSet.Tables("Workstations").Rows
                objRow("TableType") = 1
            Next

            For Each objRow As DataRow In objDataSet.Tables("AlternateWorkstations").Rows
                objRow("TableType") = 2
            Next


            'Set primary key on workstations for subsequent filtering
            Dim objPrimaryKeyColumns(1) As DataColumn
            ' Workstations is keyed on OutputID, the same column the relation below joins on, so a
            ' workstation row can be looked up by its output id.
            objPrimaryKeyColumns(0) = objDataSet.Tables("Workstations").Columns("OutputID")
            ' The relation that follows links each workstation to its alternates by OutputID.
            ' Passing False creates no constraints, so an alternate whose OutputID has no parent
            ' row does not raise an error.
            objDataSet.Tables("Workstations").PrimaryKey = objPrimaryKeyColumns

            'Create relations
            objDataSet.Relations.Add("AlternateWorkstations", _
                objDataSet.Tables(0).Columns("OutputID"), _
                objDataSet.Tables(1).Columns("OutputID"), False)

            'Return the Data Set
            Return objDataSet

        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Removes all the contract items which were created for the supplied session guid
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Sub ClearSessionCAM(ByVal pstrSessionGUID As String)

        ' Runs the session clean-up procedure with only the user name and the session GUID.
        ' Nothing is returned to the caller.
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_processes_cleare_session_cam", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@SessionGUID", pstrSessionGUID)
            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the DSTV plus bar data both inventory and mark items
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function ProductionControlGetDSTVPlusData(ByVal dsDSTVPlusRecords As DataSet) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_processes_get_nested_bar_data", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", UserName)
            ' The DSTV plus records go as XML. Two result sets are expected back, inventory items
            ' first and mark items second, and they are named in that order.
            objDatabase.Add("@xml", dsDSTVPlusRecords.GetXml)
            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the tables for clarity
            objDataSet.Tables(0).TableName = "InventoryItem"
            objDataSet.Tables(1).TableName = "MarkItem"

            'Return the Data Set
            Return objDataSet

        End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the stages, processes and workstations of the work loaded data.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetProductionWorkLoadedData(Optional ByVal Current As Integer = 0, _
                            Optional ByVal WorkOrderTypeID As Integer = -1, _
                            Optional ByVal ContractID As Integer = -1, _
                            Optional ByVal PhaseID As Integer = -1, _
                            Optional ByVal LotID As Integer = -1, _
                            Optional ByVal MarkID As Integer = -1, _
                            Optional ByVal ContractItemID As Integer = -1, _
                            Optional ByVal ContractBatchID As Integer = -1, _
                            Optional ByVal ItemID As Integer = -1, _
                            Optional ByVal ItemLocationID As Integer = -1, _
                            Optional ByVal DiplayClosedWorkOrders As Boolean = False) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_get_workloaded_data", ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then

            'Add the SQL parameters.
            objDatabase.Add("@username", UserName)

            ' Current defaults to 0 and the filters to -1, and all are forwarded unchanged. The
            ' closed-work-order flag is converted to 1 or 0 with Math.Abs(CInt()).
            objDatabase.Add("@Current ", Current)
            objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
            objDatabase.Add("@ContractID", ContractID)
            objDatabase.Add("@PhaseID", PhaseID)
            objDatabase.Add("@LotID", LotID)
            objDatabase.Add("@MarkID", MarkID)
            objDatabase.Add("@ContractItemID", ContractItemID)
            objDatabase.Add("@ContractBatchID", ContractBatchID)
            objDatabase.Add("@ItemID", ItemID)
            objDatabase.Add("@ItemLocationID ", ItemLocationID)
            objDatabase.Add("@DiplayClosedWorkOrders ", Math.Abs(CInt(DiplayClosedWorkOrders)))


            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            'Name the table.
            objDataSet.Tables(0).TableName = "Stages"
            ' This positional naming needs three result sets in the order stages, processes,
            ' workstations.
            objDataSet.Tables(1).TableName = "Processes"
            objDataSet.Tables(2).TableName = "Workstations"

            'Return the Data Set
            Return objDataSet

        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Carries out batch update on the fields
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Sub ProductionControlBatchUpdate(ByVal dsWorkOrderProcess As DataSet, ByVal pintProductionProcessID As Integer, ByVal pintAfterProductionProcessID As Integer, ByVal pintBatchOption As Byte)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_batch_update", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' The work order processes go as XML together with a process id, an after-process id
            ' and a Byte batch option. This Sub returns nothing to the caller.
            objDatabase.Add("@xml", dsWorkOrderProcess.GetXml)
            objDatabase.Add("@ProductionProcessID", pintProductionProcessID)
            objDatabase.Add("@AfterProductionProcessID", pintAfterProductionProcessID)
            objDatabase.Add("@BatchOption", pintBatchOption)
            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''  Returns xml for **CAM**
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetCAMXML(ByVal ContractMarkPhaseLotItems As DataSet) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_ContractItemCAM_getXML", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' The DataSet comes back exactly as the procedure produced it, with no tables renamed,
            ' so callers reach the tables by index.
            objDatabase.Add("@XML", ContractMarkPhaseLotItems.GetXml)

            'Execute the SQL stored procedure returning a data set.

            Return CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the DXF files for all the CuttingPlans passed in
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetDXF(ByVal DXFCuttingPlans As DataSet) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_getdxf", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' Same convention as GetCAMXML: the cutting plans go as XML and the result is returned
            ' without renaming.
            objDatabase.Add("@XML", DXFCuttingPlans.GetXml)
            'Execute the SQL stored procedure returning a data set.
            Return CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''  Does the same as its parent class but additionally grabs offcut data
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetProcessesToMoveWithOffcuts(ByVal ProcessesDataset As DataSet) As DataSet

        Dim objDatabase As VelveTra.Support.Database
        Dim objColumnsToKeep As New ArrayList()
        Dim objColumnsToRemove As New ArrayList()
        Dim objOutputDS As DataSet
        Dim ProcessWithOffcuts As DataSet


        ' Works on a copy so the caller's DataSet keeps its original table name, columns and data.
        ' Every rename and removal below applies only to the copy.
        ProcessWithOffcuts = ProcessesDataset.Copy

        ' This is the list of columns allowed through to the procedure. ArrayList.Contains
        ' compares exact strings, so spelling and case must match the column names as they stand
        ' after the renames below.
        objColumnsToKeep.Add("ProductionWorkOrderProcessQuantityID")
        objColumnsToKeep.Add("ProductionWorkOrderProcessID")
        objColumnsToKeep.Add("ItemLocationID")
        objColumnsToKeep.Add("ProductionWorkstationID")
        objColumnsToKeep.Add("ProcessType")
        objColumnsToKeep.Add("QuantityAtProcess")
        objColumnsToKeep.Add("CuttingPlanID")
        objColumnsToKeep.Add("ContractMarkPhaseLotID")
        objColumnsToKeep.Add("MarkID")
        objColumnsToKeep.Add("LotID")
        objColumnsToKeep.Add("OnHold")

        ' The input must contain a ProductionControlProcess table. Renaming it changes the XML
        ' element name the procedure reads to ProductionMoveProcess.
        ProcessWithOffcuts.Tables("ProductionControlProcess").TableName = "ProductionMoveProcess"
        ' Renaming ProductionWorkStationID to ProductionWorkstationID makes it match the keep
        ' list, which uses a lower-case s. Without this rename the column would be removed.
        ProcessWithOffcuts.Tables("ProductionMoveProcess").Columns("ProductionWorkStationID").ColumnName = "ProductionWorkstationID"
        ' LinkID becomes CuttingPlanID, so its values survive the filter and reach the procedure
        ' under that name. The table must have both LinkID and ProductionWorkStationID, or these
        ' renames throw.
        ProcessWithOffcuts.Tables("ProductionMoveProcess").Columns("LinkID").ColumnName = "CuttingPlanID"

        ' Names to remove are collected first and removed in a second loop. Removing columns while
        ' enumerating the Columns collection would invalidate the enumerator.
        For Each objColumn As DataColumn In ProcessWithOffcuts.Tables("ProductionMoveProcess").Columns
            If Not objColumnsToKeep.Contains(objColumn.ColumnName) Then
                objColumnsToRemove.Add(objColumn.ColumnName)
            End If
        Next

        For Each strColumn As String In objColumnsToRemove
            ProcessWithOffcuts.Tables("ProductionMoveProcess").Columns.Remove(strColumn)
        Next

        objDatabase = New VelveTra.Support.Database("p_obj_production_control_getprocesses_tomove_with_offcuts", Me.ConnectString, True, False, True)


        objDatabase.Add("@username", Me.UserName)
        ' Only the reduced copy is serialized, so the XML holds just the listed columns under
        ' ProductionMoveProcess elements.
        objDatabase.Add("@xml", ProcessWithOffcuts.GetXml())

        objOutputDS = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        ' Two result sets are expected: allocations first, then the item listings that belong to
        ' them.
        objOutputDS.Tables(0).TableName = "NestingResultAllocation"
        objOutputDS.Tables(1).TableName = "NestingResultItemListing"

        ' ItemSource links each listing to its allocation by NestingResultAllocationID, without
        ' constraints. MoveProcessesWithOffcuts relies on this relation name and these table names
        ' when it takes the DataSet back.
        objOutputDS.Relations.Add("ItemSource", _
            objOutputDS.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"), _
            objOutputDS.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)

        Return objOutputDS

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''  Does the move handling for offcut items post move
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Sub MoveProcessesWithOffcuts(ByVal pobjDataSet As DataSet, _
                                   Optional ByVal WorkOrderTypeID As Integer = -1, _
                                   Optional ByVal ContractID As Integer = -1, _
                                   Optional ByVal PhaseID As Integer = -1, _
                                   Optional ByVal LotID As Integer = -1, _
                                   Optional ByVal MarkID As Integer = -1, _
                                   Optional ByVal ContractItemID As Integer = -1, _
                                   Optional ByVal ProductionStageID As Integer = -1, _
                                   Optional ByVal ProductionProcessID As Integer = -1, _
                                   Optional ByVal ProductionWorkStationID As Integer = -1, _
                                   Optional ByVal pintEmployeeID As Integer = 0, _
                                   Optional ByVal MovedOn As String = "")


        Dim objDatabase As VelveTra.Support.Database
        Dim objColumnsToKeep As New ArrayList()
        Dim objColumnsToRemove As New ArrayList()

        'Clean stuff up that wasnt completed.
        'Change the table name to the expected entity.
        'Remove columns from the table that are not neccessary.
        'Add the columns to the output table that are neccessary for the move.

        Dim ProcessWithOffcuts As DataSet

        ' Expects the DataSet shape produced by GetProcessesToMoveWithOffcuts, possibly edited by
        ' the caller. Copying leaves the caller's version untouched while this method reshapes it
        ' into a single flat table for the procedure.
        ProcessWithOffcuts = pobjDataSet.Copy

        ' Listings whose Complete value is False are deleted so that only completed items are
        ' moved. AcceptChanges further down commits these deletions before the XML is built.
        ' Complete must hold a value, since CBool cannot convert DBNull.
        For Each objRow As DataRow In ProcessWithOffcuts.Tables("NestingResultItemListing").Rows
            'If its not completed then remove it.
            If Not CBool(objRow.Item("Complete")) Then
                objRow.Delete()
            End If
        Next

        'Add the columns that are neccessary.
        ProcessWithOffcuts.Tables("NestingResultItemListing").Columns.Add("OffcutLength", GetType(Double))
        ' Four offcut columns are added to the listing table to receive the parent allocation's
        ' offcut values, because the allocation table is removed before sending.
        ProcessWithOffcuts.Tables("NestingResultItemListing").Columns.Add("OffcutWidth", GetType(Double))
        ProcessWithOffcuts.Tables("NestingResultItemListing").Columns.Add("OffcutArea", GetType(Double))
        ProcessWithOffcuts.Tables("NestingResultItemListing").Columns.Add("OffcutDXF", GetType(String))

        'Add the column to the result tabele that equates to the number of items.
        For Each objParentRow As DataRow In ProcessWithOffcuts.Tables("NestingResultAllocation").Rows
            ' Each allocation's listings are found with a Select filter such as
            ' NestingResultAllocationID=42 for an allocation whose id is 42. Select returns
            ' current rows only, so listings deleted above are skipped and get no offcut data.
            For Each objRow As DataRow In ProcessWithOffcuts.Tables("NestingResultItemListing").Select("NestingResultAllocationID=" & objParentRow.Item("NestingResultAllocationID").ToString)
                ' Each listing receives its parent's offcut length, width, area and DXF, so every
                ' item still carries that data once the allocation table is gone. The ItemSource
                ' relation is then removed first, because a DataSet will not remove a table that
                ' still takes part in a relation.
                objRow.Item("OffcutLength") = objParentRow.Item("OffcutLength")
                objRow.Item("OffcutWidth") = objParentRow.Item("OffcutWidth")
                objRow.Item("OffcutArea") = objParentRow.Item("OffcutArea")
                objRow.Item("OffcutDXF") = objParentRow.Item("OffcutDXF")
            Next

        Next

        'Remove the relation.
        ProcessWithOffcuts.Relations.Remove("ItemSource")

        'Remove the ResultAllocation table 
        ProcessWithOffcuts.Tables.Remove("NestingResultAllocation")

        'Name the table.
        ProcessWithOffcuts.Tables("NestingResultItemListing").TableName = "ProductionControlProcess"

        'Accept the changes.
        ProcessWithOffcuts.AcceptChanges()

        'Add column to keep.
        objColumnsToKeep.Add("ProductionWorkOrderProcessQuantityID")
        ' As in GetProcessesToMoveWithOffcuts, only listed columns reach the procedure. This list
        ' leaves out OnHold and adds the four offcut columns filled above.
        objColumnsToKeep.Add("ProductionWorkOrderProcessID")
        objColumnsToKeep.Add("ItemLocationID")
        objColumnsToKeep.Add("ProductionWorkstationID")
        objColumnsToKeep.Add("ProcessType")
        objColumnsToKeep.Add("QuantityAtProcess")
        objColumnsToKeep.Add("CuttingPlanID")
        objColumnsToKeep.Add("ContractMarkPhaseLotID")
        objColumnsToKeep.Add("MarkID")
        objColumnsToKeep.Add("LotID")

        'Add columns required for the move offcut stuff.
        objColumnsToKeep.Add("OffcutLength")
        objColumnsToKeep.Add("OffcutWidth")
        objColumnsToKeep.Add("OffcutArea")
        objColumnsToKeep.Add("OffcutDXF")

        ' The listing table now carries the name ProductionControlProcess, so that is the element
        ' name the procedure receives. Unlisted columns are again collected first and removed in a
        ' second pass.
        For Each objColumn As DataColumn In ProcessWithOffcuts.Tables("ProductionControlProcess").Columns
            If Not objColumnsToKeep.Contains(objColumn.ColumnName) Then
                objColumnsToRemove.Add(objColumn.ColumnName)
            End If
        Next

        For Each strColumn As String In objColumnsToRemove
            ProcessWithOffcuts.Tables("ProductionControlProcess").Columns.Remove(strColumn)
        Next

        objDatabase = New VelveTra.Support.Database("p_obj_production_control_move_processes_with_offcuts", Me.ConnectString, True, False, True)

        'Add the SQL parameters.
        objDatabase.Add("@username", UserName)
        ' The filter context IDs and the employee are sent alongside the XML. @MovedOn is added
        ' only when MovedOn is not empty, the same rule ProcessesMove follows.
        objDatabase.Add("@xml", ProcessWithOffcuts.GetXml)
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
        If MovedOn <> "" Then objDatabase.Add("@MovedOn", MovedOn)
        ' Executed as Scalar and the result is discarded, so the caller gets nothing back from the
        ' move.
        objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the Instances that are required at the processes
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function GetTrackedRequiredTaskInstances(ByVal objDS As DataSet, ByVal LaunchMode As Integer) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_get_tracked_taskinstances", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", objDS.GetXml)
            ' LaunchMode is forwarded as given. CheckForOutstandingTaskInstances calls the same
            ' procedure with @InstancesOnly added.
            objDatabase.Add("@LaunchMode", LaunchMode)

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            'Name the table.
            objDataSet.Tables(0).TableName = "ProductionWorkOrderProcessQuantityRequiredTaskInstance"
            ' Twenty-three result sets are named by position, so the procedure's result order must
            ' match this list exactly. These names also become the XML element names if the
            ' DataSet is later passed to UpdateTrackedRequiredTaskInstances.
            objDataSet.Tables(1).TableName = "ProductionRequiredTaskInstance"
            objDataSet.Tables(2).TableName = "ProductionRequiredTaskInstanceProperty"
            objDataSet.Tables(3).TableName = "ProductionRequiredTaskProperty"
            objDataSet.Tables(4).TableName = "ProductionRequiredTask"
            objDataSet.Tables(5).TableName = "ProductionWorkOrderProcessQuantity"
            objDataSet.Tables(6).TableName = "ProductionWorkOrderProcess"
            objDataSet.Tables(7).TableName = "ProductionWorkOrder"
            objDataSet.Tables(8).TableName = "ProductionProcess"
            objDataSet.Tables(9).TableName = "ProductionStage"
            objDataSet.Tables(10).TableName = "ProductionWorkstation"
            objDataSet.Tables(11).TableName = "ItemLocation"
            objDataSet.Tables(12).TableName = "Facility"
            objDataSet.Tables(13).TableName = "ProductionWorkOrderContract"
            objDataSet.Tables(14).TableName = "ContractItem"
            objDataSet.Tables(15).TableName = "ContractMarkItem"
            objDataSet.Tables(16).TableName = "ContractMark"
            objDataSet.Tables(17).TableName = "ContractDrawing"
            objDataSet.Tables(18).TableName = "ContractLot"
            objDataSet.Tables(19).TableName = "ContractPhase"
            objDataSet.Tables(20).TableName = "Contract"
            objDataSet.Tables(21).TableName = "Item"
            objDataSet.Tables(22).TableName = "Employee"
            'Return the Data Set
            Return objDataSet
        End If

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Updates all required task instance data back to the database
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Sub UpdateTrackedRequiredTaskInstances(ByVal objDS As DataSet)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_update_tracked_taskinstances", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            ' The whole DataSet is sent as XML, so its table and column names, such as those set
            ' by GetTrackedRequiredTaskInstances, are what the procedure sees. GetXml carries
            ' current values only, with no row-state information.
            objDatabase.Add("@XML", objDS.GetXml)
            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a true or false if there are any outstanding routes
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function CheckForOutstandingTaskInstances(ByVal objDS As DataSet, ByVal LaunchMode As Integer) As Boolean

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_control_get_tracked_taskinstances", Me.ConnectString, True, False, True)

        If objDatabase IsNot Nothing Then
            'Add the SQL parameters.
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", objDS.GetXml)
            objDatabase.Add("@LaunchMode", LaunchMode)
            ' This flag limits what the shared procedure is asked for, and only the first result
            ' set is read back, by index and without renaming.
            objDatabase.Add("@InstancesOnly", True)

            'Execute the SQL stored procedure returning a data set.
            Dim objDataSet As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

            ' Find the pending items
            Return (objDataSet.Tables(0).Select("Complete=False").Count > 0)

        End If

    End Function

#End Region
End Class
End Namespace
