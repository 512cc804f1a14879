' Represents a purchase order receipt with its items and additions, configured for the inherited
' helpers by the constructor's alias and procedure names. GetByID extends the inherited load by
' linking receipt items to their additions. The other queries call stored procedures directly to
' prefill receipts, convert currencies and reverse lines. The user-field overrides briefly set
' TableAlias1 to InventoryTransfer so the inherited user-field methods run under that name, then
' set it back to PurchaseOrderReceipt.
Imports System.Data.SqlClient

Namespace Suppliers

	Public Class PurchaseOrderReceipt
		Inherits Base.BaseBusinessObject

#Region " Constructor "
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)

			TableAlias1 = "PurchaseOrderReceipt"
			TableAlias2 = "PurchaseOrderReceipt_Meta"
			TableAlias3 = "PurchaseOrderReceiptItem"
			TableAlias4 = "PurchaseOrderReceiptItem_Meta"
			TableAlias5 = "Addition"
			TableAlias6 = "Addition_Meta"
			TableAlias7 = "BatchUpdate"
			TableAliasSearch = "PurchaseOrderReceipt"
			StoredProcInsert = "p_obj_PurchaseOrderReceipt_insert"
			StoredProcUpdate = "p_obj_PurchaseOrderReceipt_update"
			StoredProcDelete = "p_obj_PurchaseOrderReceipt_delete"
			StoredProcSearch = "p_obj_PurchaseOrderReceipt_search"
			StoredProcGetByID = "p_obj_PurchaseOrderReceipt_getbyid"
			StoredProcDeleteByID = "p_obj_purchaseorderreceipt_deletebyid"
		End Sub
#End Region

#Region " Public Properties "
#End Region

#Region " Public Funtions "

		Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
			Dim tdtsPOReceipt As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

			' Links each receipt item to its additions through RelationKey. Adding the relation
			' creates default constraints, so this call throws if a table or column is missing or
			' if a RelationKey repeats among receipt items.
			tdtsPOReceipt.Relations.Add("Addition", tdtsPOReceipt.Tables("PurchaseOrderReceiptItem").Columns("RelationKey"), tdtsPOReceipt.Tables("Addition").Columns("RelationKey"))

			Return tdtsPOReceipt
		End Function

		Public Function GetCurrencies(dtCurrency As DataTable, intToCurrencyID As Integer, dtExchangeRateDate As Date) As DataSet
			Dim sds As New DataSet
			Dim aryCols() As String = {"CurrencyID"}
			' ToTable with the distinct flag keeps one row per CurrencyID, so 1, 1, 3 becomes 1,
			' 3, and it drops every other column.
			sds.Tables.Add(dtCurrency.DefaultView.ToTable(True, aryCols))
			sds.Tables(0).TableName = "Currency"

			Dim db As New Support.Database("p_obj_currencyconversions", ConnectString, True, False, True)
			db.Add("@XML", sds.GetXml)
			db.Add("@ToFacilityID", intToCurrencyID)
			db.Add("@ExchangeRateDate", dtExchangeRateDate)
			Dim ds As DataSet = db.Execute(Support.Database.ResultType.DataSet, False, True)

			ds.DataSetName = "CurrencyConversions"
			ds.Tables(0).TableName = "CurrencyConversions"

			Return ds
		End Function

		''' <summary>
		''' Returns the purchase orders for one supplier, in a dataset named Purchaseorders.
		''' </summary>
		Public Function GetSupplierPOList(ByVal SupplierID As Integer) As DataSet
			'Execute stored procedure
			Dim tobjDatabase As New Support.Database("p_obj_purchaseorder_getpobysupplier", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@SupplierID", SupplierID)

			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			tobjDataSet.DataSetName = "Purchaseorders"

			Return tobjDataSet
		End Function

		''' <summary>
		''' Builds receipt lines for an order. The procedure must return at least two tables, which
		''' are renamed PurchaseOrderReceiptItem and Addition in that order.
		''' </summary>
		Public Function PrefillReceipt(ByVal POId As Integer, Optional ByVal POFacilityID As Integer = 0, Optional ByVal DeliveryLineFacility As Integer = -1) As DataSet


			'Execute stored procedure
			Dim tobjDatabase As New Support.Database("p_obj_purchaseorder_receipt_prefill", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@id", POId)
			' POFacilityID is sent whenever it is nonzero. DeliveryLineFacility is sent only when
			' positive, so both its default of -1 and 0 leave it out.
			If POFacilityID <> 0 Then tobjDatabase.Add("@FacilityID", POFacilityID)
			If DeliveryLineFacility > 0 Then tobjDatabase.Add("@DeliveryLineFacility", DeliveryLineFacility)

			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			tobjDataSet.DataSetName = TableAlias1 & "Object"
			tobjDataSet.Tables(0).TableName = "PurchaseOrderReceiptItem"
			tobjDataSet.Tables(1).TableName = "Addition"
			Return tobjDataSet
		End Function

		''' <summary>
		''' Sends the dataset as XML to reverse its inventory transactions, and discards the scalar
		''' result.
		''' </summary>
		Public Sub ReverseLines(ByVal pobjDataset As DataSet)

			Dim tobjDatabase As New Support.Database("p_obj_iteminventory_trans_reverse", ConnectString, True, False, True)
			'Execute stored procedure

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@xml", pobjDataset.GetXml())

			'Reverse the lines
			tobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
		End Sub

#Region " UDFs "


		''' <summary>
		''' Each of the four user-field overrides runs its base call while TableAlias1 reads
		''' InventoryTransfer, then restores PurchaseOrderReceipt.
		''' </summary>
		Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet

			TableAlias1 = "InventoryTransfer"
			Dim tobjDataSet As DataSet = MyBase.GetUserFieldData(pIntID)
			TableAlias1 = "PurchaseOrderReceipt"
			Return tobjDataSet

		End Function

		Public Overrides Function GetUserFields() As DataSet

			TableAlias1 = "InventoryTransfer"
			Dim tobjDataSet As DataSet = MyBase.GetUserFields()
			TableAlias1 = "PurchaseOrderReceipt"
			Return tobjDataSet

		End Function

		Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)

			TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
			TableAlias1 = "PurchaseOrderReceipt"

		End Sub

		Public Overrides Sub UpdateUserFields(ByVal objDataSet As DataSet)

			TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFields(objDataSet)
			TableAlias1 = "PurchaseOrderReceipt"

		End Sub

#End Region

#End Region

#Region " Private Functions "
#End Region
	End Class
End Namespace
