Namespace Production

	''' <summary>
	''' Reads and saves long-range capacity plans. Updates travel as a single XML document, and
	''' reads pass through RenameDataTables before returning.
	''' </summary>
	Public Class ProductionPlanningLongRange
		Inherits Base.BaseBusinessObject

#Region "Constructor"

		''' <summary>
		''' Constructor
		''' </summary>
		''' <param name="tstrUserName"></param>
		''' <param name="tstrConnectString"></param>
		''' <remarks></remarks>
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

			MyBase.New(tstrUserName, tstrConnectString, "", "")

			'Set aliases for core database table(s), these
			'names are used in the database as aliases and
			'therefore can be any value you desire.
			'This is so that you have the same table
			'name on different types of
			'data definitions, i.e., SearchGrid_4 has the
			'same data returned as SearchGrid_5
			' but is accessing different tables...
			TableAlias1 = "ProductionPlanningLongRange"
			TableAlias2 = "CapacityAvailable"
			TableAlias3 = "ProductionPlanningLongRangeEvent"
			TableAlias4 = "ProductionPlanningLongRangeLineLink"

			'Set default stored procedure name
			StoredProcUpdate = "p_obj_production_planning_longrange_update"
			StoredProcDelete = "p_obj_production_planning_longrange_delete"
			StoredProcGetByID = "p_obj_production_planning_longrange_get"

		End Sub

#End Region

		''' <summary>
		''' GetXml omits deleted rows and null columns, so removals and cleared values must be
		''' carried as data in the set. An empty set sends only the root element.
		''' </summary>
		Public Sub Updatedata(ByVal tdsUpdates As DataSet)
			Dim objDatabase As New Support.Database(StoredProcUpdate, ConnectString, True, False, True)
			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", tdsUpdates.GetXml)
			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
		End Sub
		''' <summary>
		''' Dates are passed as strings for the server to convert. When omitted, facility and
		''' contract are sent as -1 and view as 1.
		''' </summary>
		Public Function RetrieveData(ByVal dteStartDate As String, ByVal dteEndDate As String, Optional ByVal tintFacility As Integer = -1, Optional tintViewID As Integer = 1, Optional tintContractID As Integer = -1) As DataSet
			Dim objDatabase As New Support.Database(StoredProcGetByID, ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@StartDate", dteStartDate)
			objDatabase.Add("@EndDate", dteEndDate)
			objDatabase.Add("@Facility", tintFacility)
			objDatabase.Add("@View", tintViewID)
			objDatabase.Add("@ContractID", tintContractID)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			RenameDataTables(dsRV)

			'148794 Fix
			For Each dt As DataTable In dsRV.Tables
				For Each dc As DataColumn In dt.Columns
					If dc.ColumnName.StartsWith("WKCom_") Then
						dc.ColumnName = dc.ColumnName.Replace(" ", "~#~")
					End If
				Next
			Next

			Return dsRV
		End Function
		''' <summary>
		''' Sends only the user name, so every other procedure parameter must have a default.
		''' </summary>
		Public Function RetrieveData() As DataSet
			Dim objDatabase As New Support.Database(StoredProcGetByID, ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			RenameDataTables(dsRV)

			Return dsRV
		End Function

		Public Function GetLotData(ByVal intContractID As Integer, ByVal intPhaseID As Integer) As DataSet

			Dim objDatabase As New Support.Database("p_obj_production_planning_longrange_get_lots", ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@ContractID", intContractID)
			objDatabase.Add("@PhaseID", intPhaseID)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			'rename tables 
			dsRV.Tables(0).TableName = "Lots"

			Return dsRV
		End Function

		Public Sub UpdateDetailLink(dataSet As DataSet)

			Dim objDatabase As New Support.Database("p_obj_production_planning_longrange_update_detail_link", ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@xml", dataSet.GetXml())
			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

	End Class

End Namespace
