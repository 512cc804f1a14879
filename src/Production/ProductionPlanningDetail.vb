' Wraps the stored procedures behind detailed production planning. Each public member builds a
' Support.Database call with the current UserName, adds typed parameters, and then either runs it
' for its side effect or returns the resulting DataSet. DataSet inputs such as planned data,
' selections, priorities and reissue plans go to the procedure as one XML string from GetXml, so a
' whole set travels in a single parameter. Returned tables arrive unnamed and are renamed by
' position, which ties each method to its procedure's result-set order. GetUnplannedItems and
' GetDetailPlanning then add DataRelations over the renamed tables so callers can move between
' parent and child rows.
Imports VelveTra.Production

Namespace Production


	''' <summary>
	''' Business object for detailed-plan rows. Besides the base insert, update and delete-by-ID
	''' wiring set in the constructor, it adds query and command methods that each name their own
	''' procedure directly instead of using the StoredProc members.
	''' </summary>
	Public Class ProductionPlanningDetail
		Inherits Base.BaseBusinessObject

		''' <summary>
		''' Constructor
		''' </summary>
		''' <param name="tstrUserName"></param>
		''' <param name="tstrConnectString"></param>
		''' <remarks></remarks>
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString, "", "")

			' Only TableAlias1 is set here, so this object describes a single aliased table.
			TableAlias1 = "DetailedPlanning"

			' Only the insert, update and delete-by-ID procedures are named here;
			' StoredProcGetByID, StoredProcSearch and StoredProcDelete keep whatever the base
			' constructor gives them.
			StoredProcInsert = "p_obj_production_detailedplanning_insert"
			StoredProcUpdate = "p_obj_production_detailedplanning_update"

			StoredProcDeleteByID = "p_obj_production_detailedplanning_deletebyid"


		End Sub

		Public Function GetUnplannedItems(ByVal FacilityID As Integer, ByVal Processes As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal PlannedData As DataSet) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_unplanned", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@FacilityID", FacilityID)
			objDatabase.Add("@Processes", Processes)
			objDatabase.Add("@FromDate", FromDate)
			objDatabase.Add("@ToDate", ToDate)
			objDatabase.Add("@xml", PlannedData.GetXml)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			' The result needs at least two tables: the first becomes UnplannedWork and the second
			' Phases. With fewer, Tables(1) throws IndexOutOfRangeException.
			dsRV.DataSetName = "UnplannedWork"
			dsRV.Tables(0).TableName = "UnplannedWork"
			dsRV.Tables(1).TableName = "Phases"

			' Each array ends up holding one column, so the relation is keyed on LotProcessKey
			' alone. The empty (-1) sizes are replaced by the array literals that follow.
			Dim clMasterColumn(-1) As DataColumn
			Dim clChildColumn(-1) As DataColumn

			clMasterColumn = {dsRV.Tables("UnplannedWork").Columns("LotProcessKey")}
			clChildColumn = {dsRV.Tables("Phases").Columns("LotProcessKey")}

			' This Add overload creates constraints, so it also puts a unique constraint on
			' UnplannedWork.LotProcessKey and a foreign key on Phases. A repeated key in
			' UnplannedWork, or a Phases row whose key has no parent, makes Add throw. Once it
			' succeeds, GetChildRows("Phases") on an UnplannedWork row with key K returns every
			' Phases row with key K.
			dsRV.Relations.Add("Phases", clMasterColumn, clChildColumn)

			Return dsRV
		End Function

		''' <summary>
		''' Sends the planning selection as XML with a start and end date. Result sets one, two and
		''' three become WorkOrders, WorkStations and Locations. No relations are added, so callers
		''' join these tables themselves.
		''' </summary>
		Public Function GetWorkOrders(ByVal SelectData As DataSet, ByVal StartDate As Date, ByVal EndDate As Date) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_workorders", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@PlanningDetail", SelectData.GetXml())
			objDatabase.Add("@StartDate", StartDate)
			objDatabase.Add("@EndDate", EndDate)
			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			dsRV.DataSetName = "WorkOrders"
			dsRV.Tables(0).TableName = "WorkOrders"
			dsRV.Tables(1).TableName = "WorkStations"
			dsRV.Tables(2).TableName = "Locations"
			Return dsRV
		End Function

		''' <summary>
		''' Runs the cancel procedure for one work order within a lot and facility; the scalar that
		''' Execute returns is not read.
		''' </summary>
		Public Sub CancelWorkOrder(ProductionWorkOrderID As Integer, LotID As Integer, FacilityID As Integer)
			Dim objDatabase As New Support.Database("p_obj_production_planning_detail_cancel_workorder", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@FacilityID", FacilityID)
			objDatabase.Add("@ProductionWorkOrderID", ProductionWorkOrderID)
			objDatabase.Add("@LotID", LotID)

			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
		End Sub

		''' <summary>
		''' Sends both the new and the old workstation and item location for one process of a work
		''' order. FixedMinutes and PerUnitMinutes are always sent, even when UpdateProcessTime is
		''' False, so callers must still supply values for them.
		''' </summary>
		Public Sub ReallocateProcess(LotID As Integer, WorkOrderTypeID As Integer, ProductionWorkOrderID As Integer,
									 ProductionProcessID As Integer, ProductionWorkStationID As Integer, ItemLocationID As Integer,
									  OldProductionWorkStationID As Integer, OldItemLocationID As Integer, UpdateProcessTime As Boolean,
										FixedMinutes As Double, PerUnitMinutes As Double)

			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_update_process", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@LotID", LotID)
			objDatabase.Add("@WorkOrderTypeID", WorkOrderTypeID)
			objDatabase.Add("@ProductionWorkOrderID", ProductionWorkOrderID)
			objDatabase.Add("@ProductionProcessID", ProductionProcessID)
			objDatabase.Add("@ProductionWorkStationID", ProductionWorkStationID)
			objDatabase.Add("@ItemLocationID", ItemLocationID)
			objDatabase.Add("@OldProductionWorkStationID", OldProductionWorkStationID)
			objDatabase.Add("@OldItemLocationID", OldItemLocationID)
			objDatabase.Add("@UpdateProcessTime", UpdateProcessTime)
			objDatabase.Add("@FixedMinutes", FixedMinutes)
			objDatabase.Add("@PerUnitMinutes", PerUnitMinutes)

			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

		''' <summary>
		''' Takes the same inputs as GetWorkOrders but calls a different procedure. Only the first
		''' table is named (WorkOrders); any further result sets keep whatever names Execute gave
		''' them.
		''' </summary>
		Public Function GetWorkOrdersPriority(ByVal SelectData As DataSet, ByVal StartDate As Date, ByVal EndDate As Date) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_workorderpriority", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@PlanningDetail", SelectData.GetXml())
			objDatabase.Add("@StartDate", StartDate)
			objDatabase.Add("@EndDate", EndDate)
			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			dsRV.DataSetName = "WorkOrders"
			dsRV.Tables(0).TableName = "WorkOrders"
			Return dsRV
		End Function

		''' <summary>
		''' Sends the priority DataSet as XML with only a start date, not a date range, and returns
		''' nothing to the caller.
		''' </summary>
		Public Sub SaveWorkOrdersPriority(PriorityData As DataSet, StartDate As DateTime)
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_workorderpriority_update", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@PriorityData", PriorityData.GetXml())
			objDatabase.Add("@StartDate", StartDate)
			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

		''' <summary>
		''' Loads the full planning model for the date range: plans, locations, facilities, lots,
		''' contracts, work orders with their processes and quantities, calendars and working times,
		''' exceptions, employees and weekly capacity. facilities and processes each go as one
		''' string. The procedure must return at least thirty result sets, in the order named below.
		''' </summary>
		Public Function GetDetailPlanning(startDate As DateTime, endDate As DateTime, facilities As String, processes As String) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_get_plans", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@Facilities", facilities)
			objDatabase.Add("@Processes", processes)
			objDatabase.Add("@StartDate", startDate)
			objDatabase.Add("@EndDate", endDate)
			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			Dim planningCount As Integer = dsRV.Tables.Count
			' Renaming must finish before the relations below are added, because they look tables
			' up by these names. A misspelt name makes Tables(...) return Nothing, and the Columns
			' call on it then throws.
			dsRV.Tables(0).TableName = "Plan"
			dsRV.Tables(1).TableName = "Location"
			dsRV.Tables(2).TableName = "Facility"
			dsRV.Tables(3).TableName = "Listing"
			dsRV.Tables(4).TableName = "Lot"
			dsRV.Tables(5).TableName = "Contract"
			dsRV.Tables(6).TableName = "WorkOrder"
			dsRV.Tables(7).TableName = "WorkOrderContract"
			dsRV.Tables(8).TableName = "WorkOrderProcess"
			dsRV.Tables(9).TableName = "WorkOrderProcessQuantity"
			dsRV.Tables(10).TableName = "ProductionProcess"
			dsRV.Tables(11).TableName = "ProductionStage"
			dsRV.Tables(12).TableName = "WorkStation"
			dsRV.Tables(13).TableName = "LotMaterialsAvailable"
			dsRV.Tables(14).TableName = "Employee"
			dsRV.Tables(15).TableName = "Calendar"
			dsRV.Tables(16).TableName = "WorkWeek"
			dsRV.Tables(17).TableName = "TimePeriod"
			dsRV.Tables(18).TableName = "WorkWeekDay"
			dsRV.Tables(19).TableName = "WorkingTime"
			dsRV.Tables(20).TableName = "BaseCalendar"
			dsRV.Tables(21).TableName = "PlanningException"
			dsRV.Tables(22).TableName = "PlanningExceptionWorkingTime"
			dsRV.Tables(23).TableName = "FacilityCalendar"
			dsRV.Tables(24).TableName = "EmployeeCalendar"
			dsRV.Tables(25).TableName = "WorkStationCalendar"
			dsRV.Tables(26).TableName = "WeekDayWorkingTime"
			dsRV.Tables(27).TableName = "WorkWeekTimePeriod"
			dsRV.Tables(28).TableName = "EmployeeProcess"
			dsRV.Tables(29).TableName = "FacilityProcessWeeklyCapacity"

			' Every relation here passes createConstraints as False, so no unique or foreign-key
			' constraints are added and duplicate or orphan keys load without error; the relations
			' serve only for navigation. Several links are declared in both directions, for
			' example WorkOrderContractWorkOrder and WorkOrderWorkOrderContract, so either table
			' can act as parent in GetChildRows.
			dsRV.Relations.Add("WorkOrderProcessQuantityWorkOrderContract", dsRV.Tables("WorkOrderProcessQuantity").Columns("WorkOrderContractID"), dsRV.Tables("WorkOrderContract").Columns("WorkOrderContractID"), False)
			dsRV.Relations.Add("WorkOrderContractLot", dsRV.Tables("WorkOrderContract").Columns("LotID"), dsRV.Tables("Lot").Columns("LotID"), False)
			dsRV.Relations.Add("WorkOrderContractWorkOrder", dsRV.Tables("WorkOrderContract").Columns("WorkOrderID"), dsRV.Tables("WorkOrder").Columns("WorkOrderID"), False)
			dsRV.Relations.Add("WorkOrderWorkOrderContract", dsRV.Tables("WorkOrder").Columns("WorkOrderID"), dsRV.Tables("WorkOrderContract").Columns("WorkOrderID"), False)

			dsRV.Relations.Add("WorkOrderProcessWorkOrder", dsRV.Tables("WorkOrderProcess").Columns("WorkOrderID"), dsRV.Tables("WorkOrder").Columns("WorkOrderID"), False)
			dsRV.Relations.Add("WorkOrderWorkOrderProcess", dsRV.Tables("WorkOrder").Columns("WorkOrderID"), dsRV.Tables("WorkOrderProcess").Columns("WorkOrderID"), False)
			' The first table is the parent here. A WorkOrderProcess row with WorkStationID 7
			' reaches, through GetChildRows on this relation, the WorkStation rows whose
			' ProductionWorkStationID is 7.
			dsRV.Relations.Add("WorkOrderProcessWorkStation", dsRV.Tables("WorkOrderProcess").Columns("WorkStationID"), dsRV.Tables("WorkStation").Columns("ProductionWorkStationID"), False)
			dsRV.Relations.Add("WorkOrderProcessItemLocation", dsRV.Tables("WorkOrderProcess").Columns("ItemLocationID"), dsRV.Tables("Location").Columns("ItemLocationID"), False)
			dsRV.Relations.Add("WorkOrderProcessProductionProcess", dsRV.Tables("WorkOrderProcess").Columns("ProductionProcessID"), dsRV.Tables("ProductionProcess").Columns("ProductionProcessID"), False)

			dsRV.Relations.Add("WorkOrderProcessQuantityWorkOrderProcess", dsRV.Tables("WorkOrderProcessQuantity").Columns("WorkOrderProcessID"), dsRV.Tables("WorkOrderProcess").Columns("WorkOrderProcessID"), False)
			dsRV.Relations.Add("WorkOrderProcessWorkOrderProcessQuantity", dsRV.Tables("WorkOrderProcess").Columns("WorkOrderProcessID"), dsRV.Tables("WorkOrderProcessQuantity").Columns("WorkOrderProcessID"), False)
			' The relation named WorkOrderContract links WorkOrder.ContractID to Contract.
			' Relation names are kept apart from table names, so it does not clash with the
			' WorkOrderContract table.
			dsRV.Relations.Add("WorkOrderContract", dsRV.Tables("WorkOrder").Columns("ContractID"), dsRV.Tables("Contract").Columns("ContractID"), False)

			Return dsRV
		End Function
		''' <summary>
		''' Loads the lot-related tables for one lot, using the same names as GetDetailPlanning;
		''' eight result sets are expected, and no relations are added.
		''' </summary>
		Public Function GetDetailPlanningLot(lotId As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_lot", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@LotID", lotId)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			Dim planningCount As Integer = dsRV.Tables.Count
			dsRV.Tables(0).TableName = "Listing"
			dsRV.Tables(1).TableName = "Lot"
			dsRV.Tables(2).TableName = "Contract"
			dsRV.Tables(3).TableName = "WorkOrder"
			dsRV.Tables(4).TableName = "WorkOrderContract"
			dsRV.Tables(5).TableName = "WorkOrderProcess"
			dsRV.Tables(6).TableName = "WorkOrderProcessQuantity"
			dsRV.Tables(7).TableName = "LotMaterialsAvailable"

			Return dsRV
		End Function

		''' <summary>
		''' Loads one item location with its facility and calendar tables, named as in
		''' GetDetailPlanning; fourteen result sets are expected.
		''' </summary>
		Public Function GetDetailPlanningLocation(itemLocationId As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_itemlocation", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@ItemLocationID", itemLocationId)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			Dim planningCount As Integer = dsRV.Tables.Count
			dsRV.Tables(0).TableName = "Location"
			dsRV.Tables(1).TableName = "Facility"
			dsRV.Tables(2).TableName = "Calendar"
			dsRV.Tables(3).TableName = "WorkWeek"
			dsRV.Tables(4).TableName = "TimePeriod"
			dsRV.Tables(5).TableName = "WorkWeekDay"
			dsRV.Tables(6).TableName = "WorkingTime"
			dsRV.Tables(7).TableName = "BaseCalendar"
			dsRV.Tables(8).TableName = "PlanningException"
			dsRV.Tables(9).TableName = "PlanningExceptionWorkingTime"
			dsRV.Tables(10).TableName = "FacilityCalendar"
			dsRV.Tables(11).TableName = "WeekDayWorkingTime"
			dsRV.Tables(12).TableName = "WorkWeekTimePeriod"
			dsRV.Tables(13).TableName = "FacilityProcessWeeklyCapacity"

			Return dsRV
		End Function

		''' <summary>
		''' Loads one workstation with its calendar tables, named as in GetDetailPlanning; twelve
		''' result sets are expected.
		''' </summary>
		Public Function GetDetailPlanningWorkStation(workStationid As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_workStation", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@WorkStationID", workStationid)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			Dim planningCount As Integer = dsRV.Tables.Count
			dsRV.Tables(0).TableName = "WorkStation"
			dsRV.Tables(1).TableName = "Calendar"
			dsRV.Tables(2).TableName = "WorkWeek"
			dsRV.Tables(3).TableName = "TimePeriod"
			dsRV.Tables(4).TableName = "WorkWeekDay"
			dsRV.Tables(5).TableName = "WorkingTime"
			dsRV.Tables(6).TableName = "BaseCalendar"
			dsRV.Tables(7).TableName = "PlanningException"
			dsRV.Tables(8).TableName = "PlanningExceptionWorkingTime"
			dsRV.Tables(9).TableName = "WorkStationCalendar"
			dsRV.Tables(10).TableName = "WeekDayWorkingTime"
			dsRV.Tables(11).TableName = "WorkWeekTimePeriod"

			Return dsRV
		End Function

		''' <summary>
		''' Loads one production process with its stage, employees and calendar tables, named as in
		''' GetDetailPlanning; fifteen result sets are expected.
		''' </summary>
		Public Function GetDetailPlanningProductionProcess(productionProcessid As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_productionprocess", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@ProductionProcessID", productionProcessid)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			Dim planningCount As Integer = dsRV.Tables.Count
			dsRV.Tables(0).TableName = "ProductionProcess"
			dsRV.Tables(1).TableName = "ProductionStage"
			dsRV.Tables(2).TableName = "Employee"
			dsRV.Tables(3).TableName = "Calendar"
			dsRV.Tables(4).TableName = "WorkWeek"
			dsRV.Tables(5).TableName = "TimePeriod"
			dsRV.Tables(6).TableName = "WorkWeekDay"
			dsRV.Tables(7).TableName = "WorkingTime"
			dsRV.Tables(8).TableName = "BaseCalendar"
			dsRV.Tables(9).TableName = "PlanningException"
			dsRV.Tables(10).TableName = "PlanningExceptionWorkingTime"
			dsRV.Tables(11).TableName = "EmployeeCalendar"
			dsRV.Tables(12).TableName = "WeekDayWorkingTime"
			dsRV.Tables(13).TableName = "WorkWeekTimePeriod"
			dsRV.Tables(14).TableName = "EmployeeProcess"

			Return dsRV
		End Function

		''' <summary>
		''' Returns the unissued marks and their items, the display instances, and both the affected
		''' and the existing plans for the given work orders. WorkOrderIDs is sent as one string, so
		''' its list format is set by the procedure.
		''' </summary>
		Public Function GetItemsForReissue(WorkOrderIDs As String) As DataSet
			Dim objDatabase As New Support.Database("p_obj_production_detailedplanning_getitems_for_reissue", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@ProductionWorkOrderIDs", WorkOrderIDs)

			Dim dsRV As DataSet
			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			dsRV.Tables(0).TableName = "UnIssuedMarkItems"
			dsRV.Tables(1).TableName = "UnIssuedMarks"
			dsRV.Tables(2).TableName = "DisplayInstances"
			dsRV.Tables(3).TableName = "AffectedPlans"
			dsRV.Tables(4).TableName = "ExistingPlans"

			Return dsRV
		End Function

		''' <summary>
		''' Sends the plans as XML for one facility and returns nothing to the caller.
		''' </summary>
		Public Sub ReissuedPlans(Plans As DataSet, FacilityID As Integer)
			Dim objDatabase As New Support.Database("p_obj_production_planning_detail_reissue_plans", ConnectString, True, False, True)

			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@FacilityID", FacilityID)

			objDatabase.Add("@Plans", Plans.GetXml())
			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
		End Sub


	End Class

End Namespace
