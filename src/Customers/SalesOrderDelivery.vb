' Sales order deliveries are created, allocated against inventory, invoiced and read through
' stored procedures. Batch operations pass a DataSet serialised with GetXml as one @XML parameter.
' Line-level calls add or remove a single inventory line and send a tracking ID only when it is
' positive. The four user-field overrides borrow the InventoryTransfer alias for the length of the
' inherited call, so delivery user fields are read and saved under that table name while
' TableAlias1 is otherwise SalesOrderDelivery.
Option Strict Off

Imports System.Xml
Imports System.Data


Namespace Customers

    Public Class SalesOrderDelivery
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "SalesOrderDelivery"
            Me.TableAlias2 = "SalesOrderDelivery_Meta"
            ' Aliases three and four are cleared, leaving only the delivery table and its metadata
            ' named.
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""

            Me.TableAliasSearch = "SalesOrderDelivery"

            Me.StoredProcInsert = "p_obj_salesorder_createdelivery"
            Me.StoredProcUpdate = "p_obj_SalesOrderDelivery_update"
            Me.StoredProcDelete = "p_obj_SalesOrderDelivery_delete"
            Me.StoredProcSearch = "p_obj_SalesOrderDelivery_search"
            Me.StoredProcGetByID = "p_obj_salesorderdelivery_getbyid"
            Me.StoredProcDeleteByID = "p_obj_SalesOrderDelivery_deletebyid"
        End Sub

        Public Sub AutomaticallyAllocateInventory(pID As Integer, pDataset As DataSet)
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderdelivery_automatic_inventory_allocation", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            ' The DataSet XML goes before the delivery ID, and the scalar result is discarded.
            objDatabase.Add("@XML", pDataset.GetXml)
            objDatabase.Add("@ID", pID)
            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)
        End Sub

        Public Function DeliverAndInvoice(pDataSet As DataSet) As DataSet
            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesorder_deliver_and_invoice", ConnectString, True, False)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@XML", pDataSet.GetXml)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            ' The first table is always renamed, and the invoice table only when a second one
            ' comes back; e.g. two tables give SalesOrderDelivery and SalesInvoice, while one
            ' gives only SalesOrderDelivery.
            objDataSet.Tables(0).TableName = "SalesOrderDelivery"
            If objDataSet.Tables.Count > 1 Then objDataSet.Tables(1).TableName = "SalesInvoice"

            Return objDataSet

        End Function

        Public Function CreateInvoiceXML(pDataSet As DataSet) As DataSet
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderdelivery_createinvoicexml", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@XML", pDataSet.GetXml)
            ' Returns the procedure's tables under whatever names Execute gave them, unlike
            ' DeliverAndInvoice, which renames them.
            Return objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)
        End Function

        Public Sub UpdateQtyToDeliverToZero(pSalesOrderItemID As Integer, pTransactionID As Integer)
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderitem_update_qty_to_deliver_to_zero", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@SalesOrderItemID", pSalesOrderItemID)
            objDatabase.Add("@TransactionID", pTransactionID)
            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)
        End Sub

        Public Sub UpdateQty(pDataSet As DataSet, pTransactionID As Integer)
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderitem_update_quantity", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@XML", pDataSet.GetXml)
            objDatabase.Add("@TransactionID", pTransactionID)
            ' Runs with the DataSet result type but discards the result, so only the database side
            ' effect matters to callers.
            objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)
        End Sub

        Public Function AddToInventory(ByVal pSalesOrderDeliveryID As Integer, ByVal pSalesOrderItemID As Integer, ByVal pItemInventoryID As Integer, ByVal pTrackingGuidID As Integer, ByVal pQuantity As Double) As Integer
            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As System.Data.DataSet
            Dim intID As Integer

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderdelivery_add_inventoryline", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@SalesOrderDeliveryID", pSalesOrderDeliveryID)
            objDatabase.Add("@SalesOrderItemID", pSalesOrderItemID)
            objDatabase.Add("@ItemInventoryID", pItemInventoryID)
            ' Zero or negative tracking IDs are left out, so e.g. AddToInventory(5, 12, 30, 0,
            ' 2.5) sends no @ItemInventoryTrackingGuidID.
            If pTrackingGuidID > 0 Then
                objDatabase.Add("@ItemInventoryTrackingGuidID", pTrackingGuidID)
            End If
            objDatabase.Add("@Quantity", pQuantity)

            ' The scalar is converted to Integer at run time under Option Strict Off and returned
            ' unchanged.
            intID = objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)

            Return intID

        End Function

        Public Sub DeleteFromInventory(ByVal pTransactionLineID As Integer, ByVal pTrackingGuidID As Integer)
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderdelivery_delete_inventoryline", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@ID", pTransactionLineID)
            ' Same rule as AddToInventory: a tracking ID of zero or below is not sent.
            If pTrackingGuidID > 0 Then
                objDatabase.Add("@ItemInventoryTrackingGuidID", pTrackingGuidID)
            End If
            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)
        End Sub

        Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet

            ' The swap must come before the inherited call and the restore right after it, so the
            ' inherited call sees InventoryTransfer while every other member of this object sees
            ' SalesOrderDelivery again.
            TableAlias1 = "InventoryTransfer"
            Dim objDataSet As DataSet = MyBase.GetUserFieldData(pIntID)
            TableAlias1 = "SalesOrderDelivery"
            Return objDataSet
        End Function

        Public Overrides Function GetUserFields() As DataSet

            ' Same swap-and-restore of TableAlias1 around the inherited call as in
            ' GetUserFieldData.
            TableAlias1 = "InventoryTransfer"
            Dim objDataSet As DataSet = MyBase.GetUserFields()
            TableAlias1 = "SalesOrderDelivery"
            Return objDataSet
        End Function

        Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, ByVal objDataSet As DataSet)

            ' Same swap-and-restore of TableAlias1 around the inherited call as in
            ' GetUserFieldData.
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "SalesOrderDelivery"
        End Sub

        Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)

            ' Same swap-and-restore of TableAlias1 around the inherited call as in
            ' GetUserFieldData.
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "SalesOrderDelivery"
        End Sub


        Public Function GetSalesOrderDeliveryLines(ByVal pSalesOrderDeliveryID As Integer, Optional pDisplayInstances As Boolean = False) As DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesorderdelivery_getlines", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@ID", pSalesOrderDeliveryID)
            ' The flag is sent only when True, so False leaves the procedure's default in force.
            If pDisplayInstances Then
                objDatabase.Add("@DisplayInstances", pDisplayInstances)
            End If
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            ' Here the second table is Inventory, not metadata as in the order-line calls; fewer
            ' than two result tables makes this throw.
            objDataSet.Tables(0).TableName = "SalesOrderItem"
            objDataSet.Tables(1).TableName = "Inventory"

            Return objDataSet

        End Function

        Public Function GetSalesOrderLines(ByVal pSalesOrderID As Integer) As DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesorder_getlines", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@SalesOrderID", pSalesOrderID)
            ' The fixed @UndeliveredOnly = 1 is what separates this call from
            ' SalesOrder.GetSalesOrderLines, which calls the same procedure without it.
            objDatabase.Add("@UndeliveredOnly", 1)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            objDataSet.Tables(0).TableName = "SalesOrderItem"
            objDataSet.Tables(1).TableName = "SalesOrderItem_Meta"

            Return objDataSet

        End Function


    End Class

End Namespace
