Imports VelveTra.Support

Namespace ContractManagement
''' <summary>
''' Contract budget with its lines and transactions, each having a meta alias. Most members wrap a
''' single procedure and rename the result so callers can find tables by name.
''' </summary>
Public Class ContractBudget
    Inherits VelveTra.Base.BaseBusinessObject

#Region "New"
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ContractBudget" 'aka alias 1
        TableAlias2 = "ContractBudget_Meta" 'aka alias 2  
        TableAlias3 = "ContractBudgetLine"
        TableAlias4 = "ContractBudgetLine_Meta"
        TableAlias5 = "ContractBudgetTransaction"
        TableAlias6 = "ContractBudgetTransaction_Meta"
        TableAliasSearch = "ContractBudget"
        StoredProcInsert = "p_obj_contractbudget_insert" ' Sub = insert
        StoredProcUpdate = "p_obj_contractbudget_update" ' Sub = update / if this is empty then insert statement is if no update
        StoredProcDelete = "p_obj_contractbudget_delete" ' Sub = delete
        StoredProcSearch = "p_obj_contractbudget_search" ' Sub = Search
        StoredProcGetByID = "p_obj_contractbudget_getbyid" ' Function = select by ID
        StoredProcDeleteByID = "p_obj_contractbudget_deletebyid"
    End Sub
#End Region

#Region "GetRevisions"
    ''' <summary>
    ''' returns all the revisions of a budget
    ''' </summary>
    ''' <param name="pintContractID">The contract Id whose revisions are requesed</param>
    Public Function GetRevisions(ByVal pintContractID As Integer) As DataSet
        Dim Database As New Database("p_obj_contractbudget_get_revisions", ConnectString, True, False, True)
        Database.Add("@username", UserName)
        Database.Add("@id", pintContractID)
        GetRevisions = Database.Execute(Database.ResultType.DataSet, False, True)
        ' Result DataSet is named "ContractBudgetObject".
        GetRevisions.DataSetName = TableAlias1 + "Object"
    End Function

#End Region

#Region "ChangeRevisions"
    ''' <summary>
    ''' Change the curent revision of a budget.
    ''' </summary>
    Public Sub ChangeRevisions(ByVal pintContractBudgetName As Integer, ByRef pobjDataSet As DataSet, ByVal pintTransactionType As Integer)
        ' This renames the caller's first table, because the table name becomes the XML element
        ' name the procedure reads. The DataSet stays renamed after the call. The budget ID is
        ' passed as pintContractBudgetName.
        pobjDataSet.Tables(0).TableName = "RevisionChange"
        Dim Database As New Database("p_obj_contractbudget_change_revisions", ConnectString, True, False, True)
        Database.Add("@username", UserName)
        Database.Add("@ContractBudgetID", pintContractBudgetName)
        Database.Add("@BudgetTransactionTypeID", pintTransactionType)
        Database.Add("@XML", pobjDataSet.GetXml())
        Database.Execute(Database.ResultType.DataSet, False, True)
    End Sub

#End Region

#Region "AddCostCodes"
    ''' <summary>
    ''' Insert a group of costcodes in a contract budget. If these costcodes exist in the budget,
    ''' then they will be ignored
    ''' </summary>
    ''' <param name="pintContractBudgetID"></param>
    ''' <param name="pintCostCodeBreakdown">The type of period breakdown (month, week or equal periods )</param>
    ''' <param name="pobjDataSet">dataset containing new costcodes</param>
    Public Sub AddCostCodes(ByVal pintContractBudgetID As Integer, ByVal pintCostCodeBreakdown As Integer, ByRef pobjDataSet As DataSet)
        ' This renames the caller's first table to "CostCodes" so the XML elements match what the
        ' procedure reads. The DataSet stays renamed after the call.
        pobjDataSet.Tables(0).TableName = "CostCodes"
        Dim Database As New Database("p_obj_contractbudget_add_costcodes", ConnectString, True, False, True)
        Database.Add("@username", UserName)
        Database.Add("@ContractBudgetID", pintContractBudgetID)
        Database.Add("@BreakdownOverPeriod", pintCostCodeBreakdown)
        Database.Add("@XML", pobjDataSet.GetXml())
        Database.Execute(Database.ResultType.Scalar, False, True)
    End Sub
#End Region

