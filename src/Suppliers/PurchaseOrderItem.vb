' Wraps one purchase order line as a business object whose reads and writes go either through a
' web service client or straight to stored procedures, chosen on each call by WebServiceMode.
' Setup fills in the alias and procedure names that the database branches read. Web calls also
' pass PurchaseOrderDataSet, the parent order's data. Database saves send the line as XML and copy
' the saved IDs and the excess-line flag back into fields, and GetByID later sends the stored
' tracking ID.
Imports System.Xml
Imports StruMISWebClient

Namespace Suppliers

	Public Class PurchaseOrderItem
		Inherits Base.BaseBusinessObject

#Region " Class Member Declarations "
		''' <summary>
		''' Both IDs start at 0. They change through their properties, after Insert or Update, and
		''' after a web-mode GetByID.
		''' </summary>
		Private mItemInventoryTrackingGuidID, mPurchaseOrderItemID As Integer
		''' <summary>
		''' Once True, this flag stays True. Insert and Update copy the database value only while it
		''' is False, and only the constructors reset it.
		''' </summary>
		Private mExcessLineCreated As Boolean
#End Region

#Region " Constructor "
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString)

			mItemInventoryTrackingGuidID = 0
			mPurchaseOrderItemID = 0
			mExcessLineCreated = False
			Setup()
		End Sub

		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, ByVal strumisWebServiceUrl As String, authenticationToken As String)
			MyBase.New(tstrUserName, tstrConnectString, strumisWebServiceUrl, authenticationToken)

			mItemInventoryTrackingGuidID = 0
			mPurchaseOrderItemID = 0
			mExcessLineCreated = False
			Setup()
		End Sub

		''' <summary>
		''' Only the first four aliases name tables, and the rest are blanked. StoredProcSearch is
		''' also blank, while the get, insert and update names are read by the database branches
		''' below.
		''' </summary>
		Private Sub Setup()
			TableAlias1 = "PurchaseOrderItem"
			TableAlias2 = "PurchaseOrderItem_Meta"
			TableAlias3 = "Addition"
			TableAlias4 = "Addition_Meta"
			TableAlias5 = ""
			TableAlias6 = ""
			TableAlias7 = ""
			TableAlias8 = ""
			TableAlias9 = ""
			TableAlias10 = ""
			TableAliasSearch = ""
			StoredProcInsert = "p_obj_purchaseorderitem_insert"
			StoredProcUpdate = "p_obj_purchaseorderitem_update"
			StoredProcDelete = "p_obj_purchaseorderitem_delete"
			StoredProcSearch = ""
			StoredProcGetByID = "p_obj_purchaseorderitem_getbyid"
			StoredProcDeleteByID = "p_obj_purchaseorderitem_deletebyid"
		End Sub
#End Region

#Region " Properties "
		Public Property ItemInventoryTrackingGuidID() As Integer
			Get
				Return mItemInventoryTrackingGuidID
			End Get
			Set(value As Integer)
				mItemInventoryTrackingGuidID = value
			End Set
		End Property

		Public Property PurchaseOrderItemID() As Integer
			Get
				Return mPurchaseOrderItemID
			End Get
			Set(value As Integer)
				mPurchaseOrderItemID = value
			End Set
		End Property

		Public Property ExcessLineCreated() As Boolean
			Get
				Return mExcessLineCreated
			End Get
			Set(value As Boolean)
				mExcessLineCreated = value
			End Set
		End Property

	''' <summary>
	''' Holds the parent order's dataset. Every web-mode call passes it along, and
	''' UpdateBusinessObject both reads it and replaces it. It is Nothing until a caller assigns it.
	''' </summary>
	Public Property PurchaseOrderDataSet() As DataSet

#End Region

#Region " Public Functions "
		''' <summary>
		''' Returns the item's supplier data at the given exchange rate, in a dataset named
		''' ItemSupplierObject.
		''' </summary>
		Public Overridable Function GetItemSupplier(ByVal tintItemID As Integer, _
																								ByVal tintSupplierID As Integer, _
																								ByVal pExchangeRate As Double, _
																								Optional ByVal contractId As Integer = Nothing) As DataSet
			Dim tobjDatabase As New Support.Database("p_obj_purchaseorder_getitemsupplier", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@id", tintItemID)
			tobjDatabase.Add("@SupplierID", tintSupplierID)
			tobjDatabase.Add("@ExchangeRate", pExchangeRate)
			' An omitted contractId is Nothing, which is 0 for an Integer. So @ContractID is sent
			' only for a positive contract, and 0 or a negative value sends no contract at all.
			If contractId > 0 Then
				tobjDatabase.Add("@ContractID", contractId)
			End If


			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			tobjDataSet.DataSetName = "ItemSupplierObject"

			Return tobjDataSet
		End Function

		Public Overridable Function GetRollReferences(ByVal tintItemID As Integer, _
																										ByVal tintSupplierID As Integer) As DataSet
			Dim tobjDatabase As New Support.Database("p_obj_rollreference_getlist", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@SupplierID", tintSupplierID)
			tobjDatabase.Add("@ItemID", tintItemID)

			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			tobjDataSet.DataSetName = "RollDates"

			Return tobjDataSet
		End Function

		Public Overridable Function GetRollReferences(dsItemID As DataSet) As DataSet
			Dim tobjDatabase As New Support.Database("p_obj_rollreference_getallcommon", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@ItemIDs", dsItemID.GetXml())
			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			tobjDataSet.DataSetName = "RollDates"

			Return tobjDataSet
		End Function

    ''' <summary>
    ''' Finds open order lines for an item at a facility with the given length and width. Unlike the
    ''' other queries, it keeps the dataset name as returned.
    ''' </summary>
    Public Overridable Function GetOpenOrderLinesForExchange(PurchaseOrderItemID As Integer, FacilityID As Integer, ItemID As Integer, Length As Double, Width As Double) As DataSet
      Dim tobjDatabase As New Support.Database("p_obj_purchaseorderitem_GetOpenOrderLinesForExchange", ConnectString, True, False, True)
      Dim tobjDataSet As DataSet

      tobjDatabase.Add("username", UserName)
      ' Only a positive line ID is sent. A value of 0 or less is left out of the call.
      IF (PurchaseOrderItemID > 0) THEN
        tobjDatabase.Add("PurchaseOrderItemID", PurchaseOrderItemID)
      End If

      tobjDatabase.Add("FacilityID", FacilityID)
      tobjDatabase.Add("ItemID", ItemID)
      tobjDatabase.Add("Length", Length)
      tobjDatabase.Add("Width", Width)
      tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

      Return tobjDataSet
    End Function
#End Region

#Region " Public Shared Functions "
	  ''' <summary>
	  ''' Hides the inherited GetByID. Web mode fetches through the client and records the requested
	  ''' ID as the current line. Database mode runs as strRunAsUser, or as the current user when
	  ''' that is empty, and sends the stored tracking ID. Both paths name the result
	  ''' PurchaseOrderItemObject before RenameDataTables.
	  ''' </summary>
	  Public Shadows Function GetByID(ByVal tintEntityID As Integer, _
		 Optional ByVal tblnCancelRecentlyUsed As Boolean = False, _
		  Optional ByVal strRunAsUser As String = "") As DataSet

			Dim tblnCancelRecent As Boolean = tblnCancelRecentlyUsed
			Dim tobjDataSet As DataSet

			If Me.WebServiceMode Then
				Using webClient As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
					tobjDataSet = webClient.PurchaseOrderItem_GetByID(tintEntityID, PurchaseOrderDataSet)
				End Using
				mPurchaseOrderItemID = tintEntityID
			Else
				If strRunAsUser = "" Then strRunAsUser = UserName

				Dim tobjDatabase As New Support.Database(StoredProcGetByID, ConnectString, True, False, True)

				tobjDatabase.Add("@username", strRunAsUser)
				tobjDatabase.Add("@id", tintEntityID)
				tobjDatabase.Add("@ItemInventoryTrackingGuidID", mItemInventoryTrackingGuidID)
				If tblnCancelRecent Then
					' The flag is sent only when True. False leaves @CancelRecentlyUsed out
					' altogether.
					tobjDatabase.Add("@CancelRecentlyUsed", 1)
				End If

				tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

				If StoredProcGetByID = "" Then
					Throw New Exception("This object does not support GetByID functionality")
				End If
			End If
			tobjDataSet.DataSetName = TableAlias1 & "Object"

			RenameDataTables(tobjDataSet)

			Return tobjDataSet
		End Function

		''' <summary>
		''' Web mode hands the dataset and the parent order to the client and leaves the fields
		''' untouched. Database mode reads the saved IDs from the first row of the first returned
		''' table, so a result with no rows raises an error.
		''' </summary>
		Public Overrides Sub Update(ByVal tobjDataSet As Object)
			If Me.WebServiceMode Then
				Using webClient As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
					webClient.PruchaseOrderItem_Update(tobjDataSet, PurchaseOrderDataSet)
				End Using
			Else
				Dim tobjDatabase As Support.Database
				Dim tobjDS As DataSet

				'Strip metadata from dataset
				StripMetadata(tobjDataSet)

				tobjDatabase = New Support.Database(StoredProcUpdate, ConnectString, True, False, True)
				tobjDatabase.Add("@UserName", UserName)
				tobjDatabase.Add("@XML", tobjDataSet.GetXml())

				tobjDS = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
				mItemInventoryTrackingGuidID = tobjDS.Tables(0).Rows(0).Item("ItemInventoryTrackingGuidID")
				mPurchaseOrderItemID = tobjDS.Tables(0).Rows(0).Item("PurchaseOrderItemID")
				' The database returns this flag as NewExcessLineCreated here, but as
				' ExcessLineCreated on insert.
				If mExcessLineCreated = False Then mExcessLineCreated = tobjDS.Tables(0).Rows(0).Item("NewExcessLineCreated")
			End If
		End Sub

		''' <summary>
		''' Returns the saved line ID in both modes: from the client in web mode, or from the insert
		''' result in database mode, where the tracking ID and flag are also refreshed.
		''' </summary>
		Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
			If Me.WebServiceMode Then
				Using webClient As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
					mPurchaseOrderItemID = webClient.PurchaseOrderItem_Insert(tobjDataSet, PurchaseOrderDataSet)
				End Using
			Else
				Dim tobjDatabase As Support.Database
				Dim tobjDS As DataSet

				If StoredProcInsert = "" Then
					Throw New Exception("This object does not support insert functionality")
				End If

				'Strip metadata from dataset
				If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
					' Only the first row's Notes is wrapped in |~ markers before metadata is
					' stripped. For example, Cut short becomes |~Cut short|~.
					tobjDataSet.Tables(0).Rows(0).Item("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0).Item("Notes") & "|~"
				End If
				StripMetadata(tobjDataSet)

				tobjDatabase = New Support.Database(StoredProcInsert, ConnectString, True, False, True)
				tobjDatabase.Add("@UserName", UserName)
				tobjDatabase.Add("@XML", tobjDataSet.GetXml())

				tobjDS = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
				mPurchaseOrderItemID = tobjDS.Tables(0).Rows(0).Item("PurchaseOrderItemID")
				mItemInventoryTrackingGuidID = tobjDS.Tables(0).Rows(0).Item("ItemInventoryTrackingGUIDID")
				If mExcessLineCreated = False Then mExcessLineCreated = tobjDS.Tables(0).Rows(0).Item("ExcessLineCreated")
			End If
			Return mPurchaseOrderItemID
		End Function

		Public Overrides Sub Delete(ByVal dataSet As Object)
			If Me.WebServiceMode Then
				Using webClient = New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
					webClient.PurchaseOrderItem_Delete(dataSet, PurchaseOrderDataSet)
				End Using
			Else
				MyBase.Delete(dataSet)
			End If
		End Sub

		''' <summary>
		''' Loads reservation types for one line. The first returned table is named
		''' PurchaseOrderItem before RenameDataTables runs.
		''' </summary>
		Public Function GetReservationTypes(ByVal tintEntityID As Integer) As DataSet
			Dim tobjDatabase As New Support.Database("p_obj_purchaseorderitem_getreservationtype", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@id", tintEntityID)

			'Execute stored procedure
			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			tobjDataSet.Tables(0).TableName = "PurchaseOrderItem"

			RenameDataTables(tobjDataSet)

			Return tobjDataSet
		End Function

		''' <summary>
		''' Adopts a newly saved order dataset. When businessObjectId is 0 or negative, it rewrites
		''' that ID through ByRef to the saved line's ID.
		''' </summary>
		Public Sub UpdateBusinessObject(ByRef businessObjectId As Integer, purchaseOrder As DataSet)
			If businessObjectId < 1 Then
				' account for the possibility that we are creating multiple orders.  We are running through focus grid backwards so lowest lineNumber will be the final. 
				' So lets make the business object id that one
				Dim currentItemId As Integer = businessObjectId
				businessObjectId = purchaseOrder.Tables("PurchaseOrderItem").Rows.OfType(Of DataRow).Single(Function(dr) CInt(dr.Item("LineNumber")) = PurchaseOrderDataSet.Tables("PurchaseOrderItem").Rows.OfType(Of DataRow).Single(Function(dr2) CInt(dr2.Item("PurchaseOrderItemID")) = currentItemId).Item("LineNumber")).Item("PurchaseOrderItemID")
			End If
			' Replaced only after the lookup above, which still needs the old dataset's temporary
			' IDs.
			PurchaseOrderDataSet = purchaseOrder
		End Sub

#End Region

	End Class

End Namespace
