' Gives callers access to production cutting transactions held in the database. Its standard
' insert, update, search, load and delete operations run through the base class, using the
' procedure names and table aliases set in the constructor. Every other method builds a Database
' command for one named stored procedure, adds the current UserName (except GetItemCuts) and its
' own arguments, and then either returns the resulting DataSet or discards it. GetByID adds a
' relation over the loaded tables so that each out line can reach its welded bar components. The
' user-field overrides switch TableAlias1 for the length of one base call and then set it back.
Imports VelveTra.Support.Database
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports VelveTra.Inventory

Namespace Production
    Public Class ProductionCutting
        Inherits BaseBusinessObject

#Region "Class Variables"
        Public Enum enuItemsToInclude
            Both = 1
            Free = 2
            ThisContract = 3
        End Enum
#End Region

        ''' <summary>
        ''' Fixes the aliases and procedure names that the base class works from. TableAlias3 and
        ''' TableAlias7 must stay in step with the table names GetByID looks up when it builds its
        ''' relation.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
            TableAlias1 = "ItemInventoryProduction"
            TableAlias2 = "ItemInventoryProduction_Meta"
            TableAlias3 = "ItemInventoryOut"
            TableAlias4 = "ItemInventoryOut_Meta"
            TableAlias5 = "ItemInventoryIn"
            TableAlias6 = "ItemInventoryIn_Meta"
            TableAlias7 = "ItemInventory_WeldedBarComponents"

            TableAliasSearch = "ItemInventoryTransfer"
            StoredProcInsert = "p_obj_Production_Cutting_insert"
            StoredProcUpdate = "p_obj_Production_Cutting_update"
            StoredProcDelete = "p_obj_Production_Cutting_delete"
            StoredProcSearch = "p_obj_Production_Cutting_search"
            StoredProcGetByID = "p_obj_Production_Cutting_getbyid"
            StoredProcDeleteByID = "p_obj_Production_Cutting_deletebyid"
        End Sub

        ''' <summary>
        ''' Loads the record through the base class and then relates
        ''' ItemInventoryOut.TransactionLineID to
        ''' ItemInventory_WeldedBarComponents.WeldedBarTransActionLineID under the name WeldedBar.
        ''' By default the Add also creates unique and foreign key constraints. It therefore throws
        ''' if either table or column is missing, if TransactionLineID repeats, or if a component
        ''' row points at a line ID with no out row.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional strRunAsUser As String = "") As DataSet
            Dim dsWeldedBar As DataSet
            dsWeldedBar = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
            dsWeldedBar.Relations.Add("WeldedBar", _
            dsWeldedBar.Tables("ItemInventoryOut").Columns("TransactionLineID"), _
            dsWeldedBar.Tables("ItemInventory_WeldedBarComponents").Columns("WeldedBarTransActionLineID"))
            Return dsWeldedBar
        End Function

        Public Function GetItemCuts(ByVal pintReservationID As Integer, ByVal pintItemID As Integer) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_ItemReservation_Getcuts", ConnectString, True, False, True)
            objDatabase.Add("@ItemReservationID", pintReservationID)
            objDatabase.Add("@ItemID", pintItemID)
            GetItemCuts = objDatabase.Execute(ResultType.DataSet, False, True)
        End Function

        Public Function SearchInventory(ByVal rows As Integer, ByVal pintItemId As Integer, ByVal pintsectiontypeid As Integer, ByVal pstrsectionsize As String, ByVal pintLocationID As Integer, ByVal pstrYardRef As String, ByVal pContractID As Integer, ByVal pPhaseID As Integer, ByVal SearchOption As enuItemsToInclude, ByVal pDisplayInstance As Integer, Optional ByVal pFacilityID As Integer = 0) As DataSet
            Dim objDatabase As Database
            Dim ds As DataSet

            ' Zero is replaced by 1000, so rows = 0 sends 1000 while rows = 50 sends 50; any other
            ' value, negative ones included, passes through unchanged.
            If rows = 0 Then rows = 1000
            objDatabase = New Database("p_obj_production_cutting_inventory_search", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@rows", rows)
            objDatabase.Add("@id", pintItemId)
            objDatabase.Add("@DisplayInstance", pDisplayInstance)
            ' The filters use numbered parameter names: @p1 location, @p2 yard reference, @p3
            ' section type, @p4 section size, @p5 contract, @p6 phase, @p7 the enuItemsToInclude
            ' option and @p8 facility.
            objDatabase.Add("@p1", pintLocationID)
            objDatabase.Add("@p2", pstrYardRef)
            objDatabase.Add("@p3", pintsectiontypeid)
            objDatabase.Add("@p4", pstrsectionsize)
            objDatabase.Add("@p5", pContractID)
            objDatabase.Add("@p6", pPhaseID)
            objDatabase.Add("@p7", SearchOption)
            ' For an Integer, Nothing is 0, so a facility of 0, the default, leaves @p8 off the
            ' command entirely.
            If pFacilityID <> Nothing Then objDatabase.Add("@p8", pFacilityID)
            ds = objDatabase.Execute(ResultType.DataSet, False, True)
            ' GetXml and WriteXml use the DataSet name as their root element, so the XML of this
            ' result is wrapped in WorkShopInventory; GetComponentMarks names its result the same
            ' way.
            ds.DataSetName = "WorkShopInventory"
            Return ds
        End Function

        ''' <summary>
        ''' Fetches the marks for an item within a contract and phase, sending the user name, item,
        ''' contract and phase.
        ''' </summary>
        Public Function GetComponentMarks(ByVal pintItemId As Integer, ByVal pintReservationID As Integer, ByVal pintcontractID As Integer, ByVal pintphaseID As Integer) As DataSet
            Dim objDatabase As Database
            Dim ds As DataSet
            objDatabase = New Database("p_obj_production_cutting_getmarksforcut", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ItemID", pintItemId)
            objDatabase.Add("@ContractID", pintcontractID)
            objDatabase.Add("@PhaseID", pintphaseID)
            ds = objDatabase.Execute(ResultType.DataSet, False, True)
            ds.DataSetName = "WorkShopInventory"
            GetComponentMarks = ds

        End Function

        Public Function GetBatchCutPlans(ByVal pintcontractID As Integer, ByVal pintPhaseID As Integer, ByVal pintBatchID As Integer, ByVal pintLotID As Integer, Optional ByVal pintFacilityID As Integer = 0) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_getbatchcutplan", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ContractID", pintcontractID)
            objDatabase.Add("@PhaseID", pintPhaseID)
            objDatabase.Add("@BatchID", pintBatchID)
            objDatabase.Add("@LotID", pintLotID)
            If (pintFacilityID <> Nothing) Then objDatabase.Add("@FacilityID", pintFacilityID)
            GetBatchCutPlans = objDatabase.Execute(ResultType.DataSet, False, True)
        End Function

        ''' <summary>
        ''' Returns plans for a contract, phase and lot; it takes no batch or facility filter,
        ''' unlike GetBatchCutPlans.
        ''' </summary>
        Public Function GetNotForProcurementPlans(ByVal pintcontractID As Integer, ByVal pintPhaseID As Integer, ByVal pintLotID As Integer) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_getnotforprocurementplan", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ContractID", pintcontractID)
            objDatabase.Add("@PhaseID", pintPhaseID)
            objDatabase.Add("@LotID", pintLotID)
            GetNotForProcurementPlans = objDatabase.Execute(ResultType.DataSet, False, True)
        End Function

        Public Sub GetCuttingPlanInventory(ByVal TransID As Integer, ByRef pallocationdataset As DataSet)

            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_cuttingplan_add", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@TransactionID", TransID)
            objDatabase.Add("@XML", pallocationdataset.GetXml())
            Try
                objDatabase.Execute(ResultType.DataSet, False, True)
            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Deletes one transaction line by its ID. Like the add methods below, it executes for its
        ''' effect on the database and ignores whatever the procedure returns.
        ''' </summary>
        Public Sub Deleteline(ByVal TransactionLineID As Integer)

            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_line_delete", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", TransactionLineID)
            objDatabase.Execute(ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' Adds a cut line against an existing transaction line; pintLineType is passed through as
        ''' an integer code with no checking here.
        ''' </summary>
        Public Sub AddCutline(ByVal pintTransactionLineID As Integer, ByVal pintLineType As Integer)
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_line_add", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintTransactionLineID)
            objDatabase.Add("@LineType", pintLineType)
            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Links a transaction line to a contract mark phase lot item for the given quantity, sent
        ''' as a Double so fractional quantities reach the procedure unchanged.
        ''' </summary>
        Public Sub AddMarkline(ByVal pintTransactionLineID As Integer, ByVal pintContractMarkPhaseLotItemID As Integer, ByVal pdblQuantity As Double)
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_markitem_add", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintTransactionLineID)
            objDatabase.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
            objDatabase.Add("@Quantity", pdblQuantity)

            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

        Public Sub AddInventoryline(ByVal PintHeaderID As Integer, ByVal pintItemInventoryID As Integer, ByVal pdblQuantity As Double, ByVal pIntItemInventoryTrackingGuidID As Integer)
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_inventory_add", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintItemInventoryID)
            objDatabase.Add("@TransactionID", PintHeaderID)
            objDatabase.Add("@Quantity", pdblQuantity)
            objDatabase.Add("@ItemInventoryTrackingGuidID", pIntItemInventoryTrackingGuidID)
            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub
        ''' <summary>
        ''' Returns inventory for a completed contract listing. pDisplayInstances defaults to False
        ''' and is sent as a Boolean, while SearchInventory takes its display instance as an
        ''' Integer.
        ''' </summary>
        Public Function GetCompletedContractListingInventory(ByVal pintContractListingID As Integer, Optional pDisplayInstances As Boolean = False) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_production_cutting_completed_contract_inventory", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintContractListingID)
            objDatabase.Add("@DisplayInstances", pDisplayInstances)
            Return objDatabase.Execute(ResultType.DataSet, False, True)
        End Function