#Region "DeleteCostCodes"
    ''' <summary>
    ''' Deletes a group of costcodes from a contract budget
    ''' </summary>
    ''' <param name="pintContractBudgetID">The budget ID</param>
    ''' <param name="pobjDataSet">There should be a column named "ContractBudgetLineID" containing the ID's of the budget lines to be deleted</param>
    Public Sub DeleteCostCodes(ByVal pintContractBudgetID As Integer, ByRef pobjDataSet As DataSet)
        ' No table is renamed here, so the XML element names come from whatever the caller named
        ' its table.
        Dim Database As New Database("p_obj_contractbudget_delete_costcodes_XML", ConnectString, True, False, True)
        Database.Add("@username", UserName)
        Database.Add("@ContractBudgetID", pintContractBudgetID)
        Database.Add("@XML", pobjDataSet.GetXml())
        Database.Execute(Database.ResultType.Scalar, False, True)
    End Sub

#End Region

#Region "EditCostCodes"
    ''' <summary>
    ''' Edits a group of costcodes in a contract budget.
    ''' </summary>
    ''' <param name="pintContractBudgetID"></param>
    ''' <param name="pobjDataSet">dataset containing new costcodes and amounts</param>
    Public Sub EditCostCodes(pintContractBudgetID As Integer, ByRef pobjDataSet As DataSet)
        ' This renames the caller's first table to "CostCodes" for the XML, and the rename
        ' persists.
        pobjDataSet.Tables(0).TableName = "CostCodes"
        Dim Database As New Database("p_obj_contractbudget_edit_costcodes", ConnectString, True, False, True)
        Database.Add("@username", UserName)
        Database.Add("@ContractBudgetID", pintContractBudgetID)
        Database.Add("@XML", pobjDataSet.GetXml())
        Database.Execute(Database.ResultType.Scalar, False, True)
    End Sub
#End Region

