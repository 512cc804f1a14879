' Preliminary nesting calls: each method turns its arguments into the parameters of one stored
' procedure and returns that procedure's DataSet. DataSets are sent as XML from GetXml, and flags
' go either as 0 or 1 or as Booleans. GetPrelimWizard first builds two small DataSets, one holding
' a copy of the facilities table and one holding inventory location ids parsed from a comma list,
' so they can also be sent as XML. Both wizard methods rename the returned tables by position,
' which ties this code to the procedures' table order.
Imports VelveTra.Base
Imports VelveTra.Support


Namespace ContractManagement.Preliminary
Public Class ContractNesting
    Inherits BaseBusinessObject

    ''' <summary>
    ''' All table aliases and procedure names are left empty here. The methods below each name their
    ''' own procedure instead.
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

    Public Function GetPrelimWizard_Old(ByVal pDataset As DataSet, ByVal pContractID As Integer, pShowStock As Boolean, pGetSupplier As Boolean, pGetMills As Boolean, pGetCutToLenght As Boolean) As DataSet
        Dim objDatabase As New Support.Database("p_obj_contractnesting_getprelimwizard_Old", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@XML", pDataset.GetXml)
        objDatabase.Add("@ContractID", pContractID)
        ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and leaves False as 0.
        ' For example, pShowStock = True sends 1.
        objDatabase.Add("@ShowStock", Math.Abs(CInt(pShowStock)))
        objDatabase.Add("@GetSupplier", Math.Abs(CInt(pGetSupplier)))
        objDatabase.Add("@GetMills", Math.Abs(CInt(pGetMills)))
        objDatabase.Add("@GetCutToLenght", Math.Abs(CInt(pGetCutToLenght)))
        GetPrelimWizard_Old = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' Tables are renamed by position, so the procedure must return at least seven tables in
        ' this order, or renaming a missing index throws.
        With GetPrelimWizard_Old
            .Tables(0).TableName = "MarkItems"
            .Tables(1).TableName = "Items"
            .Tables(2).TableName = "ItemSuppliers"
            .Tables(3).TableName = "ItemLengths"
            .Tables(4).TableName = "PurchaseOrders"
            .Tables(5).TableName = "Currency"
            .Tables(6).TableName = "Price Unit"
        End With
    End Function

    Public Function AllocateandOrder(ByVal pID As Integer, ByVal pNestResultAllocation As DataSet, ByVal pCreatePO As Boolean, ByVal pAutoReleasePO As Boolean, ByVal pAllocateStock As Boolean) As DataSet
        Dim objDatabase As New Support.Database("p_obj_contractnesting_allocate_and_order", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@id", pID)
        objDatabase.Add("@XML", pNestResultAllocation.GetXml)
        ' Uses the same conversion as GetPrelimWizard_Old, so True becomes 1 and False becomes 0.
        objDatabase.Add("@CreatePO", Math.Abs(CInt(pCreatePO)))
        objDatabase.Add("@AutoReleasePO", Math.Abs(CInt(pAutoReleasePO)))
        objDatabase.Add("@AllocateStock", Math.Abs(CInt(pAllocateStock)))
        AllocateandOrder = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
    End Function

    ''' <summary>
    ''' Builds the preliminary wizard data from source items, a contract id string, a batch, and
    ''' mill length and width limits. Most arguments pass straight through; the facilities table,
    ''' the inventory list and the MaterialSource and DisplayInstances values are reshaped first.
    ''' </summary>
    Public Function GetPrelimWizard(SourceItems As DataSet,
                                    ContractIDs As String,
                                    BatchID As Integer,
                                    MaterialSource As Short,
                                    PrelimAllocations As Short,
                                    UseFreeInventory As Boolean,
                                    UseFreePurchaseOrders As Boolean,
                                    UseSuppliers As Boolean,
                                    Facilities As DataTable,
                                    POFacilityID As Short,
                                    InventoryLookup As String,
                                    MillMinLength As Double,
                                    MillMaxLength As Double,
                                    MillMinPLength As Double,
                                    MillMaxPLength As Double,
                                    MillMinPWidth As Double,
                                    MillMaxPWidth As Double,
                                    DisplayInstances As Boolean,
                                    CurrencyID As Integer,
                                    TheoreticalOffcuts As Boolean,
                                    ContractOffcuts As Boolean) As DataSet

        'Inventory Locations
        Dim ds As New System.Data.DataSet
        Dim sLocationID As String
        Dim dr As System.Data.DataRow

        'Facilities
        Dim dsfacilities As New System.Data.DataSet
        Dim newfacilitiesdt As DataTable
        ' A copy is added because a DataTable can belong to only one DataSet. Adding the caller's
        ' own table would fail if it already belongs to one, and renaming it to Facilities would
        ' change the caller's table.
        newfacilitiesdt = Facilities.Copy
        dsfacilities.Tables.Add(newfacilitiesdt)
        dsfacilities.Tables(0).TableName = "Facilities"

        'Inventory Locations
        ds.Tables.Add("InventoryLocations")
        ds.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(System.Int32))

        ' InventoryLookup must be a comma-separated list of integers; for example, "3,7" gives two
        ' rows, 3 and 7. Empty entries are skipped, so an empty string gives no rows, and Nothing
        ' fails in Split. Duplicates are added as separate rows.
        Dim saInventoryLocations As String() = InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each sLocationID In saInventoryLocations
            dr = ds.Tables("InventoryLocations").NewRow
            dr("InventoryLocationID") = CInt(sLocationID)
            ds.Tables("InventoryLocations").Rows.Add(dr)
        Next

        Dim objDatabase As New Support.Database("p_obj_contractnesting_getprelimwizard", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@ContractIDs", ContractIDs)
        objDatabase.Add("@BatchID", BatchID)
        ' When UseSuppliers is False, MaterialSource is ignored and 4 is sent. For example,
        ' UseSuppliers = False with MaterialSource = 1 sends 4.
        objDatabase.Add("@MaterialSource", If(UseSuppliers, MaterialSource, 4))
        objDatabase.Add("@PrelimAllocations", PrelimAllocations)
        objDatabase.Add("@UseFreeInventory", UseFreeInventory)
        objDatabase.Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
        objDatabase.Add("@XML", SourceItems.GetXml)
        ' Both helper DataSets keep the default DataSetName, so their XML root is NewDataSet, with
        ' table elements named Facilities and InventoryLocations.
        objDatabase.Add("@Facilities", dsfacilities.GetXml)
        objDatabase.Add("@POFacilityID", POFacilityID)
        objDatabase.Add("@InventoryLocations", ds.GetXml)
        objDatabase.Add("@MillMinLength", MillMinLength)
        objDatabase.Add("@MillMaxLength", MillMaxLength)
        objDatabase.Add("@MillMinPLength", MillMinPLength)
        objDatabase.Add("@MillMaxPLength", MillMaxPLength)
        objDatabase.Add("@MillMinPWidth", MillMinPWidth)
        objDatabase.Add("@MillMaxPWidth", MillMaxPWidth)
        ' DisplayInstances is sent as 1 or 0, while the free-stock and offcut flags are sent as
        ' Booleans.
        objDatabase.Add("@DisplayInstance", If(DisplayInstances, 1, 0))
        objDatabase.Add("@ContractCurrencyID", CurrencyID)
        objDatabase.Add("@TheoreticalOffcuts", TheoreticalOffcuts)
        objDatabase.Add("@ContractOffcutsOnly", ContractOffcuts)

        ' Table names are assigned by position, so the procedure must return at least seven tables
        ' in this order; a shorter result makes renaming a missing index throw.
        Dim result As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        result.Tables(0).TableName = "RequiredItems"
        result.Tables(1).TableName = "ItemSource"
        result.Tables(2).TableName = "ItemLengths"
        result.Tables(3).TableName = "PurchaseOrders"
        result.Tables(4).TableName = "SourceItems"
        result.Tables(5).TableName = "ItemProperties"
        result.Tables(6).TableName = "AlternateItems"
        Return result

    End Function


End Class
End Namespace