#Region "overrides"

        Public Overrides ReadOnly Property GetBusinessObjectName() As String
            Get
                ' Fixed name this object reports for itself.
                GetBusinessObjectName = "ProductionCutting"
            End Get
        End Property

        ''' <summary>
        ''' Switches TableAlias1 to InventoryTransfer only for the base call, so user fields are
        ''' read against that alias. It then puts back ItemInventoryProduction so later calls on
        ''' this instance see the alias the constructor set.
        ''' </summary>
        Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
            TableAlias1 = "InventoryTransfer"
            GetUserFieldData = MyBase.GetUserFieldData(pIntID)
            TableAlias1 = "ItemInventoryProduction"
        End Function

        ''' <summary>
        ''' Same swap and restore as GetUserFieldData, around the read of the user field
        ''' definitions.
        ''' </summary>
        Public Overrides Function GetUserFields() As DataSet
            TableAlias1 = "InventoryTransfer"
            GetUserFields = MyBase.GetUserFields()
            TableAlias1 = "ItemInventoryProduction"
        End Function

        ''' <summary>
        ''' Same swap and restore, around writing user field values for one entity.
        ''' </summary>
        Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "ItemInventoryProduction"
        End Sub

        ''' <summary>
        ''' Same swap and restore, around saving the user field definitions.
        ''' </summary>
        Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "ItemInventoryProduction"
        End Sub
#End Region
    End Class

End Namespace
