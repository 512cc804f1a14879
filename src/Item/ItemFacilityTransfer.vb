' Sets up the facility transfer business object and adds a currency conversion lookup. The
' constructor maps the transfer, transfer line and addition aliases and names their procedures.
' The user-field overrides run their base calls under the InventoryTransfer alias, and
' GetBusinessObjectName reports FacilityTransfer. GetCurrencies reduces a table to its distinct
' currency ids and asks the conversion procedure for rates against a target id and date.
Imports VelveTra.Support
Imports Library.Interface
Imports Library.Utility
Imports System.Data
Imports System.Data.OleDb
Imports StruMIS.Data
Imports StruMISWebClient.WebClient
Imports StruMIS
Imports StruMIS.SessionManagement
Imports StruMIS.Preferences
Namespace Item

	'Represents an itemtransfer between facilities (warehouses).
	Public Class ItemFacilityTransfer
		Inherits Base.BaseBusinessObject

		''' <summary>
		''' Returned by GetBusinessObjectName; it differs from both TableAlias1 and the user-field
		''' alias.
		''' </summary>
		Private Const BUSINESSOBJECTNAME As String = "FacilityTransfer"

		Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString, "", "")

			'Objects own alias should be set in TableAlias1
			'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

			TableAlias1 = "ItemInventoryTransfer"
			TableAlias2 = "ItemInventoryTransfer_Meta"
			TableAlias3 = "ItemInventoryTransferLine"
			TableAlias4 = "ItemInventoryTransferLine_Meta"
			TableAlias5 = "Addition"
			TableAlias6 = "Addition_Meta"
			TableAliasSearch = "ItemInventoryTransfer"
			StoredProcInsert = "p_obj_ItemInventoryFacilityTransfer_insert"
			StoredProcUpdate = "p_obj_ItemInventoryFacilityTransfer_update"
			StoredProcDelete = "p_obj_iteminventoryfacilitytransfer_delete"
			StoredProcSearch = "p_obj_iteminventorytransfer_search"
			StoredProcGetByID = "p_obj_ItemInventoryfacilitytransfer_getbyid"
			StoredProcDeleteByID = "p_obj_iteminventoryfacilitytransfer_deletebyid"

		End Sub


		Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
			Me.TableAlias1 = "InventoryTransfer"
			Return MyBase.GetUserFieldData(pIntID)
		End Function

		Public Overrides Function GetUserFields() As DataSet
			Me.TableAlias1 = "InventoryTransfer"
			Return MyBase.GetUserFields()
		End Function

		''' <summary>
		''' Restores ItemInventoryTransfer after the base save returns.
		''' </summary>
		Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
			Me.TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
			Me.TableAlias1 = "ItemInventoryTransfer"
		End Sub

		Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
			Me.TableAlias1 = "InventoryTransfer"
			MyBase.UpdateUserFields(objDataSet)
			Me.TableAlias1 = "ItemInventoryTransfer"
		End Sub

		Public Overrides ReadOnly Property GetBusinessObjectName() As String
			Get
				Return BUSINESSOBJECTNAME
			End Get
		End Property


		''' <summary>
		''' dtCurrency must have a CurrencyID column, and only that column is sent.
		''' </summary>
		Public Function GetCurrencies(ByVal dtCurrency As DataTable, ByVal intToCurrencyID As Integer, ByVal dtExchangeRateDate As Date) As DataSet

			Dim dsCurrencies As New DataSet

			Dim arrColumns() As String = {
				"CurrencyID"
			}

			' ToTable with distinct set to True keeps one row per CurrencyID seen through the
			' default view; for example, ids 1, 1 and 3 become the rows 1 and 3.
			dsCurrencies.Tables.Add(dtCurrency.DefaultView.ToTable(True, arrColumns))

			' Naming the table Currency sets the element name used for each row in the XML sent
			' below.
			dsCurrencies.Tables(0).TableName = "Currency"

			Dim db As New Database("p_obj_currencyconversions", ConnectString, True, False, True)
			db.Add("@XML", dsCurrencies.GetXml())
			' intToCurrencyID is sent under the @ToFacilityID parameter, and no user name is
			' passed to this procedure.
			db.Add("@ToFacilityID", intToCurrencyID)
			db.Add("@ExchangeRateDate", dtExchangeRateDate)
			Dim dsResult As DataSet = CType(db.Execute(Database.ResultType.DataSet, False, True), DataSet)

			dsResult.DataSetName = "CurrencyConversions"
			' Only the first result table is renamed, so a reply with no tables throws here.
			dsResult.Tables(0).TableName = "CurrencyConversions"

			Return dsResult

		End Function

	End Class

End Namespace