#Region "GetCostCodes"
    ''' <summary>
    ''' Gets the costcodes for a contract budget
    ''' </summary>
    ''' <param name="tintContractBudgetID">The ID of the contract budget</param>
    ''' <param name="tintBreakdown">The period breakdown for the budget
    ''' </param>
    ''' <param name="pintCostCodeID">Pass zero to get all costcodes. Pass a costcode ID to only get one costcodeline</param>
    ''' <param name="tintEstimateID">Pass 0 to get all amounts. Pass an EstimateID to get only that estimate's amounts</param>
    Public Function GetCostCodes(ByVal tintContractBudgetID As Integer, ByVal tintBreakdown As Integer, Optional ByVal pintCostCodeID As Integer = 0, Optional ByVal tintEstimateID As Integer = 0) As DataSet
        ' Nothing is returned only when StoredProcGetByID is empty, and the constructor sets it.
        ' The query itself uses a fixed procedure name.
        If StoredProcGetByID = "" Then
            'Don't select. Exit function.
            GetCostCodes = Nothing
        Else
            Dim objDatabase As New Database("p_obj_contractbudget_get_costcodes", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@contractbudgetid", tintContractBudgetID)
            objDatabase.Add("@EstimateID", tintEstimateID)
            ' The breakdown is sent one lower than passed, e.g. 1 becomes 0. UpdateEstimateTotals
            ' sends its value unshifted, so the two must not be given the same number blindly.
            objDatabase.Add("@BreakdownOverPeriod", tintBreakdown - 1)
            objDatabase.Add("@CostCodeID", pintCostCodeID)
            Dim objDataSet As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
            objDataSet.DataSetName = TableAlias1 + "Object"
            ' The first result table is renamed "ContractBudget". Any further tables keep their
            ' default names.
            objDataSet.Tables(0).TableName = "ContractBudget"
            GetCostCodes = objDataSet
        End If
    End Function
#End Region

#Region "GetDefaultEstimate"
    ''' <summary>
    ''' Gets Default EstimateID and maybe more information about default estimates in the future
    ''' </summary>
    ''' <param name="tintContractBudgetID"></param>
    ''' <remarks>This function only returns EstimateID now</remarks>
    Public Function GetDefaultEsimate(ByVal tintContractBudgetID As Integer) As DataSet
        ' The method name is spelled GetDefaultEsimate, and callers must use it as written. No
        ' result table is renamed.
        Dim objDatabase As New Database("p_obj_contractbudget_get_defaultestimate", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@contractbudgetid", tintContractBudgetID)

        Dim objDataSet As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = TableAlias1 + "Object"

        Return objDataSet
    End Function
#End Region

#Region "GetBudgetOverview"
    ''' <summary>
    ''' Gets overview information about the contract budget
    ''' </summary>
    ''' <param name="pintContractBudgetID">ID of the contract budget we get info about</param>
    ''' <param name="pblnIncludeRevisions">False to get only the current budget version, True to get all budget revisions</param>
    Public Function GetBudgetOverview(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        ' Like the other report methods below, this names the DataSet and its first table. It
        ' throws if the procedure returns no table.
        Dim objDatabase As New Database("p_obj_contractbudget_get_overview", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetOverview = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetOverview.DataSetName = "BudgetOverview"
        GetBudgetOverview.Tables(0).TableName = "BudgetOverview"
    End Function
#End Region

#Region "GetBudgetPurchaseOrderListing"
    ''' <summary>
    ''' Returns the purchase order listing part of the contract overview
    ''' </summary>
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetPurchaseOrderListing(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_purchase_order_items", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetPurchaseOrderListing = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetPurchaseOrderListing.DataSetName = "BudgetPurchaseOrderListing"
        GetBudgetPurchaseOrderListing.Tables(0).TableName = "BudgetPurchaseOrderListing"
    End Function
#End Region

#Region "GetBudgetSalesOrderListing"
    ''' <summary>
    ''' Returns the sales order listing part of the contract overview
    ''' </summary>
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetSalesOrderListing(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_sales_order_items", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetSalesOrderListing = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetSalesOrderListing.DataSetName = "BudgetSalesOrderListing"
        GetBudgetSalesOrderListing.Tables(0).TableName = "BudgetSalesOrderListing"
    End Function
#End Region

#Region "GetBudgetInventoryTransactions"
    ''' <summary>
    ''' Returns the inventory transactions reported to the budget
    ''' </summary>
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetInventoryTransactions(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_inventory_transactions", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetInventoryTransactions = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetInventoryTransactions.DataSetName = "BudgetInventoryTransactions"
        GetBudgetInventoryTransactions.Tables(0).TableName = "BudgetInventoryTransactions"
    End Function
#End Region

#Region "GetBudgetManualPostings"
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetManualPostings(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_manual_postings", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetManualPostings = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetManualPostings.DataSetName = "BudgetManualPostings"
        GetBudgetManualPostings.Tables(0).TableName = "BudgetManualPostings"
    End Function
#End Region

#Region "GetBudgetEmployeeTimesheets"
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetEmployeeTimesheets(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_employee_timesheets", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetEmployeeTimesheets = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetEmployeeTimesheets.DataSetName = "BudgetEmployeeTimesheets"
        GetBudgetEmployeeTimesheets.Tables(0).TableName = "BudgetEmployeeTimesheets"
    End Function
#End Region

#Region "GetBudgetGraphView"
    ''' <param name="pintContractBudgetID">The budget for which we request the report</param>
    ''' <param name="pblnIncludeRevisions">False to get only current version data, True to get all revisions</param>
    Public Function GetBudgetGraphview(ByVal pintContractBudgetID As Integer, ByVal pblnIncludeRevisions As Boolean) As DataSet
        Dim objDatabase As New Database("p_obj_contractbudget_get_graph_data", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@IncludeRevisions", pblnIncludeRevisions)

        GetBudgetGraphview = objDatabase.Execute(Database.ResultType.DataSet, False, True)
        GetBudgetGraphview.DataSetName = "BudgetGraphview"
        GetBudgetGraphview.Tables(0).TableName = "BudgetGraphview"
    End Function
#End Region

#Region "UpdateEstimateTotals"
    ''' <summary>
    ''' The breakdown is passed as given, without the one-step shift GetCostCodes applies. The ByRef
    ''' argument is never changed here.
    ''' </summary>
    Public Sub UpdateEstimateTotals(ByVal pintContractBudgetID As Integer, ByRef pintBreakdownOverPeriod As Byte)
        Dim objDatabase As New Database("p_obj_contractbudget_update_estimate_totals", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ContractBudgetID", pintContractBudgetID)
        objDatabase.Add("@BreakdownOverPeriod", pintBreakdownOverPeriod)

        ' Only the procedure's side effects matter, since the scalar result is discarded.
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub
#End Region

End Class
End Namespace
