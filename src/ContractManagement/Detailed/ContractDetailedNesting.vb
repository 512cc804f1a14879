' Runs the detailed-contract nesting procedures and shapes their results. AllocateandOrder sends a
' nest allocation as XML to the same allocate-and-order procedure the customer version uses, but
' without a mode. Both wizard methods call the same detailed-wizard procedure, each with its own
' parameter set, and rename the returned tables by position. The newer GetDetailedWizard first
' converts the facilities table and the inventory location list into XML. It passes CAM,
' workstation and offcut options and accepts two optional trailing result tables.
Imports VelveTra.Base

Namespace ContractManagement.Detailed

    Public Class ContractDetailedNesting
        Inherits VelveTra.Base.BaseBusinessObject
        ''' <summary>
        ''' Aliases and procedure names are cleared because every method here names its procedure
        ''' directly.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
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
        Public Function AllocateandOrder(ByVal pID As Integer, ByVal pNestResultAllocation As DataSet, ByVal pCreatePO As Boolean, ByVal pAutoReleasePO As Boolean, ByVal pAllocateStock As Boolean) As DataSet
            Dim objdb As New VelveTra.Support.Database("p_obj_contractnesting_allocate_and_order", ConnectString)
            objdb.Add("@UserName", UserName)
            objdb.Add("@id", pID)
            objdb.Add("@XML", pNestResultAllocation.GetXml())
            objdb.Add("@CreatePO", Math.Abs(CInt(pCreatePO)))
            objdb.Add("@AutoReleasePO", Math.Abs(CInt(pAutoReleasePO)))
            objdb.Add("@AllocateStock", Math.Abs(CInt(pAllocateStock)))
            Return objdb.Execute(VelveTra.Support.Database.ResultType.DataSet, False)
        End Function

        ''' <summary>
        ''' Sends a single contract ID, which differs from the list of contract IDs sent by
        ''' GetDetailedWizard to the same procedure.
        ''' </summary>
        Public Function GetDetailedWizard_Old(ByVal pDataset As DataSet, ByVal pContractID As Integer, ByVal pShowStock As Boolean, ByVal pGetSupplier As Boolean, ByVal pGetMills As Boolean, pGetCutToLenght As Boolean, pGetContactStock As Boolean, pMatchMarks As Boolean, pBatchID As Integer) As DataSet
            Dim objdb As New VelveTra.Support.Database("p_obj_contractnesting_getdetailedwizard", ConnectString)
            Dim RtnDataSet As DataSet
            objdb.Add("@UserName", UserName)
            objdb.Add("@XML", pDataset.GetXml())
            objdb.Add("@ContractID", pContractID)
            objdb.Add("@ShowStock", Math.Abs(CInt(pShowStock)))
            objdb.Add("@GetSupplier", Math.Abs(CInt(pGetSupplier)))
            objdb.Add("@GetMills", Math.Abs(CInt(pGetMills)))
            objdb.Add("@GetCutToLenght", Math.Abs(CInt(pGetCutToLenght)))
            objdb.Add("GetContactStock", Math.Abs(CInt(pGetContactStock)))
            objdb.Add("MatchMarks", Math.Abs(CInt(pMatchMarks)))
            ' A BatchID of 0 leaves the parameter out entirely rather than sending 0.
            If pBatchID <> 0 Then objdb.Add("@BatchID", pBatchID)
            RtnDataSet = objdb.Execute(VelveTra.Support.Database.ResultType.DataSet, False)

            ' At least eight result tables are required, since index 7 is renamed without a check.
            RtnDataSet.Tables(0).TableName = "MarkItems"
            RtnDataSet.Tables(1).TableName = "Items"
            RtnDataSet.Tables(2).TableName = "ItemSuppliers"
            RtnDataSet.Tables(3).TableName = "ItemLengths"
            RtnDataSet.Tables(4).TableName = "PrelimMarks"
            RtnDataSet.Tables(5).TableName = "PurchaseOrders"
            RtnDataSet.Tables(6).TableName = "Currency"
            RtnDataSet.Tables(7).TableName = "Price Unit"
            ' The ninth table is optional: a result with exactly eight tables keeps those eight
            ' names and has no Cutting Plans table.
            If RtnDataSet.Tables.Count > 8 Then
                RtnDataSet.Tables(8).TableName = "Cutting Plans"
            End If

            Return RtnDataSet
        End Function

        ''' <summary>
        ''' Returns the procedure's result sets with the first seven always renamed, plus
        ''' PrelimMapping and LengthsMapping when those tables are present.
        ''' </summary>
        Public Function GetDetailedWizard(ByVal SourceItems As DataSet, ByVal ContractIDs As String, ByVal BatchID As Integer, ByVal MaterialSource As Short, ByVal UseListedWeightArea As Boolean, ByVal PrelimAllocations As Short, ByVal UseFreeInventory As Boolean, ByVal UseFreePurchaseOrders As Boolean, ByVal UseSuppliers As Boolean, ByVal IncludeCAM As Boolean, ByVal Facilities As DataTable, ByVal POFacilityID As Short, ByVal InventoryLookup As String, ByVal MillMinLength As Double, ByVal MillMaxLength As Double, ByVal MillMinPLength As Double, ByVal MillMaxPLength As Double, ByVal MillMinPWidth As Double, ByVal MillMaxPWidth As Double, ByVal ProductionWorkstationID As Short, ByVal DisplayInstance As Boolean, ByVal CurrencyID As Integer, ByVal TheoreticalOffcuts As Boolean, ByVal ContractOffcuts As Boolean) As DataSet
            Dim objdb As VelveTra.Support.Database
            Dim RtnDS As New DataSet
            Dim arr() As String
            Dim str As String
            Dim dr As DataRow
            Dim FacilitiesDS As New DataSet
            ' The facilities table is copied because a DataTable can belong to only one DataSet,
            ' and the caller's table may already belong to one.
            Dim FacilitiesDT As DataTable = Facilities.Copy
            FacilitiesDS.Tables.Add(FacilitiesDT)
            FacilitiesDS.Tables(0).TableName = "Facilities"

            ' RtnDS holds only the inventory locations until its XML is sent. It is then replaced
            ' by the procedure's results.
            RtnDS.Tables.Add("InventoryLocations")
            RtnDS.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))

            ' Each comma-separated entry must parse as an integer. Empty entries are skipped, so an
            ' empty InventoryLookup gives no locations.
            arr = InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            For Each str In arr
                dr = RtnDS.Tables("InventoryLocations").NewRow
                dr("InventoryLocationID") = CInt(str)
                RtnDS.Tables("InventoryLocations").Rows.Add(dr)
            Next

            objdb = New VelveTra.Support.Database("p_obj_contractnesting_getdetailedwizard", ConnectString)
            objdb.Add("@UserName", UserName)
            objdb.Add("@ContractIDs", ContractIDs)
            objdb.Add("@BatchID", BatchID)
            ' When UseSuppliers is False, 4 is sent in place of MaterialSource.
            objdb.Add("@MaterialSource", IIf(UseSuppliers = False, 4, MaterialSource))
            objdb.Add("@UseListedWeightArea", UseListedWeightArea)
            ' PrelimAllocations is passed unchanged here, unlike the customer wizard, which maps 1
            ' to 2 and everything else to 0.
            objdb.Add("@PrelimAllocations", PrelimAllocations)
            objdb.Add("@UseFreeInventory", UseFreeInventory)
            objdb.Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
            objdb.Add("@XML", SourceItems.GetXml())
            objdb.Add("@IncludeCAM", IncludeCAM)
            objdb.Add("@Facilities", FacilitiesDS.GetXml)
            objdb.Add("@POFacilityID", POFacilityID)
            objdb.Add("@InventoryLocations", RtnDS.GetXml)
            objdb.Add("@MillMinLength", MillMinLength)
            objdb.Add("@MillMaxLength", MillMaxLength)
            objdb.Add("@MillMinPLength", MillMinPLength)
            objdb.Add("@MillMaxPLength", MillMaxPLength)
            objdb.Add("@MillMinPWidth", MillMinPWidth)
            objdb.Add("@MillMaxPWidth", MillMaxPWidth)
            objdb.Add("@ProductionWorkstationID", ProductionWorkstationID)
            ' The DisplayInstance flag is sent as 1 or 0.
            objdb.Add("@DisplayInstance", IIf(DisplayInstance, 1, 0))
            objdb.Add("@ContractCurrencyID", CurrencyID)
            objdb.Add("@TheoreticalOffcuts", TheoreticalOffcuts)
            objdb.Add("@ContractOffcutsOnly", ContractOffcuts)
            RtnDS = objdb.Execute(VelveTra.Support.Database.ResultType.DataSet, False)

            RtnDS.Tables(0).TableName = "RequiredItems"
            RtnDS.Tables(1).TableName = "ItemSource"
            RtnDS.Tables(2).TableName = "ItemLengths"
            RtnDS.Tables(3).TableName = "PurchaseOrders"
            RtnDS.Tables(4).TableName = "SourceItems"
            RtnDS.Tables(5).TableName = "ItemProperties"
            RtnDS.Tables(6).TableName = "AlternateItems"
            ' Each optional table is named only when it is present. With eight tables, the eighth
            ' becomes PrelimMapping and no LengthsMapping table exists.
            If RtnDS.Tables.Count >= 8 Then
                RtnDS.Tables(7).TableName = "PrelimMapping"
            End If
            If RtnDS.Tables.Count >= 9 Then
                RtnDS.Tables(8).TableName = "LengthsMapping"
            End If

            Return RtnDS
        End Function


    End Class

End Namespace
