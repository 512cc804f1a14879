' Business object for production required tasks and their properties, strategies and strategy
' processes, each with a metadata table. The permission and user-restriction overrides set
' TableAlias1 to RequiredTask for the length of the base call, then restore
' ProductionRequiredTask. The base therefore sees the shorter alias only during that call. The
' wizard methods load tasks for a work-order type, list tasks and properties for a property type,
' and save wizard results sent as XML.
Namespace Production

	Public Class ProductionRequiredTask
		Inherits Base.BaseBusinessObject


#Region " Constructor "
		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
			MyBase.New(tstrUserName, tstrConnectString, "", "")
			TableAlias1 = "ProductionRequiredTask"
			TableAlias2 = "ProductionRequiredTask_Meta"
			TableAlias3 = "ProductionRequiredTaskProperty"
			TableAlias4 = "ProductionRequiredTaskProperty_Meta"
			TableAlias5 = "ProductionRequiredTaskStrategy"
			TableAlias6 = "ProductionRequiredTaskStrategy_Meta"
			TableAlias7 = "ProductionRequiredTaskStrategyProcess"
			TableAlias8 = "ProductionRequiredTaskStrategyProcess_Meta"

			TableAliasSearch = "ProductionRequiredTask"

			StoredProcInsert = "p_obj_productionrequiredtask_insert"
			StoredProcUpdate = "p_obj_productionrequiredtask_update"
			StoredProcDelete = "p_obj_productionrequiredtask_delete"

			StoredProcSearch = "p_obj_productionrequiredtask_search"
			StoredProcGetByID = "p_obj_productionrequiredtask_getbyid"
			StoredProcDeleteByID = "p_obj_productionrequiredtask_deletebyid"
		End Sub
#End Region

		Public Overloads Overrides Function VerifyUserPermissions1(ByVal pAction As enuSystemAction) As Boolean
			' The base result is stored in the function name before the alias is restored, so the
			' value returned is the one computed under the RequiredTask alias.
			TableAlias1 = "RequiredTask"
			VerifyUserPermissions1 = MyBase.VerifyUserPermissions1(pAction)
			TableAlias1 = "ProductionRequiredTask"
		End Function

		''' <summary>
		''' The user-restriction calls perform the same alias swap as VerifyUserPermissions1 around
		''' the base call.
		''' </summary>
		Public Overrides Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet
			TableAlias1 = "RequiredTask"
			GetUserRestrictionData = MyBase.GetUserRestrictionData(PIntID, FacilityID)
			TableAlias1 = "ProductionRequiredTask"
		End Function

		Public Overrides Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
			TableAlias1 = "RequiredTask"
			MyBase.UpdateUserRestrictionData(tintEntityID, objDataSet)
			TableAlias1 = "ProductionRequiredTask"
		End Sub

		Public Overrides Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
			TableAlias1 = "RequiredTask"
			MyBase.DeleteUserRestrictionData(tintEntityID)
			TableAlias1 = "ProductionRequiredTask"
		End Sub

		''' <summary>
		''' Returns the wizard data for one work-order type, with tables left as Execute named them.
		''' </summary>
		Public Function RequiredTasksGetWizard(ByVal WorkOrderType As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_productionrequiredtask_getwizard", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@WorkOrderTypeID", WorkOrderType)

			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			Return dsRV

		End Function

		''' <summary>
		''' Two result sets are expected: the tasks, then their properties for the given property
		''' type.
		''' </summary>
		Public Function RequiredTasksPropertiesByPropertyType(ByVal PropertyType As Integer) As DataSet
			Dim objDatabase As New Support.Database("p_obj_productionrequiredtask_getbypropertytype", ConnectString, True, False, True)
			Dim dsRV As DataSet

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@PropertyType", PropertyType)

			dsRV = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

			dsRV.Tables(0).TableName = "ProductionRequiredTask"
			dsRV.Tables(1).TableName = "ProductionRequiredTaskProperty"

			Return dsRV

		End Function

		''' <summary>
		''' DeleteAllExistingTasks and InstanceMode are passed straight through, ExtractedData goes
		''' as one XML string, and nothing is returned to the caller.
		''' </summary>
		Public Sub RequiredTasksUpdateWizard(ByVal WorkOrderType As Integer, ByVal DeleteAllExistingTasks As Boolean, ByVal InstanceMode As Boolean, ByVal ExtractedData As DataSet)
			Dim objDatabase As New Support.Database("p_obj_productionrequiredtask_updatewizard", ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@DeleteAllTasks", DeleteAllExistingTasks)
			objDatabase.Add("@WorkOrderTypeID", WorkOrderType)
			objDatabase.Add("@InstanceMode", InstanceMode)

			objDatabase.Add("@ExtractedData", ExtractedData.GetXml)

			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
		End Sub

	End Class

End Namespace
