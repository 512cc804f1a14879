' Manages proposed production movements with their items and packages through stored procedures.
' The constructor points the base business object at this entity's insert, update, delete, search,
' get-by-ID and delete-by-ID procedures. The remaining methods send a caller's DataSet as one XML
' parameter to procedures that add, remove or batch-update items and packages, or that fetch
' candidate processes, packages and reports. Fetch methods rename returned tables by position, so
' each one depends on its procedure's result-set order.
Namespace Production

	Public Class ProductionProposedMovement
		Inherits Base.BaseBusinessObject

#Region " Constructor "
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString, "", "")
			' Four aliases cover the movement, its items, and a metadata table for each;
			' TableAliasSearch reuses the movement alias.
			TableAlias1 = "ProductionProposedMovement"
			TableAlias2 = "ProductionProposedMovement_Meta"
			TableAlias3 = "ProductionProposedMovementItem"
			TableAlias4 = "ProductionProposedMovementItem_Meta"
			TableAliasSearch = "ProductionProposedMovement"

			StoredProcInsert = "p_obj_production_proposed_movement_insert"
			StoredProcUpdate = "p_obj_production_proposed_movement_update"
			StoredProcDelete = "p_obj_production_proposed_movement_delete"
			StoredProcSearch = "p_obj_production_proposed_movement_search"
			StoredProcGetByID = "p_obj_production_proposed_movement_getbyid"
			StoredProcExport = ""
			StoredProcImport = ""
			StoredProcDeleteByID = "p_obj_production_proposed_movement_deletebyid"
		End Sub
#End Region


		''' <summary>
		''' Extends the base load: the fifth table is renamed ProductionPackageItem and linked to
		''' the items table without constraints. This relies on the base result having at least five
		''' tables, one of them named ProductionProposedMovementItem; otherwise the rename or the
		''' Columns lookup throws.
		''' </summary>
		Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
			Dim objDs As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

			objDs.Tables(4).TableName = "ProductionPackageItem"

			' GetChildRows("ProductionPackage") on an item row whose
			' ProductionProposedMovementItemID is 12 returns the package-item rows with that ID.
			' With createConstraints as False, unmatched rows are allowed.
			objDs.Relations.Add("ProductionPackage", objDs.Tables("ProductionProposedMovementItem").Columns("ProductionProposedMovementItemID"), objDs.Tables("ProductionPackageItem").Columns("ProductionProposedMovementItemID"), False)

			Return objDs
		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' DeleteItems
		''' </summary>
		''' <param name="pobjDataSet"></param>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Sub DeleteMovementItems(ByVal pobjDataSet As DataSet)

			' Deletes the items listed in the DataSet. This overload leaves @Remove out of the
			' call entirely.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_delete_items", ConnectString, True, False, True)
			Dim objResult As Object

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			objResult = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub
		Public Sub DeleteMovementItems(ByVal pobjDataSet As DataSet, ByVal RemoveEmptyMovements As Boolean)

			' Calls the same procedure as the overload above, but also passes RemoveEmptyMovements
			' as @Remove.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_delete_items", ConnectString, True, False, True)
			Dim objResult As Object

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			objDatabase.Add("@Remove", RemoveEmptyMovements)
			objResult = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

		Public Function GetMovementItems(ByVal pobjDataSet As DataSet, ByVal DisplayInstances As Boolean) As DataSet

			' Fetches items for the XML selection. Unlike GetProcessesToAdd, @DisplayInstances is
			' always sent here, whether True or False. Only the first table is named.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_items_get", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			objDatabase.Add("@DisplayInstances", DisplayInstances)
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			dsRV.Tables(0).TableName = "ProductionProposedMovementItem"

			Return dsRV

		End Function


		Public Function GetProcessesToAdd(ByVal pobjDataSet As DataSet) As DataSet

			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_getprocesses_toadd", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			' @DisplayInstances is added only when DisplayInstance is True; when it is False, the
			' parameter is omitted rather than sent as False.
			If DisplayInstance = True Then
				objDatabase.Add("@DisplayInstances", True)
			End If

			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			' Four result sets are expected: candidate items, their documents, work-order
			' processes, and the processes already on documents.
			dsRV.Tables(0).TableName = "ProductionProposedMovementItem"
			dsRV.Tables(1).TableName = "ProductionProposedMovementDocuments"
			dsRV.Tables(2).TableName = "ProductionWorkOrderProcesses"
			dsRV.Tables(3).TableName = "ProductionWorkOrderProcessesOnDocuments"

			Return dsRV

		End Function

		Public Function GetPackagesToAdd(ByVal pobjDataSet As DataSet) As DataSet

			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_getpackages_toadd", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			' Three result sets are expected: candidate packages, their documents, and packages
			' with invalid documents.
			dsRV.Tables(0).TableName = "ProductionProposedMovementPackage"
			dsRV.Tables(1).TableName = "ProductionProposedMovementDocuments"
			dsRV.Tables(2).TableName = "InvalidPackageDocuments"

			Return dsRV

		End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' AddItems
		''' </summary>
		''' <param name="pobjDataSet"></param>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Sub AddMovementItems(ByVal pobjDataSet As DataSet)

			' Adds the items listed in the DataSet and returns nothing to the caller.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_items_add", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			dsRV = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)


		End Sub
		Public Sub AddMovementPackages(ByVal pobjDataSet As DataSet)

			' Package counterpart of AddMovementItems: same XML parameter and procedure pattern,
			' different procedure.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_packages_add", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			dsRV = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)


		End Sub
		''' -----------------------------------------------------------------------------
		''' <summary>
		''' BatchUpdate
		''' </summary>
		''' <param name="pobjDataSet"></param>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Sub BatchUpdate(ByVal pobjDataSet As DataSet)

			' Applies the whole DataSet in one procedure call, passed as a single XML parameter.
			Dim objDatabase As New Support.Database("p_obj_Production_Proposed_Movement_BatchUpdate", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", pobjDataSet.GetXml)
			dsRV = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

		''' <summary>
		''' Get the reports for this proposed movement
		''' </summary>
		''' <param name="productionProposedMovementID"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetReportsByID(productionProposedMovementID As Integer) As DataSet

			' Returns the reports for one movement as a single ProposedMovementReport table.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_get_reports_by_id", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@ProductionProposedMovementID", productionProposedMovementID)
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			dsRV.Tables(0).TableName = "ProposedMovementReport"

			Return dsRV
		End Function

		''' <summary>
		''' Get the proposed movement reports for this work order contract
		''' </summary>
		''' <param name="productionWorkOrderContractID"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function GetReportsByProductionWorkOrderContractID(productionWorkOrderContractID As Integer) As DataSet

			' Gives the same ProposedMovementReport table name as GetReportsByID, but the reports
			' are keyed by work order contract, so callers can read either result the same way.
			Dim objDatabase As New Support.Database("p_obj_production_proposed_movement_get_reports_by_pwocid", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@ProductionWorkOrderContractID", productionWorkOrderContractID)

			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			dsRV.Tables(0).TableName = "ProposedMovementReport"

			Return dsRV
		End Function

	End Class

End Namespace
