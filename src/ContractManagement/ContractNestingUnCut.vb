' Prepares cutting-plan data for undoing cuts and then submits the uncut request.
' `GetCuttingPlans` trims the caller's items to key columns and sends them as XML. It returns four
' named tables with `False`-initialised `Uncut`/`Edited` flags and an `ItemSource` relation.
' `Uncut` expects that returned `DataSet` back as `SourceItems`, after rows have been flagged. It
' relies on the table names and the relation set up by `GetCuttingPlans`, and splits flagged
' allocations into complete-cut and part-cut bars before calling the uncut procedure.
Namespace ContractManagement
	Public Class ContractNestingUnCut
		Inherits Base.BaseBusinessObject
		''' <summary>
		''' All aliases and standard procedure names are empty; this class calls only its own
		''' procedures.
		''' </summary>
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString, "", "")

			TableAlias1 = ""
			TableAlias2 = ""
			TableAlias3 = ""
			TableAlias4 = ""

			TableAliasSearch = ""
			StoredProcInsert = ""
			StoredProcUpdate = ""
			StoredProcDelete = ""
			StoredProcSearch = ""
			StoredProcGetByID = ""
		End Sub
		Public Function GetCuttingPlans(ByVal SourceItems As DataSet) As DataSet
			Dim tobjDataSet As New DataSet
			' The work is done on a copy so the caller's `DataSet` keeps all its columns. Table 0
			' must exist, and the key columns are chosen by looking only at row 0.
			Dim ns As DataSet = SourceItems.Copy

			Dim blnContractMarkPhaseLotItemID As Boolean
			Dim blnSequenceID As Boolean
			Dim blnCuttingPlanID As Boolean
			Dim blnMarkItemID As Boolean
			Dim blnItemReservationID As Boolean

			Dim lstColumns As New List(Of String)

			blnContractMarkPhaseLotItemID = SourceItems.Tables(0).Columns.Contains("ContractMarkPhaseLotItemID")
			blnSequenceID = SourceItems.Tables(0).Columns.Contains("SequenceID")
			blnCuttingPlanID = SourceItems.Tables(0).Columns.Contains("CuttingPlanID")
			blnMarkItemID = SourceItems.Tables(0).Columns.Contains("MarkItemID")
			blnItemReservationID = SourceItems.Tables(0).Columns.Contains("ItemReservationID")

			' At most one of the first five ID columns is kept: the first that exists and is
			' non-null in row 0, because each later check requires an empty list. `TransactionID`
			' and `ContractBundleID` are added independently. Example: row 0 has a null
			' `ContractMarkPhaseLotItemID`, `SequenceID`=5, `MarkItemID`=9 and `TransactionID`=3,
			' so `SequenceID` and `TransactionID` are kept.
			If SourceItems.Tables(0).Rows.Count > 0 Then
				If blnContractMarkPhaseLotItemID Then
					If lstColumns.Count = 0 Then
						If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("ContractMarkPhaseLotItemID")) Then
							lstColumns.Add("ContractMarkPhaseLotItemID")
						End If
					End If
				End If
				If blnSequenceID Then
					If lstColumns.Count = 0 Then
						If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("SequenceID")) Then
							lstColumns.Add("SequenceID")
						End If
					End If
				End If
				If blnCuttingPlanID Then
					If lstColumns.Count = 0 Then
						If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("CuttingPlanID")) Then
							lstColumns.Add("CuttingPlanID")
						End If
					End If
				End If
				If blnMarkItemID Then
					If lstColumns.Count = 0 Then
						If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("MarkItemID")) Then
							lstColumns.Add("MarkItemID")
						End If
					End If
				End If
				If blnItemReservationID Then
					If lstColumns.Count = 0 Then
						If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("ItemReservationID")) Then
							lstColumns.Add("ItemReservationID")
						End If
					End If
				End If
				If SourceItems.Tables(0).Columns.Contains("TransactionID") Then
					If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("TransactionID")) Then
						lstColumns.Add("TransactionID")
					End If
				End If
				If SourceItems.Tables(0).Columns.Contains("ContractBundleID") Then
					If Not IsDBNull(SourceItems.Tables(0).Rows(0).Item("ContractBundleID")) Then
						lstColumns.Add("ContractBundleID")
					End If
				End If
				' When no key was found, nothing is removed and every column is sent. The loop
				' enumerates the original table's columns while removing from the copy, so the
				' collection being enumerated is never modified.
				If lstColumns.Count > 0 Then
					For Each DC As DataColumn In SourceItems.Tables(0).Columns
						If Not lstColumns.Contains(DC.ColumnName) Then
							ns.Tables(0).Columns.Remove(DC.ColumnName)
						End If
					Next
				End If
			End If
			' Renaming makes `GetXml` emit `<Table>` elements whatever the caller called the
			' table.
			ns.Tables(0).TableName = "Table"

			Dim tobjDatabase As New Support.Database("p_obj_contractnesting_uncutting_getcuttingplans", ConnectString, True, False, True)

			tobjDatabase.Add("@UserName", UserName)
			tobjDatabase.Add("@XML", ns.GetXml)

			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			' At least four result tables are expected; fewer makes these index lookups throw.
			tobjDataSet.Tables(0).TableName = "NestingResultAllocation"
			tobjDataSet.Tables(1).TableName = "NestingResultItemListing"
			tobjDataSet.Tables(2).TableName = "NestingResult"
			tobjDataSet.Tables(3).TableName = "ItemProperties"

			' New columns start as `DBNull`, so every row is set to `False`. This gives `Uncut`'s
			' `Select("Uncut=True")` a definite value to test.
			tobjDataSet.Tables("NestingResultAllocation").Columns.Add("Uncut", Type.GetType("System.Boolean"))
			tobjDataSet.Tables("NestingResultAllocation").Columns.Add("Edited", GetType(Boolean))
			tobjDataSet.Tables("NestingResultItemListing").Columns.Add("Uncut", Type.GetType("System.Boolean"))
			For Each dr As DataRow In tobjDataSet.Tables("NestingResultAllocation").Rows
				dr("Uncut") = False
				dr("Edited") = False
			Next
			For Each dr As DataRow In tobjDataSet.Tables("NestingResultItemListing").Rows
				dr("Uncut") = False
			Next

			' Created without constraints, so listing rows with no matching allocation are still
			' accepted. `Uncut` removes this relation by the name `ItemSource`.
			tobjDataSet.Relations.Add("ItemSource",
									  tobjDataSet.Tables("NestingResultAllocation").Columns("NestingResultAllocationID"),
									  tobjDataSet.Tables("NestingResultItemListing").Columns("NestingResultAllocationID"), False)

			Return tobjDataSet

		End Function

		Public Sub Uncut(ByVal SourceItems As DataSet, _
							  ByVal RequiredItems As DataSet, _
							  ByVal RecoveryOption As Byte, _
							  ByVal ReturnOption As Byte, _
							  ByVal UnIssueMarkItems As Boolean, _
							  ByVal RemoveFromReleasedOrder As Boolean, _
							  ByVal UnissuePartCut As Boolean, _
							  ByVal SheetRecoveryOption As Byte)

			Dim tobjDatabase As Support.Database
			' Working on a copy stops the renames and removals from altering the caller's
			' `RequiredItems`.
			Dim ds As DataSet = RequiredItems.Copy
			Dim dsTemp As DataSet

			' Renaming to `NestingResultAllocationID` gives part-cut bars the same key as the
			' allocation rows; the lookup in the complete-cut loop depends on it.
			ds.Tables("StockListing").Columns("AvailableLengthsID").ColumnName = "NestingResultAllocationID"

			Dim sColumns As String() = {"NestingResultAllocationID", _
							"SawWasteLength", _
							"SawWasteArea", _
							"TotalWaste", _
							"TotalWasteArea", _
							"OffcutLength", _
							"OffcutWidth", _
							"OffcutArea", _
							"OffcutDXF", _
							"CuttingPlanDXF", _
							"NestEngine", _
							"Workspace", _
							"Task", _
							"BarReference"}

			Dim ColumnsRemove As New List(Of String)


			' Names are collected first and removed afterwards, because removing columns while
			' enumerating the same collection throws.
			For Each DC As DataColumn In ds.Tables("StockListing").Columns
				If Not sColumns.Contains(DC.ColumnName) Then
					ColumnsRemove.Add(DC.ColumnName)
				End If
			Next
			For Each sColumn As String In ColumnsRemove
				ds.Tables("StockListing").Columns.Remove(sColumn)
			Next

			ds.Tables("ItemListing").Columns("AvailableLengthsID").ColumnName = "NestingResultAllocationID"
			ds.Tables("ItemListing").Columns("ItemListingID").ColumnName = "NestingResultItemListingID"

			sColumns = {"NestingResultAllocationID", _
						"NestingResultItemListingID", _
						"SequenceOnBar", _
						"RotatedX", _
						"RotatedY", _
						"RotatedZ"}

			ColumnsRemove = New List(Of String)

			For Each DC As DataColumn In ds.Tables("ItemListing").Columns
				If Not sColumns.Contains(DC.ColumnName) Then
					ColumnsRemove.Add(DC.ColumnName)
				End If
			Next
			For Each sColumn As String In ColumnsRemove
				ds.Tables("ItemListing").Columns.Remove(sColumn)
			Next

			' `Clone` copies the schema without rows. The relation has to be removed before its
			' child table, because a table that takes part in a relation cannot be removed.
			dsTemp = SourceItems.Clone
			dsTemp.Relations.Remove("ItemSource")
			dsTemp.Tables.Remove("NestingResultItemListing")
			dsTemp.Tables.Remove("NestingResult")

			Dim dr As DataRow
			Dim t_drows() As DataRow

			' A flagged allocation counts as complete-cut only when `StockListing` has no row with
			' its ID. Example: flagged IDs 10 and 11 with 11 in `StockListing` means only 10 is
			' imported, and 11 travels only in `@PartCutBars`.
			t_drows = SourceItems.Tables("NestingResultAllocation").Select("Uncut=True")
			For Each dr In t_drows
				If ds.Tables("StockListing").Select("NestingResultAllocationID=" & dr("NestingResultAllocationID").ToString).Count = 0 Then
					dsTemp.Tables("NestingResultAllocation").ImportRow(dr)
				End If
			Next

			Dim col As DataColumn
			' Only the ID and `Quantity` are sent for complete-cut bars. The loop enumerates the
			' source table's columns, which match the clone's, so it never modifies the collection
			' it walks.
			For Each col In SourceItems.Tables("NestingResultAllocation").Columns
				If col.ColumnName <> "NestingResultAllocationID" And col.ColumnName <> "Quantity" Then
					dsTemp.Tables("NestingResultAllocation").Columns.Remove(col.ColumnName)
				End If
			Next


			tobjDatabase = New Support.Database("p_obj_contractnesting_uncutting_uncut", ConnectString, True, False, True)

			tobjDatabase.Add("@UserName", UserName)
			' Byte options are widened with `CInt` before being added as parameters.
			tobjDatabase.Add("@RecoveryOption", CInt(RecoveryOption))
			tobjDatabase.Add("@RecoverCompleteBar", CInt(ReturnOption))
			tobjDatabase.Add("@UnIssueMarkItems", UnIssueMarkItems)
			tobjDatabase.Add("@CompleteCutBars", dsTemp.GetXml)
			tobjDatabase.Add("@PartCutBars", ds.GetXml)
			tobjDatabase.Add("@RemoveFromReleasedOrder", RemoveFromReleasedOrder)
			tobjDatabase.Add("@ForceUnIssuePartCut", UnissuePartCut)
			tobjDatabase.Add("@SheetRecoveryOption", CInt(SheetRecoveryOption))

			tobjDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

	End Class
End Namespace
