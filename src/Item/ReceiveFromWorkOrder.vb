' Runs a receive-from-work-order inventory transaction through stored procedures. Its lines are
' listed, added from completed work orders, updated or deleted as XML, and the transaction is then
' completed by its ID. Every call sends the object's UserName, and the transaction ID ties the
' steps together. The user-field overrides briefly give TableAlias1 the value InventoryTransfer
' for the base call, then restore this object's own alias.
Imports VelveTra.Support
Imports VelveTra.Base
Imports BrivoRix.ClientServices
Imports VelveTra.Items
Imports VelveTra.User

Namespace Item
    Public Class ReceiveFromWorkOrder
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ReceiveFromWorkOrder"
            TableAlias2 = "ReceiveFromWorkOrder_Meta"
            ' Aliases 3 to 6 and the search alias are emptied, which leaves only the main table
            ' and its _Meta table named.
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = ""

            StoredProcInsert = "p_obj_iteminventoryreceivefromworkorder_insert"
            StoredProcUpdate = "p_obj_iteminventoryreceivefromworkorder_update"
            StoredProcDelete = "p_obj_iteminventoryreceivefromworkorder_delete"
            StoredProcSearch = "p_obj_iteminventoryreceivefromworkorder_search"

            StoredProcGetByID = "p_obj_iteminventoryreceivefromworkorder_getbyid" 'Used for Getting the result line items
            StoredProcDeleteByID = "p_obj_iteminventoryreceivefromworkorder_deletebyid"

        End Sub

        Public Function GetInventoryLines(ByVal pTransactionID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_iteminventoryreceivefromworkorder_getlines", ConnectString)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@ID", pTransactionID)
            ' DisplayInstance is only sent when True; otherwise the parameter is left out.
            If DisplayInstance = True Then objDatabase.Add("@DisplayInstance", DisplayInstance)
            Dim objDataSet As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
            ' The result must hold at least three tables, or the renaming throws.
            objDataSet.Tables(0).TableName = "ReceiveFromWorkOrderLines" 'Rename The Instance Grid
            objDataSet.Tables(1).TableName = "ReceiveFromWorkOrderLines_Meta"
            objDataSet.Tables(2).TableName = "ProductionWorkOrderDetails"
            Return objDataSet
        End Function

        Public Sub UpdateInventoryLine(ByVal pXML As DataSet)
            Dim objDatabase As New Database("p_obj_iteminventoryreceivefromworkorder_update_line", ConnectString)
            objDatabase.Add("@UserName", UserName)
            ' The whole DataSet goes as XML, and the scalar result is ignored, the same as in
            ' DeleteInventoryLines.
            objDatabase.Add("@XML", pXML.GetXml())
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Sub DeleteInventoryLines(ByVal pXML As DataSet)
            Dim objDatabase As New Database("p_obj_iteminventoryreceivefromworkorder_deletelines", ConnectString)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", pXML.GetXml())
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Function GetCompletedWorkOrders(ByVal pTransactionID As Integer, ByVal pID As Integer, _
                                               ByVal pName As String, Optional ByVal pContractID As Integer = -1, Optional ByVal pSectionTypeID As Integer = - _
                                               1) As DataSet
            Dim objDatabase As New Database("p_obj_iteminventoryreceivefromworkorder_get_completed_workorders", ConnectString)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@TransactionID", pTransactionID)

            ' A pID of 0 leaves @ID out. Contract and section type map 0 to -1, so 0 and the
            ' default -1 send the same value: pContractID 0 sends -1, while 42 sends 42.
            If pID <> 0 Then objDatabase.Add("@ID", pID)
            objDatabase.Add("@Name", pName)
            objDatabase.Add("@ContractID", If(pContractID <> 0, pContractID, -1))
            objDatabase.Add("@SectionTypeID", If(pSectionTypeID <> 0, pSectionTypeID, -1))

            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        Public Function AddWorkOrder(ByVal pTransactionID As Integer, ByVal pProductionWorkOrderID As Integer, _
                                     Optional ByVal pProductionWorkOrderContractID As Integer = 0, Optional ByVal Quantity As Integer = 0) As DataSet
            Dim objDatabase As New Database("p_obj_iteminventoryreceivefromworkorder_add_line", ConnectString)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@TransactionID", pTransactionID)
            objDatabase.Add("@ProductionWorkOrderID", pProductionWorkOrderID)
            ' A zero contract ID leaves @ProductionWorkOrderContractID out.
            If pProductionWorkOrderContractID <> 0 Then objDatabase.Add("@ProductionWorkOrderContractID", pProductionWorkOrderContractID)
            ' Every line added here carries the MANUFACTURED creation source. A Quantity of 0
            ' leaves @Quantity out.
            objDatabase.Add("@CreationSource", WorkOrderCreationSources.MANUFACTURED)
            If Quantity <> 0 Then objDatabase.Add("@Quantity", Quantity)
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        Public Sub CompleteTransaction(ByVal pTransactionID As Integer)
            ' Uses the shared inventory-transaction completion procedure rather than one of the
            ' procedures named in the constructor.
            Dim objDatabase As New Database("p_obj_iteminventorytransaction_complete", ConnectString)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@TransactionID", pTransactionID)
            objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Sub

        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
            ' The alias is swapped only around the base call, so the base sees InventoryTransfer,
            ' and then it is set back for the rest of this object. The three overrides below
            ' repeat the same swap.
            TableAlias1 = "InventoryTransfer"
            'call base
            Dim objDataSet As DataSet = MyBase.GetUserFieldData(pIntID)
            TableAlias1 = "ReceiveFromWorkOrder"
            Return objDataSet
        End Function
        Public Overrides Function GetUserFields() As DataSet
            TableAlias1 = "InventoryTransfer"
            'call base
            Dim objDataSet As DataSet = MyBase.GetUserFields()
            TableAlias1 = "ReceiveFromWorkOrder"
            Return objDataSet
        End Function
        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
            TableAlias1 = "InventoryTransfer"
            'call base
            Call MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "ReceiveFromWorkOrder"
        End Sub
        Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)
            TableAlias1 = "InventoryTransfer"
            'call base
            Call MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "ReceiveFromWorkOrder"
        End Sub
    End Class
End Namespace
