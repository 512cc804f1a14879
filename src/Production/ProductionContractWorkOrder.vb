' Lists the marks and mark items of a contract listing, issues them to production work orders and
' unissues them, and runs the checks and graph queries used while building those orders, all
' through stored procedures. Each public method builds a new Support.Database for one procedure,
' adds @username from the base object, and executes once. The only shared state is the user name
' and connection string held by the base class. The wizard flow is keyed by a session GUID:
' Create...Template... calls stage records, Get...Template... reads them back as a five-table
' DataSet, and CreateProductionWorkOrdersMark or CreateProductionWorkOrdersItem prune that DataSet
' and send it as XML for batch insertion. RemoveTempWizardRecords clears the staged rows for a
' session.
Namespace Production

''' <summary>
''' Business object for contract work orders. Reads come back as DataSets whose tables are renamed
''' by position, and writes send DataSets serialised with GetXml, so the table and column names set
''' here become the XML element names the procedures receive.
''' </summary>
Public Class ProductionContractWorkOrder
    Inherits VelveTra.Base.BaseBusinessObject

#Region "Constructors"
    ''' <summary>
    ''' Passes the credentials to the base object with two empty strings, then names only the search
    ''' and get-by-ID procedures. The insert, update, delete, export, import and delete-by-ID slots
    ''' are set to empty strings, and the methods below name their own procedures.
    ''' </summary>
    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ProductionContractWorkOrder"
        TableAlias2 = "ProductionContractWorkOrder_Meta"
        TableAlias3 = ""
        TableAlias4 = ""

        'Define Aliases to be used for search
        TableAliasSearch = "ProductionContractWorkOrder"

        'stored procedures for DB update
        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""

        'Define Stored procedures to be used
        StoredProcSearch = "p_obj_production_contract_work_order_search"
        StoredProcGetByID = "p_obj_production_contract_work_order_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = ""
    End Sub
#End Region

