Namespace Suppliers

	''' <summary>
	''' Supplier return header with its items. UDF calls borrow the InventoryTransfer alias.
	''' </summary>
	Public Class PurchaseOrderReturn
		Inherits Base.BaseBusinessObject

#Region " Constructor "


		''' <summary>
		''' Sets the table aliases and stored procedure names that the inherited base business
		''' object uses for insert, update, delete, search and fetch of supplier returns.
		''' AddReturnLine calls its own procedure directly, outside those names. The four user-field
		''' overrides share the TableAlias1 field: each one sets it to InventoryTransfer, calls the
		''' base method, and then sets it back to the value assigned here.
		''' </summary>
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)

			' The user-field overrides restore exactly this string, so a change here must also be
			' made in each of them.
			TableAlias1 = "PurchaseOrderReturn"
			TableAlias2 = "PurchaseOrderReturn_Meta"
			TableAlias3 = "PurchaseOrderReturnItem"
			TableAlias4 = "PurchaseOrderReturnItem_Meta"
			TableAliasSearch = "PurchaseOrderReturn"
			StoredProcInsert = "p_obj_PurchaseOrderReturn_insert"
			StoredProcUpdate = "p_obj_PurchaseOrderReturn_update"
			StoredProcDelete = "p_obj_PurchaseOrderReturn_delete"
			StoredProcSearch = "p_obj_PurchaseOrderReturn_search"
			StoredProcGetByID = "p_obj_PurchaseOrderReturn_getbyid"
			StoredProcDeleteByID = "p_obj_purchaseorderreturn_deletebyid"
		End Sub
#End Region

#Region " Public Properties "
#End Region

#Region " Public Funtions "

		''' <summary>
		''' Adds one line to an existing return transaction. The dataset the procedure returns is
		''' discarded.
		''' </summary>
		Public Sub AddReturnLine(ByVal pintReturnTransactionID As Integer, ByVal pintInventoryID As Integer, ByVal pdblQuantity As Double, ByVal pintItemInventoryTrackingGuidID As Integer)
			Dim tobjDatabase As New Support.Database("p_obj_purchaseorderreturn_item_add", ConnectString, True, False, True)

			tobjDatabase.Add("@username", UserName)
			' @ID is the return transaction the new line attaches to, so that header must already
			' exist.
			tobjDatabase.Add("@ID", pintReturnTransactionID)
			tobjDatabase.Add("@InventoryID", pintInventoryID)
			tobjDatabase.Add("@Quantity", pdblQuantity)
			tobjDatabase.Add("@ItemInventoryTrackingGuidID", pintItemInventoryTrackingGuidID)

			tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
		End Sub
#Region " UDFs "

		Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet

			' The base reads TableAlias1, so it is swapped for the call and restored after. If the
			' base throws, the alias remains InventoryTransfer.
			TableAlias1 = "InventoryTransfer"
			Dim tobjDataSet As DataSet = MyBase.GetUserFieldData(pIntID)
			TableAlias1 = "PurchaseOrderReturn"
			Return tobjDataSet

		End Function

		''' <summary>
		''' This uses the same swap-and-restore as GetUserFieldData, and a throw from the base
		''' leaves the alias switched in the same way.
		''' </summary>
		Public Overrides Function GetUserFields() As DataSet

			TableAlias1 = "InventoryTransfer"
			Dim tobjDataSet As DataSet = MyBase.GetUserFields()
			TableAlias1 = "PurchaseOrderReturn"
			Return tobjDataSet

		End Function

		''' <summary>
		''' Writes also go through the InventoryTransfer alias, so the values saved here are the
		''' ones GetUserFieldData reads back.
		''' </summary>
		Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)

			TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
			TableAlias1 = "PurchaseOrderReturn"

		End Sub

		Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)

			TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFields(objDataSet)
			TableAlias1 = "PurchaseOrderReturn"

		End Sub

#End Region

#End Region

#Region " Private Functions "
#End Region

	End Class
End Namespace
