' Handles production assembly transactions: it lists a contract's marks and locations, adds and
' removes mark lines on a transaction, reads a transaction's lines and reads completed inventory
' for a contract listing. Each method builds a Database call on one named stored procedure, adds
' @username first and then its own parameters, and executes it. The constructor registers six
' table aliases and the standard procedures with the base class. The user-field overrides at the
' end borrow TableAlias1 for the length of a base call, so they depend on the constructor having
' set it to ItemInventoryProduction.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Production

    Public Class ProductionAssembly
        Inherits BaseBusinessObject

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Default constructor for ProductionAssembly
        ''' </summary>
        ''' <param name="tstrUserName"></param>
        ''' <param name="tstrConnectString"></param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(tstrUserName As String, tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            ' The user-field overrides below replace TableAlias1 while their base call runs, so
            ' anything reading it during those calls sees InventoryTransfer instead of this value.
            TableAlias1 = "ItemInventoryProduction"
            TableAlias2 = "ItemInventoryProduction_Meta"
            TableAlias3 = "ItemInventoryOut"
            TableAlias4 = "ItemInventoryOut_Meta"
            TableAlias5 = "ItemInventoryIn"
            TableAlias6 = "ItemInventoryIn_Meta"
            TableAliasSearch = "ItemInventoryTransfer"

            StoredProcInsert = "p_obj_Production_Assembly_insert"
            StoredProcUpdate = "p_obj_Production_Assembly_update"
            StoredProcDelete = "p_obj_Production_Assembly_delete"
            StoredProcSearch = "p_obj_Production_Assembly_search"
            StoredProcGetByID = "p_obj_Production_Assembly_getbyid"

            StoredProcDeleteByID = "p_obj_production_assembly_deletebyid"
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' The location, phase and lot filters default to -1 and are always sent, so the procedure
        ''' receives -1 rather than a missing parameter when a caller omits them; what -1 selects is
        ''' decided by the procedure.
        ''' </summary>
        Public Function GetMarks(pintContractID As Integer, Optional pintLocationID As Integer = -1, Optional pintPhaseID As Integer = -1, Optional pintLotID As Integer = -1) As DataSet

            Dim objDatabase As New Database("p_obj_production_assembly_get_marks", ConnectString)
            Dim objMarks As DataSet

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintContractID)
            objDatabase.Add("@LocationID", pintLocationID)
            objDatabase.Add("@phaseid", pintPhaseID)
            objDatabase.Add("@lotid", pintLotID)
            objMarks = objDatabase.Execute(Database.ResultType.DataSet)

            Return objMarks

        End Function

        Public Function GetLocations(pintContractID As Integer) As DataSet

            Dim objDatabase As New Database("p_obj_production_assembly_get_locations", ConnectString)
            Dim objMarks As DataSet

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintContractID)
            objMarks = objDatabase.Execute(Database.ResultType.DataSet)

            Return objMarks

        End Function

        Public Sub AddMarkToAssemble(ByVal pintTransactionID As Integer, ByVal pintMarkID As Integer, ByVal pdblQuantity As Double, _
        ByVal pintSourceLocationID As Integer, ByVal pintTargetLocationID As Integer, ByVal pobjYardReference As Object, _
        ByVal pobjTrackingNumber As Object, pintItemClassificationID As Integer, pintContractMarkPhaseLotID As Integer, pintCostCodeID As Integer)

            Dim objDatabase As New Database("p_obj_production_assembly_mark_add", ConnectString)

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintTransactionID)
            objDatabase.Add("@markid", pintMarkID)
            objDatabase.Add("@Quantity", pdblQuantity)
            objDatabase.Add("@Sourcelocationid", pintSourceLocationID)
            objDatabase.Add("@ItemLocationID", pintTargetLocationID)
            objDatabase.Add("@CostCodeID", pintCostCodeID)

            ' The yard reference and tracking number are typed As Object so a caller can pass
            ' DBNull.Value, which leaves the parameter out of the call entirely; IsDBNull is False
            ' for Nothing, so a Nothing argument is still added.
            If Not IsDBNull(pobjYardReference) Then
                objDatabase.Add("@YardReference", pobjYardReference)
            End If
            If Not IsDBNull(pobjTrackingNumber) Then
                objDatabase.Add("@TrackingNumber", pobjTrackingNumber)
            End If

            objDatabase.Add("@ItemClassificationID", pintItemClassificationID)
            objDatabase.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
            ' Runs for its effect only; the DataSet that Execute returns is discarded.
            objDatabase.Execute(Database.ResultType.DataSet)
        End Sub

        Public Function GetAssemblyLines(pintTransactionID As Integer) As DataSet

            Dim objDatabase As New Database("p_obj_production_assembly_get_lines", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintTransactionID)
            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)
            Return objDataSet
        End Function

        Public Sub DeleteMarkToAssemble(pintTransactionLineID As Integer, ItemInventoryTrackingGuidID As Integer)

            Dim objDatabase As New Database("p_obj_production_assembly_mark_delete", ConnectString)

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintTransactionLineID)
            objDatabase.Add("@ItemInventoryTrackingGuidID", ItemInventoryTrackingGuidID)
            objDatabase.Execute(Database.ResultType.DataSet)

        End Sub

        Public Function GetCompletedContractListingInventory(pintContractListingID As Integer, Optional pDisplayInstances As Boolean = False) As DataSet
            Dim objDatabase As New Database("p_obj_production_assembly_completed_contract_inventory", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintContractListingID)
            objDatabase.Add("@DisplayInstances", pDisplayInstances)

            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)
            Return objDataSet
        End Function


#End Region

#Region " Properties "

        Public Overrides ReadOnly Property GetBusinessObjectName As String

            Get
                Return "ProductionAssembly"
            End Get

        End Property

#End Region

#Region "UDF"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the User Field Data for this business object
        ''' </summary>
        ''' <param name="pIntId"></param>
        ''' <returns></returns>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetUserFieldData(pIntId As Integer) As DataSet

            ' TableAlias1 is switched to InventoryTransfer only while the base method runs, so the
            ' user-field data is looked up under that alias before the constructor's value is put
            ' back.
            TableAlias1 = "InventoryTransfer"
            Dim objDataSet As DataSet = MyBase.GetUserFieldData(pIntId)
            ' The restored value repeats the constructor's TableAlias1 by hand, so changing one
            ' means changing all four user-field methods. With no Try/Finally, an exception from
            ' the base call leaves TableAlias1 as InventoryTransfer.
            TableAlias1 = "ItemInventoryProduction"
            Return objDataSet

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets the User Fields for this business object
        ''' </summary>
        ''' <returns></returns>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function GetUserFields() As DataSet

            ' Same alias swap as GetUserFieldData, applied to the user-field definitions.
            TableAlias1 = "InventoryTransfer"
            Dim objDataSet As DataSet = MyBase.GetUserFields()
            TableAlias1 = "ItemInventoryProduction"
            Return objDataSet

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates the User Field data for this business object
        ''' </summary>
        ''' <param name="tintEntityID"></param>
        ''' <param name="objDataSet"></param>
        ''' -----------------------------------------------------------------------------
        Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
            ' Same alias swap; the restore runs only if the base update returns normally.
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "ItemInventoryProduction"

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates the User Fields for this business object
        ''' </summary>
        ''' <param name="objDataSet"></param>
        ''' -----------------------------------------------------------------------------
        Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
            ' Same alias swap for saving the user-field definitions.
            TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "ItemInventoryProduction"

        End Sub

#End Region

    End Class

End Namespace