#Region "Public Functions"
    Function GetMarkItems(ByVal pintContractListingID As Integer,
                          Optional ByVal DisplayInstances As Boolean = False,
                          Optional ByVal filters As List(Of Object) = Nothing) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_get_mark_items", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", pintContractListingID)
        objDatabase.Add("@DisplayInstances", DisplayInstances)

        If (filters IsNot Nothing) Then
            ' Each Count check stops a short list from raising an index error. A Nothing entry
            ' leaves that parameter out, so the procedure uses its own default.
            If (filters.Count >= 1) Then If (filters(0) IsNot Nothing) Then objDatabase.Add("@PhaseID", filters(0))
            If (filters.Count >= 2) Then If (filters(1) IsNot Nothing) Then objDatabase.Add("@LotID", filters(1))
            If (filters.Count >= 3) Then If (filters(2) IsNot Nothing) Then objDatabase.Add("@ItemTypeID", filters(2))
            If (filters.Count >= 4) Then If (filters(3) IsNot Nothing) Then objDatabase.Add("@SectionTypeID", filters(3))
            ' The text filters (SectionSize, Item, CuttingPlans) are also skipped when they are
            ' empty strings, not only when they are Nothing.
            If (filters.Count >= 5) Then If (Not String.IsNullOrEmpty(filters(4))) Then objDatabase.Add("@SectionSize", filters(4))
            If (filters.Count >= 6) Then If (filters(5) IsNot Nothing) Then objDatabase.Add("@ItemID", filters(5))
            If (filters.Count >= 7) Then If (Not String.IsNullOrEmpty(filters(6))) Then objDatabase.Add("@Item", filters(6))
            If (filters.Count >= 8) Then If (Not String.IsNullOrEmpty(filters(7))) Then objDatabase.Add("@CuttingPlans", filters(7))
            If (filters.Count >= 9) Then If (filters(8) IsNot Nothing) Then objDatabase.Add("@ContractBatchID", filters(8))
            If (filters.Count >= 10) Then If (filters(9) IsNot Nothing) Then objDatabase.Add("@ContractBundleID", filters(9))
        End If

        Dim objDataSet As DataSet = CType(objDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        ' Tables are named by position, so the procedure must return at least three result sets in
        ' this order, or Tables(2) raises an index error.
        objDataSet.DataSetName = "UnIssuedMarkItems"
        objDataSet.Tables(0).TableName = "UnIssuedMarkItems"
        objDataSet.Tables(1).TableName = "IssuedMarkItems"
        objDataSet.Tables(2).TableName = "MarkItemCount"


        Return objDataSet
    End Function

    ''' <summary>
    ''' Same positional filter list as GetMarkItems, but indexes 7 and 8 (CuttingPlans,
    ''' ContractBatchID) are never sent, while index 9 is still read. Callers can therefore share
    ''' one ten-slot list between both methods.
    ''' </summary>
    Function GetMarks(ByVal pintContractListingID As Integer,
                      Optional ByVal DisplayInstances As Boolean = False,
                      Optional ByVal filters As List(Of Object) = Nothing) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_get_marks", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", pintContractListingID)
        objDatabase.Add("@DisplayInstances", DisplayInstances)

        If (filters IsNot Nothing) Then
            If (filters.Count >= 1) Then If (filters(0) IsNot Nothing) Then objDatabase.Add("@PhaseID", filters(0))
            If (filters.Count >= 2) Then If (filters(1) IsNot Nothing) Then objDatabase.Add("@LotID", filters(1))
            If (filters.Count >= 3) Then If (filters(2) IsNot Nothing) Then objDatabase.Add("@ItemTypeID", filters(2))
            If (filters.Count >= 4) Then If (filters(3) IsNot Nothing) Then objDatabase.Add("@SectionTypeID", filters(3))
            If (filters.Count >= 5) Then If (Not String.IsNullOrEmpty(filters(4))) Then objDatabase.Add("@SectionSize", filters(4))
            If (filters.Count >= 6) Then If (filters(5) IsNot Nothing) Then objDatabase.Add("@ItemID", filters(5))
            If (filters.Count >= 7) Then If (Not String.IsNullOrEmpty(filters(6))) Then objDatabase.Add("@Item", filters(6))
            If (filters.Count >= 10) Then If (filters(9) IsNot Nothing) Then objDatabase.Add("@ContractBundleID", filters(9))
        End If

        Dim objDataSet As DataSet = CType(objDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)

        ' The procedure must return a CoveredMark column in both the unissued and issued tables.
        ' Columns.Remove by name raises an ArgumentException when the column is absent. The column
        ' is dropped from those two tables before the DataSet is returned.
        objDataSet.DataSetName = "Marks"
        objDataSet.Tables(0).TableName = "UnIssuedMarks"
        objDataSet.Tables(0).Columns.Remove("CoveredMark")
        objDataSet.Tables(1).TableName = "IssuedMarks"
        objDataSet.Tables(1).Columns.Remove("CoveredMark")
        objDataSet.Tables(2).TableName = "MarkCount"
        Return objDataSet
    End Function

    ''' <summary>
    ''' Unissues one mark from a work order by its IDs. It uses the same procedure as the XML
    ''' overloads and the mark-item overloads, and only the parameter names added tell the procedure
    ''' which case applies.
    ''' </summary>
    Sub UnIssueMarks(ByVal pintProductionWorkOrderID As Integer, _
                     ByVal pintContractMarkPhaseLotID As Integer, _
                     ByVal pintLotID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@WorkOrderID", pintProductionWorkOrderID)
        objDatabase.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
        objDatabase.Add("@LotID", pintLotID)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Sub UnIssueMarks(ByVal dsMarks As DataSet)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@XML", dsMarks.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Unissues one mark item from a work order. The cutting plan is passed as an integer beside
    ''' the phase-lot item ID.
    ''' </summary>
    Sub UnIssueMarkItems(ByVal pintProductionWorkOrderID As Integer, _
                         ByVal pintContractMarkPhaseLotItemID As Integer, _
                         ByVal pintCuttingPlan As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@WorkOrderID", pintProductionWorkOrderID)
        objDatabase.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
        objDatabase.Add("@CuttingPlan", pintCuttingPlan)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Sub UnIssueMarkItems(ByVal dsMarkItems As DataSet)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_deletebyid", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@XML", dsMarkItems.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Sends the IDs of the rows flagged Uncut to the unissue procedure. The input must contain the
    ''' ItemSource relation and the NestingResultAllocation, NestingResult and
    ''' NestingResultItemListing tables, plus an Uncut column. For example, five listing rows with
    ''' two flagged Uncut=True produce XML with two NestingResultItemListing elements, each holding
    ''' only NestingResultItemListingID.
    ''' </summary>
    Sub UnIssueMarkItems_By_NRIL(ByVal NestingResultItemListing As DataSet)
        ' Clone copies the schema without rows, so only the rows imported below reach the XML, and
        ' the caller's DataSet is not modified.
        Dim NestingResultDataSet As DataSet = NestingResultItemListing.Clone()
        Dim NestingResult_Rows() As DataRow
        Dim NestingResult_Row As DataRow
        Dim column As DataColumn

        ' The relation is removed first because a table that takes part in a relation cannot be
        ' removed from the DataSet.
        NestingResultDataSet.Relations.Remove("ItemSource")
        NestingResultDataSet.Tables.Remove("NestingResultAllocation")
        NestingResultDataSet.Tables.Remove("NestingResult")

        ' Select filters on the original table, and ImportRow copies each matching row's values
        ' into the clone, keeping its row state.
        NestingResult_Rows = NestingResultItemListing.Tables("NestingResultItemListing").Select("Uncut=True")
        For Each NestingResult_Row In NestingResult_Rows
            NestingResultDataSet.Tables("NestingResultItemListing").ImportRow(NestingResult_Row)
        Next

        ' The loop walks the original's column collection while removing from the clone's, which
        ' avoids changing a collection during its own enumeration. The result keeps the ID column
        ' alone.
        For Each column In NestingResultItemListing.Tables("NestingResultItemListing").Columns
            If column.ColumnName <> "NestingResultItemListingID" Then
                NestingResultDataSet.Tables("NestingResultItemListing").Columns.Remove(column.ColumnName)
            End If
        Next

        Dim objDatabase As New Support.Database("p_obj_production_contract_work_order_contract_deleteby_NRIL", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@NestingResultItemListing", NestingResultDataSet.GetXml())

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Same pattern as UnIssueMarkItems_By_NRIL for work order contract rows flagged UnIssue=True.
    ''' The input must have the ItemSource relation and the five tables named here, and only
    ''' ProductionWorkOrderContractID is sent for each flagged row.
    ''' </summary>
    Sub UnIssue_By_PWOC(ByVal ProductionWorkOrderContract As DataSet)
        Dim WorkOrderContractDataSet As DataSet = ProductionWorkOrderContract.Clone()

        Dim NestingResult_Rows() As DataRow
        Dim NestingResult_Row As DataRow
        Dim column As DataColumn

        ' The relation goes before any table, since a table in a relation cannot be removed. Four
        ' tables are then dropped so that only ProductionWorkOrderContract appears in the XML.
        WorkOrderContractDataSet.Relations.Remove("ItemSource")
        WorkOrderContractDataSet.Tables.Remove("ContractDetailedCADListing")
        WorkOrderContractDataSet.Tables.Remove("RecordTypeCounts")
        WorkOrderContractDataSet.Tables.Remove("NestedMarkItems")
        WorkOrderContractDataSet.Tables.Remove("ProductionWorkOrder")

        NestingResult_Rows = ProductionWorkOrderContract.Tables("ProductionWorkOrderContract").Select("UnIssue=True")
        For Each NestingResult_Row In NestingResult_Rows
            WorkOrderContractDataSet.Tables("ProductionWorkOrderContract").ImportRow(NestingResult_Row)
        Next

        ' Columns are read from the original table and removed from the clone, leaving one ID
        ' column per imported row.
        For Each column In ProductionWorkOrderContract.Tables("ProductionWorkOrderContract").Columns
            If column.ColumnName <> "ProductionWorkOrderContractID" Then
                WorkOrderContractDataSet.Tables("ProductionWorkOrderContract").Columns.Remove(column.ColumnName)
            End If
        Next

        Dim objDatabase As New Support.Database("p_obj_production_contract_work_order_contract_deleteby_PWOC", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@ProductionWorkOrderContract", WorkOrderContractDataSet.GetXml())
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Unissues a single work order contract by ID through a different procedure from the XML
    ''' overload. DeleteWorkOrder is passed through for the procedure to act on.
    ''' </summary>
    Sub UnIssue_By_PWOC(ByVal ProductionWorkOrderContractID As Integer, ByVal DeleteWorkOrder As Boolean)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_contract_work_order_contract_deletebyid", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@WorkOrderContractID", ProductionWorkOrderContractID)
        objDatabase.Add("@DeleteWorkOrder", DeleteWorkOrder)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Deletes the staged template records for one wizard session GUID. This is the same key used
    ''' by the Create...Template... and Get...Template... methods.
    ''' </summary>
    Sub RemoveTempWizardRecords(ByVal pstrSessionGuid As String)

        Dim objDatabase As New Support.Database("p_obj_productionworkorder_template_delete", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)

        objDatabase.Add("@SessionGUID", pstrSessionGuid)

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub
    Sub CreateProductionWorkOrderTemplateMark(ByVal pstrSessionGuid As String, ByVal pFacilityID As Integer,
                                              ByVal pintMarkID As Integer, ByVal pintQuantity As Integer,
                                              ByVal ContractMarkPhaseLotID As Integer, ByVal LotID As Integer,
                                              ByVal IsAssemblyMark As Boolean, ByVal pintLicenceMode As Short, ByVal ContractMarkInstanceID As Integer,
                                              ByVal transactionID As String, ByVal contractBundleID As Integer, Optional ByVal pintWorkshopID As Integer = -1)
        Dim objDatabase As New Support.Database("p_obj_productionworkorder_template_create_wrapper", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)

        objDatabase.Add("@GUID", pstrSessionGuid)

        objDatabase.Add("@MarkID", pintMarkID)
        objDatabase.Add("@Quantity", pintQuantity)
        objDatabase.Add("@LotID", LotID)
        objDatabase.Add("@IsAssemblyMark", IsAssemblyMark)
        objDatabase.Add("@MISVersion", pintLicenceMode)
        objDatabase.Add("@WorkshopID", pintWorkshopID)
        objDatabase.Add("@FacilityID", pFacilityID)
        objDatabase.Add("@TransactionID", transactionID)
        ' The three optional IDs are added only when greater than zero, so zero or a negative
        ' value means "not given". For example, phase lot 0, bundle 5 and instance 0 add only
        ' @ContractBundleID = 5.
        If ContractMarkPhaseLotID > 0 Then
            objDatabase.Add("@ContractMarkPhaseLotID", ContractMarkPhaseLotID)
        End If

        If contractBundleID > 0 Then
            objDatabase.Add("@ContractBundleID", contractBundleID)
        End If

        If ContractMarkInstanceID > 0 Then
            objDatabase.Add("@ContractMarkInstanceID", ContractMarkInstanceID)
        End If

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)


    End Sub
    ''' <summary>
    ''' Reads back the session's staged marks. Passing RecordTypes.Mark selects the mark variant of
    ''' the same procedure used for items.
    ''' </summary>
    Function GetProductionWorkOrderTemplateMarks(ByVal pstrSessionGuid As String, ByVal pintOptimizationMode As Byte) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_template_get", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@SessionGUID", pstrSessionGuid)

        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Mark)

        objDatabase.Add("@OptimizationMode", pintOptimizationMode)

        Dim dsRecords As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        ' These five names are the ones CreateProductionWorkOrdersMark looks up by name. Renaming
        ' any of them here breaks that method, and the procedure must return at least five result
        ' sets.
        dsRecords.DataSetName = "ProductionWorkOrders"
        dsRecords.Tables(0).TableName = "ProductionWorkOrder"
        dsRecords.Tables(1).TableName = "ProductionWorkOrderTemplate"
        dsRecords.Tables(2).TableName = "ProductionWorkOrderTemplateProcess"
        dsRecords.Tables(3).TableName = "TypeCounts"
        dsRecords.Tables(4).TableName = "UnIssuedMarks"



        Return dsRecords

    End Function
    ''' <summary>
    ''' Prunes the DataSet from GetProductionWorkOrderTemplateMarks to the columns the batch insert
    ''' needs, then sends it as XML. The DataSet is changed in place, so the caller's copy loses two
    ''' tables and many columns afterwards.
    ''' </summary>
    Sub CreateProductionWorkOrdersMark(ByRef pobjDS As DataSet, ByVal DisplayInstances As Boolean)

        ' Keep-lists: any column not named in these arrays is removed from the matching table
        ' before serialisation.
        Dim pwoColumns() As String = {"ProductionWorkOrderID",
                                      "Ignore",
                                      "Description",
                                      "MarkID",
                                      "Mark",
                                      "ProductionWorkOrderTemplateID",
                                      "Quantity"}

        Dim pwotpColumns() As String = {"ProductionWorkOrderTemplateID",
                                        "ProductionProcessID",
                                        "PerUnitMinutes",
                                        "FixedMinutes",
                                        "DefaultProductionWorkStationID",
                                        "DefaultItemLocationID",
                                        "ProcessNumber",
                                        "DisplayTimeUnitID"}

        Dim markColumns() As String = {"ProductionWorkOrderID",
                                       "ContractMarkPhaseLotID",
                                       "MarkID",
                                       "AssemblyMark",
                                       "Quantity",
                                       "LotID",
                                       "_group_pwo_id"}

        ' Both time columns must exist, because removing a missing column by name raises an
        ' ArgumentException. The template and count tables are dropped whole, so they never appear
        ' in the XML.
        pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove("Total Time")
        pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove("Total Minutes")
        pobjDS.Tables.Remove("ProductionWorkOrderTemplate")
        pobjDS.Tables.Remove("TypeCounts")


        ' Iterating a Clone's columns lets columns be removed from the live table without changing
        ' the collection being enumerated. For example, a ProductionWorkOrder table with Mark,
        ' Status and Quantity keeps Mark and Quantity and loses Status.
        For Each column As DataColumn In pobjDS.Tables("ProductionWorkOrder").Clone().Columns
            If Not pwoColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("ProductionWorkOrder").Columns.Remove(column.ColumnName)
            End If
        Next

        For Each column As DataColumn In pobjDS.Tables("ProductionWorkOrderTemplateProcess").Clone().Columns
            If Not pwotpColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove(column.ColumnName)
            End If
        Next

        For Each column As DataColumn In pobjDS.Tables("UnIssuedMarks").Clone().Columns
            If Not markColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("UnIssuedMarks").Columns.Remove(column.ColumnName)
            End If
        Next

        ' The rename gives the XML an UnIssued element, the same name the item variant produces.
        ' RecordTypeID then tells the batch procedure which kind of row it is.
        pobjDS.Tables("UnIssuedMarks").TableName = "UnIssued"

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@XML", pobjDS.GetXml)
        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Mark)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Sub CreateProductionWorkOrderTemplateMarkItem(ByVal pstrSessionGuid As String, ByVal pFacilityID As Integer,
                                                  ByVal pintContractItemID As Integer, ByVal pintContractMarkPhaseLotItemID As Integer,
                                                  ByVal pLinkID As Integer,
                                                  ByVal pintLicenceMode As Short,
                                                  ByVal ContractMarkItemInstanceID As Integer, ByVal transactionID As String, ByVal contractBundleID As Integer,
                                                  ByVal markID As Integer, ByVal markItemID As Integer, Optional ByVal pblnUseCam As Boolean = False, Optional ByVal pintWorkshopID As Integer = -1)
        Dim objDatabase As New Support.Database("p_obj_productionworkorder_template_create_wrapper", Me.ConnectString, True, False, True)
        objDatabase.Add("@username", Me.UserName)

        objDatabase.Add("@GUID", pstrSessionGuid)


        objDatabase.Add("@ContractItemID", pintContractItemID)
        objDatabase.Add("@LinkID", pLinkID)
        objDatabase.Add("@UseCAM", pblnUseCam)
        objDatabase.Add("@MISVersion", pintLicenceMode)
        objDatabase.Add("@WorkshopID", pintWorkshopID)
        objDatabase.Add("@FacilityID", pFacilityID)
        objDatabase.Add("@TransactionID", transactionID)
        objDatabase.Add("@MarkID", markID)
        objDatabase.Add("@MarkItemID", markItemID)
        ' As with marks, the phase-lot item, bundle and instance IDs are added only when positive,
        ' so zero stands for "not given".
        If pintContractMarkPhaseLotItemID > 0 Then
            objDatabase.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
        End If

        If contractBundleID > 0 Then
            objDatabase.Add("@ContractBundleID", contractBundleID)
        End If

        If ContractMarkItemInstanceID > 0 Then
            objDatabase.Add("@ContractMarkItemInstanceID", ContractMarkItemInstanceID)
        End If

        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Sub CreateProductionWorkOrderTemplateMarkItemByDataSet(ByVal pstrSessionGuid As String, ByVal facilityId As Integer, ByVal selectedMarkItems As DataSet, ByVal workshopId As Integer)

        Dim SelectedItemsDatasetCopy = selectedMarkItems.Copy()
        ' Although named columnsToRemove, this array lists the columns that survive. The filter
        ' below removes every column not in it.
        Dim columnsToRemove() As String = {"ContractMarkPhaseLotItemID", "CuttingPlan", "ContractMarkItemInstanceID", "TransactionID", "ContractBundleID", "ContractItemID", "MarkID", "MarkItemID"}
        ' Columns are enumerated from a schema clone of the original and removed from the copy.
        ' For example, a table with MarkID, Weight and CuttingPlan keeps MarkID and CuttingPlan.
        For Each column As DataColumn In selectedMarkItems.Tables(0).Clone().Columns.Cast(Of DataColumn).Where(Function(column1) Not columnsToRemove.Contains(column1.ColumnName))
            SelectedItemsDatasetCopy.Tables(0).Columns.Remove(column.ColumnName)
        Next
        ' The mark variant also uses UnIssuedItems, so the wrapper reads one element name for both
        ' kinds of set load.
        SelectedItemsDatasetCopy.Tables(0).TableName = "UnIssuedItems"

        Dim objDatabase As New Support.Database("p_obj_productionworkorder_template_create_wrapper", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@GUID", pstrSessionGuid)
        objDatabase.Add("@WorkshopID", workshopId)
        objDatabase.Add("@FacilityID", facilityId)
        objDatabase.Add("@IgnoreTemplateLogic", True)
        objDatabase.Add("@SetLoadXML", SelectedItemsDatasetCopy.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Mark counterpart of the dataset staging call: same wrapper, flags and table name, with a
    ''' different list of surviving columns.
    ''' </summary>
    Sub CreateProductionWorkOrderTemplateMarkByDataSet(ByVal pstrSessionGuid As String, ByVal facilityId As Integer, ByVal selectedMarkItems As DataSet, ByVal workshopId As Integer)

        Dim SelectedItemsDatasetCopy = selectedMarkItems.Copy()
        ' As in the item variant, the array holds the columns to keep, not the ones to drop.
        Dim columnsToRemove() As String = {"ContractMarkPhaseLotID", "AssemblyMark", "ContractMarkInstanceID", "MarkID", "LotID", "Quantity", "TransactionID", "ContractBundleID"}
        For Each column As DataColumn In selectedMarkItems.Tables(0).Clone().Columns.Cast(Of DataColumn).Where(Function(column1) Not columnsToRemove.Contains(column1.ColumnName))
            SelectedItemsDatasetCopy.Tables(0).Columns.Remove(column.ColumnName)
        Next
        SelectedItemsDatasetCopy.Tables(0).TableName = "UnIssuedItems"

        Dim objDatabase As New Support.Database("p_obj_productionworkorder_template_create_wrapper", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@GUID", pstrSessionGuid)
        objDatabase.Add("@WorkshopID", workshopId)
        objDatabase.Add("@FacilityID", facilityId)
        objDatabase.Add("@IgnoreTemplateLogic", True)
        objDatabase.Add("@SetLoadXML", SelectedItemsDatasetCopy.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Item counterpart of GetProductionWorkOrderTemplateMarks. It passes RecordTypes.Item and also
    ''' sends DisplayInstances.
    ''' </summary>
    Function GetProductionWorkOrderTemplateMarkItems(ByVal pstrSessionGuid As String, ByVal pintOptimizationMode As Byte, DisplayInstances As Boolean) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_template_get", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@SessionGUID", pstrSessionGuid)

        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Item)

        objDatabase.Add("@OptimizationMode", pintOptimizationMode)
        objDatabase.Add("@DisplayInstances", DisplayInstances)

        Dim dsRecords As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        ' The fifth table is named UnIssuedMarkItems, the name CreateProductionWorkOrdersItem
        ' prunes and renames, so the two names must stay in step.
        dsRecords.DataSetName = "ProductionWorkOrders"
        dsRecords.Tables(0).TableName = "ProductionWorkOrder"
        dsRecords.Tables(1).TableName = "ProductionWorkOrderTemplate"
        dsRecords.Tables(2).TableName = "ProductionWorkOrderTemplateProcess"
        dsRecords.Tables(3).TableName = "TypeCounts"
        dsRecords.Tables(4).TableName = "UnIssuedMarkItems"

        Return dsRecords

    End Function
    ''' <summary>
    ''' Item counterpart of CreateProductionWorkOrdersMark. It changes the caller's DataSet in place
    ''' and needs the five table names set by GetProductionWorkOrderTemplateMarkItems.
    ''' </summary>
    Sub CreateProductionWorkOrdersItem(ByRef pobjDS As DataSet, ByVal DisplayInstances As Boolean)

        Dim pwoColumns() As String = {"ProductionWorkOrderID",
                                      "Ignore",
                                      "ItemMark",
                                      "Description",
                                      "MarkID",
                                      "Mark",
                                      "Item",
                                      "ContractItemID",
                                      "ContractMarkPhaseLotItemID",
                                      "ProductionWorkOrderTemplateID",
                                      "Quantity",
                                      "LinkID"}

        Dim pwotpColumns() As String = {"ProductionWorkOrderTemplateID",
                                        "ProductionProcessID",
                                        "PerUnitMinutes",
                                        "FixedMinutes",
                                        "DefaultProductionWorkStationID",
                                        "DefaultItemLocationID",
                                        "ProcessNumber",
                                        "DisplayTimeUnitID"}

        Dim markitemColumns() As String = {"ProductionWorkOrderID",
                                           "ContractMarkPhaseLotItemID",
                                           "MarkID",
                                           "ContractItemID",
                                           "CuttingPlan",
                                           "Quantity",
                                           "_group_pwo_id"}

        ' Both time columns must be present, or Remove raises an ArgumentException. The template
        ' and count tables are dropped so they are not serialised.
        pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove("Total Time")
        pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove("Total Minutes")
        pobjDS.Tables.Remove("ProductionWorkOrderTemplate")
        pobjDS.Tables.Remove("TypeCounts")

        ' Removal works from a Clone's column list so the live table can change during the loop.
        ' Each table keeps only the names in its keep-list.
        For Each column As DataColumn In pobjDS.Tables("ProductionWorkOrder").Clone().Columns
            If Not pwoColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("ProductionWorkOrder").Columns.Remove(column.ColumnName)
            End If
        Next

        For Each column As DataColumn In pobjDS.Tables("ProductionWorkOrderTemplateProcess").Clone().Columns
            If Not pwotpColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("ProductionWorkOrderTemplateProcess").Columns.Remove(column.ColumnName)
            End If
        Next

        For Each column As DataColumn In pobjDS.Tables("UnIssuedMarkItems").Clone().Columns
            If Not markitemColumns.Contains(column.ColumnName) Then
                pobjDS.Tables("UnIssuedMarkItems").Columns.Remove(column.ColumnName)
            End If
        Next

        ' Renamed to UnIssued to match the mark variant. RecordTypes.Item below tells the batch
        ' procedure that these are item rows.
        pobjDS.Tables("UnIssuedMarkItems").TableName = "UnIssued"

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@XML", pobjDS.GetXml)
        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Item)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Sends the caller's DataSet unchanged as XML to the set-based batch insert, with no pruning
    ''' or renaming. The XML therefore carries exactly the names the caller built.
    ''' </summary>
    Sub CreateProductionWorkOrdersItemVM(ByRef pobjDS As DataSet, ByVal DisplayInstances As Boolean)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert_set", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@XML", pobjDS.GetXml)
        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Item)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Mark counterpart of CreateProductionWorkOrdersItemVM: same procedure and no pruning,
    ''' differing only in RecordTypes.Mark.
    ''' </summary>
    Sub CreateProductionWorkOrdersMarkVM(ByRef pobjDS As DataSet, ByVal DisplayInstances As Boolean)

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_batch_insert_set", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)

        objDatabase.Add("@XML", pobjDS.GetXml)
        objDatabase.Add("@RecordTypeID", Support.Enums.RecordTypes.Mark)
        objDatabase.Add("@DisplayInstances", DisplayInstances)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Checks the template rules for one work order, returning CAM processes, template rules and
    ''' workstation rules. A relation links each template rule to its workstation rules.
    ''' </summary>
    Function TestTemplateRules(ByVal pProductionWorkOrderID As Integer, pintLicenceMode As Short, pintWorkshopID As Integer) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_template_checkrules", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
        objDatabase.Add("@MISVersion", pintLicenceMode)
        objDatabase.Add("@WorkshopID", pintWorkshopID)
        Dim dsStatus = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        dsStatus.Tables(0).TableName = "CamProcesses"
        dsStatus.Tables(1).TableName = "TemplateRules"
        dsStatus.Tables(2).TableName = "WorkStationRules"
        ' Adding the relation also creates a unique constraint on the parent column and a foreign
        ' key on the child. Duplicate template IDs in TemplateRules, or a workstation rule whose
        ' template ID has no parent row, make Add raise an exception.
        dsStatus.Relations.Add("TemplateWorkStations", dsStatus.Tables(1).Columns("ProductionWorkOrderTemplateID"), dsStatus.Tables(2).Columns("ProductionWorkOrderTemplateID"))

        Return dsStatus


    End Function

    ''' <summary>
    ''' Returns the values behind the template rule checks for one template. The tables keep the
    ''' default names given by the data layer.
    ''' </summary>
    Function TestTemplateRulesShowRules(ByVal pProductionWorkOrderTemplateID As Integer) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_template_checkrules_showvalues", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ProductionWorkOrderTemplateID", pProductionWorkOrderTemplateID)

        Dim dsStatus = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)

        Return dsStatus


    End Function

    ''' <summary>
    ''' Returns the values behind one failed workstation rule, chosen by template, process,
    ''' workstation and rule ID. The tables are left with default names.
    ''' </summary>
    Function TestWorkstationRulesShowRulesByVal(ByVal pProductionWorkOrderTemplateID As Integer, ByVal pProcessID As Integer, ByVal pWorkstationID As Integer, ByVal pRuleID As Integer) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_productionworkorder_workstation_checkrules_showvalues", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ProductionWorkOrderTemplateID", pProductionWorkOrderTemplateID)
        objDatabase.Add("@ProcessID", pProcessID)
        objDatabase.Add("@WorkstationID", pWorkstationID)
        objDatabase.Add("@FailedRuleID", pRuleID)

        Dim dsStatus = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
        Return dsStatus

    End Function

    ''' <summary>
    ''' Sends the caller's DataSet as XML and returns workload data. The first three result sets are
    ''' named Stages, Processes and Workstations by position.
    ''' </summary>
    Public Function GetProductionWorkLoadingGraphData(ByVal pDSDataSet As DataSet) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_get_workloaded_data", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", pDSDataSet.GetXml())

        Dim DSResult As DataSet = CType(objDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        DSResult.Tables(0).TableName = "Stages"
        DSResult.Tables(1).TableName = "Processes"
        DSResult.Tables(2).TableName = "Workstations"

        Return DSResult

    End Function

    ''' <summary>
    ''' Same shape as GetProductionWorkLoadingGraphData for the wizard graph, with a record type
    ''' byte added to choose the kind of rows in the XML. At least three result sets must come back.
    ''' </summary>
    Public Function GetWorkOrderWizardGraphData(ByVal pDSDataSet As DataSet, ByVal pintRecordType As Byte) As DataSet

        Dim objDatabase As New VelveTra.Support.Database("p_obj_production_get_work_order_wizard_graph_data", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@RecordType", pintRecordType)
        objDatabase.Add("@xml", pDSDataSet.GetXml())

        Dim DSResult As DataSet = CType(objDatabase.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
        DSResult.Tables(0).TableName = "Stages"
        DSResult.Tables(1).TableName = "Processes"
        DSResult.Tables(2).TableName = "Workstations"

        Return DSResult

    End Function

#End Region

End Class

End Namespace
