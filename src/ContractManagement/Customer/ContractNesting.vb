' Builds the parameter lists for two stored procedures that drive customer contract nesting and
' returns their results as DataSets. AllocateandOrder sends a nest-result allocation as XML,
' together with flags for purchase orders and stock allocation. GetCustomerWizard turns the
' caller's facilities table and inventory location list into XML documents and sends them with the
' source items and mill limits. It then gives fixed names to the tables that come back. The two
' methods share no state beyond the user name and connect string held by the base object.
Imports VelveTra.Base

Namespace ContractManagement.Customer


    Public Class ContractNesting
        Inherits VelveTra.Base.BaseBusinessObject

        ''' <summary>
        ''' Every table alias and stored-procedure name is set empty, because this object only calls
        ''' its two named procedures directly.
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
        ''' <summary>
        ''' Sends the whole allocation DataSet as one XML parameter and returns the procedure's
        ''' result sets unchanged. pMode is passed through as given.
        ''' </summary>
        Public Function AllocateandOrder(ByVal pID As Integer, ByVal pNestResultAllocation As DataSet, ByVal pCreatePO As Boolean, ByVal pAutoReleasePO As Boolean, ByVal pAllocateStock As Boolean, ByVal pMode As Integer) As DataSet
            Dim objdb As New VelveTra.Support.Database("p_obj_contractnesting_allocate_and_order", ConnectString)
            objdb.Add("@UserName", UserName)
            objdb.Add("@id", pID)
            objdb.Add("@XML", pNestResultAllocation.GetXml())
            ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and False into 0.
            ' The same applies to the next two flags.
            objdb.Add("@CreatePO", Math.Abs(CInt(pCreatePO)))
            objdb.Add("@AutoReleasePO", Math.Abs(CInt(pAutoReleasePO)))
            objdb.Add("@AllocateStock", Math.Abs(CInt(pAllocateStock)))
            objdb.Add("@Mode", pMode)
            Return objdb.Execute(VelveTra.Support.Database.ResultType.DataSet, False)
        End Function
        ''' <summary>
        ''' Returns a DataSet whose first seven tables are renamed by position, so the procedure
        ''' must return at least seven result sets.
        ''' </summary>
        Public Function GetCustomerWizard(ByVal SourceItems As DataSet, ByVal ContractIDs As String, ByVal BatchID As Integer, ByVal MaterialSource As Short, ByVal PrelimAllocations As Short, ByVal UseFreeInventory As Boolean, ByVal UseFreePurchaseOrders As Boolean, ByVal UseSuppliers As Boolean, ByVal Facilities As DataTable, ByVal POFacilityID As Short, ByVal InventoryLookup As String, ByVal MillMinLength As Double, ByVal MillMaxLength As Double, ByVal MillMinPLength As Double, ByVal MillMaxPLength As Double, ByVal MillMinPWidth As Double, ByVal MillMaxPWidth As Double, ByVal DisplayInstances As Boolean, ByVal CurrencyID As Integer) As DataSet
            Dim objdb As VelveTra.Support.Database
            Dim RtnDS As New DataSet
            Dim arr() As String
            Dim str As String
            Dim dr As DataRow
            Dim FacilitiesDS As New DataSet
            ' A DataTable can belong to only one DataSet. The copy is used so the caller's table
            ' can go into FacilitiesDS without being detached from its own DataSet.
            Dim FacilitiesDT As DataTable = Facilities.Copy
            FacilitiesDS.Tables.Add(FacilitiesDT)
            FacilitiesDS.Tables(0).TableName = "Facilities"

            ' RtnDS first holds only the InventoryLocations table so that its XML can be sent as a
            ' parameter. It is then replaced by the procedure's results.
            RtnDS.Tables.Add("InventoryLocations")
            RtnDS.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))

            ' InventoryLookup must be a comma-separated list of integers, such as "3,7" giving two
            ' rows. Empty entries are skipped, so an empty string gives no rows; a non-numeric entry
            ' makes CInt throw.
            arr = InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            For Each str In arr
                dr = RtnDS.Tables("InventoryLocations").NewRow
                dr("InventoryLocationID") = CInt(str)
                RtnDS.Tables("InventoryLocations").Rows.Add(dr)
            Next

            objdb = New VelveTra.Support.Database("p_obj_contractnesting_getcustomerwizard", ConnectString)
            objdb.Add("@UserName", UserName)
            objdb.Add("@ContractIDs", ContractIDs)
            objdb.Add("@BatchID", BatchID)
            ' When UseSuppliers is False, 4 is sent whatever MaterialSource holds. For example,
            ' MaterialSource 2 with UseSuppliers False sends 4.
            objdb.Add("@MaterialSource", IIf(UseSuppliers = False, 4, MaterialSource))
            ' Only a PrelimAllocations value of 1 is sent as 2. Every other value, including 2, is
            ' sent as 0.
            objdb.Add("@PrelimAllocations", IIf(PrelimAllocations = 1, 2, 0))
            objdb.Add("@UseFreeInventory", UseFreeInventory)
            objdb.Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
            objdb.Add("@XML", SourceItems.GetXml())
            objdb.Add("@Facilities", FacilitiesDS.GetXml)
            objdb.Add("@POFacilityID", POFacilityID)
            objdb.Add("@InventoryLocations", RtnDS.GetXml)
            objdb.Add("@MillMinLength", MillMinLength)
            objdb.Add("@MillMaxLength", MillMaxLength)
            objdb.Add("@MillMinPLength", MillMinPLength)
            objdb.Add("@MillMaxPLength", MillMaxPLength)
            objdb.Add("@MillMinPWidth", MillMinPWidth)
            objdb.Add("@MillMaxPWidth", MillMaxPWidth)
            objdb.Add("@DisplayInstance", IIf(DisplayInstances, 1, 0))
            objdb.Add("@ContractCurrencyID", CurrencyID)
            RtnDS = objdb.Execute(VelveTra.Support.Database.ResultType.DataSet, False)

            ' These indexes are fixed. If fewer than seven tables come back, the rename fails with
            ' an exception before anything is returned.
            RtnDS.Tables(0).TableName = "RequiredItems"
            RtnDS.Tables(1).TableName = "ItemSource"
            RtnDS.Tables(2).TableName = "ItemLengths"
            RtnDS.Tables(3).TableName = "PurchaseOrders"
            RtnDS.Tables(4).TableName = "SourceItems"
            RtnDS.Tables(5).TableName = "ItemProperties"
            RtnDS.Tables(6).TableName = "AlternateItems"


            Return RtnDS
        End Function



    End Class

End Namespace
