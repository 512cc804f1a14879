' Sends nesting data to stored procedures and returns their results as DataSets. Each public
' method builds its own Support.Database command for a named procedure, passes UserName from the
' base class plus XML taken from a DataSet, and names or passes on the result tables.
' ContractNestingRetrieve loads a saved nest and names its result sets by position.
' ContractNestingSave works on copies of the caller's DataSets: it renumbers stock IDs, trims
' columns, builds a single NestingOptions row from its parameters, adds the required-item tables
' and uploads DXF text through UploadDxfFiles before it calls one of two save procedures. The
' other methods price welded bars, fetch shape data and list offcut mark items.
Namespace ContractManagement
Public Class ContractNesting
    Inherits Base.BaseBusinessObject

    ''' <summary>
    ''' ContractNestingSave compares its Byte NestSourceType against these values: 2 and 3 change
    ''' which mark columns are dropped or renamed, and 1 selects the estimate save procedure.
    ''' </summary>
    Public Enum enuNestSourceType
        EstimateListing = 1
        PrelimListing = 2
        DetailListing = 3
    End Enum

#Region "Constants"
#End Region 'Constants

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Every base alias and procedure name is set empty, because each method here passes a literal
    ''' procedure name to Support.Database and reads none of these properties.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        '/ In this section you can provide the basic information relating to
        '/ the table used to store this business objects properties.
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
        StoredProcDeleteByID = ""
    End Sub
#End Region 'Constructors/Destructors

#Region "Methods"
    ''' <summary>
    ''' Sends the whole input DataSet as XML together with the licence mode and listing type (2 when
    ''' omitted), and returns the procedure's DataSet without renaming its tables; the input DataSet
    ''' is left unchanged.
    ''' </summary>
    Public Function UpdatePrices(ByVal pDataset As DataSet, ByVal pLicenceMode As Integer, Optional listingTypeID As Integer = 2) As DataSet
        Dim objDb As Support.Database

        objDb = New Support.Database("p_obj_contractnesting_UpdatePrices", ConnectString)

        objDb.Add("@UserName", UserName)
        objDb.Add("@XML", pDataset.GetXml)
        objDb.Add("@Mode", pLicenceMode)
        objDb.Add("@ListingTypeID", listingTypeID)

        UpdatePrices = CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

    End Function

    ''' <summary>
    ''' Names the result sets by their position and then adds an InventoryLocations table built from
    ''' XML stored in the Nesting row, so callers can read every table by name.
    ''' </summary>
    Public Function ContractNestingRetrieve(ByVal NestResultID As Integer) As DataSet
        Dim Ds As DataSet
        Dim popDs As DataSet
        Dim xmlDoc As New Xml.XmlDocument
        Dim objDb As Support.Database

        popDs = New DataSet

        objDb = New Support.Database("p_obj_contractnesting_getbyid", ConnectString)

        objDb.Add("@UserName", UserName)
        objDb.Add("@id", NestResultID)

        Ds = CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

        ' Naming by index depends on the procedure's result-set order; with fewer than 12 result
        ' sets these lookups throw.
        Ds.Tables(0).TableName = "RequiredItems"
        Ds.Tables(1).TableName = "ItemSource"
        Ds.Tables(2).TableName = "ItemLengths"
        Ds.Tables(3).TableName = "PurchaseOrders"
        Ds.Tables(4).TableName = "SourceItems"
        Ds.Tables(5).TableName = "WeldedBars"
        Ds.Tables(6).TableName = "Nesting"
        Ds.Tables(7).TableName = "NestingResultAllocation"
        Ds.Tables(8).TableName = "NestingResultItemListing"
        Ds.Tables(9).TableName = "ItemProperties"
        Ds.Tables(10).TableName = "AlternateItems"
        Ds.Tables(11).TableName = "Messages"
        ' The 13th and 14th result sets are optional, so a result with only 12 sets is still
        ' accepted and simply has no PrelimMapping or LengthsMapping table.
        If Ds.Tables.Count >= 13 Then
            Ds.Tables(12).TableName = "PrelimMapping"
        End If
        If Ds.Tables.Count >= 14 Then
            Ds.Tables(13).TableName = "LengthsMapping"
        End If
        ' The Nesting table needs at least one row, and its InventoryLocations value must be
        ' well-formed XML or LoadXml throws.
        xmlDoc.LoadXml(Ds.Tables("Nesting").Rows(0)("InventoryLocations").ToString)
        Dim sr As IO.StringReader

        ' ReadXml infers tables from the XML, so the document must contain elements that become a
        ' table named InventoryLocations; otherwise the lookup below returns Nothing and Copy
        ' fails.
        sr = New IO.StringReader(xmlDoc.InnerXml)
        popDs.ReadXml(sr)
        ' The table is copied because a DataTable can belong to only one DataSet at a time, and
        ' popDs still owns the original.
        Ds.Tables.Add(popDs.Tables("InventoryLocations").Copy)

        Return Ds

    End Function

    ''' <summary>
    ''' Although the DataSet parameters are ByRef, each one is only read or copied, so the caller's
    ''' data is not changed. Parameter values go into the single NestingOptions row, and the
    ''' returned DataSet has two or three tables named after the save.
    ''' </summary>
    Public Function ContractNestingSave(ByRef ResultItems As DataSet, ByRef NestSettings As DataSet, ByRef RequiredItems As DataSet, ByVal ContractBatchID As Integer, ByVal ProductionWorkStationID As Integer, ByVal MaterialSource As Byte, ByVal UseListedWeightArea As Boolean, ByVal PrelimAllocation As Byte, ByVal UseFreeInventory As Boolean,
    ByVal UseFreePurchaseOrders As Boolean, ByVal AutoReleasePO As Boolean, ByVal SavedNestName As String, ByVal SavedNestDescription As String, ByVal EDIListingTypeID As Byte, ByVal LicenceMode As Integer, ByVal NestSourceType As Byte, ByVal UseSuppliers As Boolean, ByVal UseMultipleSuppliers As Boolean, ByVal InventoryLookup As String, ByVal FacilityID As Integer, ByVal DeliveryAddressID As Integer, ByVal DeliveryDate As Nullable(Of DateTime),
        ByVal UseCAM As Boolean, ByVal UseDXF As Boolean, ByVal DXFLocation As String, ByVal DisplayAvailableLengthsFlat As Boolean, ByVal PreferCAM As Integer, ByVal UseTheoreticalOffcuts As Boolean, ByVal ContractOffcuts As Boolean) As DataSet

        Dim objDb As Support.Database
        Dim Ds As DataSet
        Dim popDs As DataSet
        Dim tmpDt As New DataTable
        Dim popRow As DataRow
        Dim groupRows() As DataRow
        Dim newStockID As Integer
        Dim invDs As New DataSet
        Dim invDr As DataRow

        ' InventoryLookup must be a comma-separated list of integers. Empty entries are skipped,
        ' so an empty string gives no rows; a blank entry makes CInt throw.
        invDs.Tables.Add("InventoryLocations")
        invDs.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))
        For Each invloc As String In InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            invDr = invDs.Tables("InventoryLocations").NewRow
            invDr("InventoryLocationID") = CInt(invloc)
            invDs.Tables("InventoryLocations").Rows.Add(invDr)
        Next

        ' DataSet.Copy copies schema and rows, so all the renumbering and column removal below
        ' happens on the copy and not on the caller's ResultItems.
        popDs = ResultItems.Copy

        'Update Stock Ids and Unit Prices
        If popDs.Tables("CoveredAvailableLength").Rows.Count > 0 Then
            ' New IDs start above the current maximum so they cannot collide with IDs still in the
            ' table. Example: StockIDs 3, 5 and 9 give 10, and rows are then given 10, 11 and 12
            ' in table order.
            newStockID = CInt(popDs.Tables("CoveredAvailableLength").Compute("Max(StockID)", "")) + 1
        End If
        For Each popRow In popDs.Tables("CoveredAvailableLength").Rows
            ' The filter is built by joining strings, so LinkID must be numeric. Accept is copied
            ' only when exactly one grouped row matches; with no match or several it keeps its own
            ' value.
            groupRows = popDs.Tables("GroupedCoveredAvailableLength").Select("LinkID=" & popRow("LinkID").ToString)
            If groupRows.Count = 1 Then
                popRow("Accept") = CBool(groupRows(0)("Accept"))
            End If
            ' Matching CoveredMarkItem rows are found by the row's old StockID, so they must be
            ' moved to the new ID before the covered row itself is changed below; in the other
            ' order the filter would no longer find them.
            For Each updateRows As DataRow In popDs.Tables("CoveredMarkItem").Select("ItemID=" & popRow("ItemID").ToString & " And StockID=" & popRow("StockID").ToString & " And AvailableLengthsID=" & popRow("AvailableLengthsID").ToString)
                updateRows("StockID") = newStockID
            Next updateRows
            popRow("StockID") = newStockID
            newStockID += 1
            ' UnitPrice is always replaced by SupplierUnitPrice, so any unit price already in
            ' ResultItems is not saved.
            popRow("UnitPrice") = popRow("SupplierUnitPrice")
        Next

        ' Remove throws when the name is missing, so ResultItems must carry a relation named
        ' ItemSource and all three grouped tables.
        popDs.Relations.Remove("ItemSource")
        popDs.Tables.Remove("GroupedCoveredAvailableLength")
        popDs.Tables.Remove("GroupedCoveredMarkItem")
        popDs.Tables.Remove("GroupedUnCoveredMarkItem")

        ' Columns.Remove throws on a missing column, so the incoming table must have every column
        ' named here; the removed columns are left out of the XML sent to the save procedure.
        popDs.Tables("CoveredAvailableLength").Columns.Remove("Item")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("Cost")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("Weight")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("Area")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("PurchaseOrder")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("Source")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("SourceType")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("WasteDivider")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("YardReference")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("TrackingNumber")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("CastReference")
        popDs.Tables("CoveredAvailableLength").Columns.Remove("CEMark")

        popDs.Tables("CoveredMarkItem").Columns.Remove("ItemGroupID")
        popDs.Tables("CoveredMarkItem").Columns.Remove("Contract")
        popDs.Tables("CoveredMarkItem").Columns.Remove("Drawing")
        popDs.Tables("CoveredMarkItem").Columns.Remove("ParentMark")
        ' For prelim (2) and detail (3) listings, Mark and MarkItem are dropped as well; for an
        ' estimate listing or any other value they stay in the XML.
        Select Case NestSourceType
            Case 2, 3
                popDs.Tables("CoveredMarkItem").Columns.Remove("Mark")
                popDs.Tables("CoveredMarkItem").Columns.Remove("MarkItem")
        End Select
        popDs.Tables("CoveredMarkItem").Columns.Remove("Quantity")
        popDs.Tables("CoveredMarkItem").Columns.Remove("Phase")
        popDs.Tables("CoveredMarkItem").Columns.Remove("Lot")
        popDs.Tables("CoveredMarkItem").Columns.Remove("ItemTypeID")

        popDs.Tables("UnCoveredMarkItem").Columns.Remove("Contract")
        popDs.Tables("UnCoveredMarkItem").Columns.Remove("Drawing")
        popDs.Tables("UnCoveredMarkItem").Columns.Remove("ParentMark")
        Select Case NestSourceType
            Case 2, 3
                popDs.Tables("UnCoveredMarkItem").Columns.Remove("Mark")
                popDs.Tables("UnCoveredMarkItem").Columns.Remove("MarkItem")
        End Select

        popDs.Tables("UnCoveredMarkItem").Columns.Remove("Phase")
        popDs.Tables("UnCoveredMarkItem").Columns.Remove("Lot")
        popDs.Tables("UnCoveredMarkItem").Columns.Remove("Item")
        popDs.Tables("UnCoveredMarkItem").Columns.Remove("ItemTypeID")

        ' The key column is renamed by source type: 2 turns ItemListingID into SequenceID, 3 into
        ' ContractMarkPhaseLotItemID, and any other value keeps ItemListingID.
        Select Case NestSourceType
            Case 2
                popDs.Tables("CoveredMarkItem").Columns("ItemListingID").ColumnName = "SequenceID"
                popDs.Tables("UnCoveredMarkItem").Columns("ItemListingID").ColumnName = "SequenceID"
            Case 3
                popDs.Tables("CoveredMarkItem").Columns("ItemListingID").ColumnName = "ContractMarkPhaseLotItemID"
                popDs.Tables("UnCoveredMarkItem").Columns("ItemListingID").ColumnName = "ContractMarkPhaseLotItemID"
        End Select

        ' Only the first table of NestSettings is used. Name and MillsValueChanged must exist in
        ' it, while the audit-style columns below are removed only if present.
        tmpDt = NestSettings.Tables(0).Copy
        tmpDt.TableName = "NestingOptions"
        popDs.Tables.Add(tmpDt)

        popDs.Tables("NestingOptions").Columns.Remove("Name")
        popDs.Tables("NestingOptions").Columns.Remove("MillsValueChanged")

        If popDs.Tables("NestingOptions").Columns("NestingID") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("NestingID")
        End If
        If popDs.Tables("NestingOptions").Columns("CreatedBy") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("CreatedBy")
        End If
        If popDs.Tables("NestingOptions").Columns("CreatedOn") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("CreatedOn")
        End If
        If popDs.Tables("NestingOptions").Columns("UpdatedBy") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("UpdatedBy")
        End If
        If popDs.Tables("NestingOptions").Columns("UpdatedOn") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("UpdatedOn")
        End If
        If popDs.Tables("NestingOptions").Columns("Version") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("Version")
        End If
        If popDs.Tables("NestingOptions").Columns("System") IsNot Nothing Then
            popDs.Tables("NestingOptions").Columns.Remove("System")
        End If
        ' Columns.Add with only a name creates a String column, so these parameter values are
        ' stored as text; only DeliveryDate, UseListedWeightArea, PreferCAM, UseTheoreticalOffcuts
        ' and ContractOffcutsOnly get explicit types.
        If popDs.Tables("NestingOptions").Columns("ContractBatchID") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("ContractBatchID")
        End If
        If popDs.Tables("NestingOptions").Columns("ProductionWorkStationID") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("ProductionWorkStationID")
        End If
        If popDs.Tables("NestingOptions").Columns("MaterialSource") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("MaterialSource")
        End If
        If popDs.Tables("NestingOptions").Columns("PrelimAllocation") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("PrelimAllocation")
        End If
        If popDs.Tables("NestingOptions").Columns("UseFreeInventory") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseFreeInventory")
        End If
        If popDs.Tables("NestingOptions").Columns("DisplayAvailableLengthsFlat") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("DisplayAvailableLengthsFlat")
        End If
        If popDs.Tables("NestingOptions").Columns("UseFreePurchaseOrders") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseFreePurchaseOrders")
        End If
        ' CreatePO, AllocateStock and RollingReferences are ensured to exist but are not filled
        ' from parameters here, so they keep whatever NestSettings supplied, or DBNull for a new
        ' column. RollingReferences is set below only in the rolling-reference case.
        If popDs.Tables("NestingOptions").Columns("CreatePO") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("CreatePO")
        End If
        If popDs.Tables("NestingOptions").Columns("AutoReleasePO") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("AutoReleasePO")
        End If
        If popDs.Tables("NestingOptions").Columns("AllocateStock") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("AllocateStock")
        End If
        If popDs.Tables("NestingOptions").Columns("EDIListingTypeID") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("EDIListingTypeID")
        End If
        If popDs.Tables("NestingOptions").Columns("UseSuppliers") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseSuppliers")
        End If
        If popDs.Tables("NestingOptions").Columns("UseMultipleSuppliers") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseMultipleSuppliers")
        End If
        If popDs.Tables("NestingOptions").Columns("RollingReferences") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("RollingReferences")
        End If
        If popDs.Tables("NestingOptions").Columns("UseCAM") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseCAM")
        End If
        If popDs.Tables("NestingOptions").Columns("UseDXF") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseDXF")
        End If
        If popDs.Tables("NestingOptions").Columns("DXFLocation") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("DXFLocation")
        End If
        If popDs.Tables("NestingOptions").Columns("POFacilityID") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("POFacilityID")
        End If
        If popDs.Tables("NestingOptions").Columns("DeliveryAddressID") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("DeliveryAddressID")
        End If
        If popDs.Tables("NestingOptions").Columns("DeliveryDate") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("DeliveryDate", GetType(DateTime))
        End If
        If popDs.Tables("NestingOptions").Columns("UseListedWeightArea") Is Nothing Then
            popDs.Tables("NestingOptions").Columns.Add("UseListedWeightArea", GetType(Boolean))
        End If
        If Not popDs.Tables("NestingOptions").Columns.Contains("PreferCAM") Then
            popDs.Tables("NestingOptions").Columns.Add("PreferCAM", GetType(Integer))
        End If
        ' U10-2362 added new column for set "use theoretical offcuts" value
        If Not popDs.Tables("NestingOptions").Columns.Contains("UseTheoreticalOffcuts") Then
            popDs.Tables("NestingOptions").Columns.Add("UseTheoreticalOffcuts", GetType(Boolean))
        End If
        ' U10-3073 added column "ContractOffcuts" to API for using contract offcuts only
        If Not popDs.Tables("NestingOptions").Columns.Contains("ContractOffcutsOnly") Then
            popDs.Tables("NestingOptions").Columns.Add("ContractOffcutsOnly", GetType(Boolean))
        End If
        ' NestSettings' first table must have at least one row, and only that row is filled.
        ' FacilityID is stored as POFacilityID and ContractOffcuts as ContractOffcutsOnly.
        popDs.Tables("NestingOptions").Rows(0)("ContractBatchID") = ContractBatchID
        popDs.Tables("NestingOptions").Rows(0)("ProductionWorkStationID") = ProductionWorkStationID
        popDs.Tables("NestingOptions").Rows(0)("MaterialSource") = MaterialSource
        popDs.Tables("NestingOptions").Rows(0)("UseListedWeightArea") = UseListedWeightArea
        popDs.Tables("NestingOptions").Rows(0)("PrelimAllocation") = PrelimAllocation
        popDs.Tables("NestingOptions").Rows(0)("UseFreeInventory") = UseFreeInventory
        popDs.Tables("NestingOptions").Rows(0)("DisplayAvailableLengthsFlat") = DisplayAvailableLengthsFlat
        popDs.Tables("NestingOptions").Rows(0)("UseFreePurchaseOrders") = UseFreePurchaseOrders
        popDs.Tables("NestingOptions").Rows(0)("AutoReleasePO") = AutoReleasePO
        popDs.Tables("NestingOptions").Rows(0)("EDIListingTypeID") = EDIListingTypeID
        popDs.Tables("NestingOptions").Rows(0)("UseSuppliers") = UseSuppliers
        popDs.Tables("NestingOptions").Rows(0)("UseMultipleSuppliers") = UseMultipleSuppliers
        popDs.Tables("NestingOptions").Rows(0)("UseCAM") = UseCAM
        popDs.Tables("NestingOptions").Rows(0)("UseDXF") = UseDXF
        popDs.Tables("NestingOptions").Rows(0)("PreferCAM") = PreferCAM
        popDs.Tables("NestingOptions").Rows(0)("DXFLocation") = DXFLocation
        popDs.Tables("NestingOptions").Rows(0)("POFacilityID") = FacilityID
        popDs.Tables("NestingOptions").Rows(0)("UseTheoreticalOffcuts") = UseTheoreticalOffcuts
        popDs.Tables("NestingOptions").Rows(0)("ContractOffcutsOnly") = ContractOffcuts
        ' A DeliveryAddressID of zero or less, or a DeliveryDate with no value, leaves the column
        ' as NestSettings supplied it, or DBNull for a new column.
        If DeliveryAddressID > 0 Then
            popDs.Tables("NestingOptions").Rows(0)("DeliveryAddressID") = DeliveryAddressID
        End If
        If DeliveryDate.HasValue Then
            popDs.Tables("NestingOptions").Rows(0)("DeliveryDate") = DeliveryDate.Value
        End If
        ' These two are added unconditionally, so NestSettings must not already hold columns with
        ' these names, or Columns.Add throws a duplicate-name error.
        popDs.Tables("NestingOptions").Columns.Add("SavedNestName")
        popDs.Tables("NestingOptions").Columns.Add("SavedNestDescription")
        popDs.Tables("NestingOptions").Rows(0)("SavedNestName") = SavedNestName
        popDs.Tables("NestingOptions").Rows(0)("SavedNestDescription") = SavedNestDescription

        ' When MaterialSource is 2 and the source is not an estimate listing, ResultItems must
        ' include a RollingReferences table. Its rows are put into their own DataSet and stored as
        ' one XML string in the options row.
        If MaterialSource = 2 AndAlso NestSourceType <> enuNestSourceType.EstimateListing Then
            ' U10-3029 When nesting Against Rolling References options allow user to save "added" items. Send those to be saved in options.
            Dim rollingDs As New DataSet

            rollingDs.Tables.Add(popDs.Tables("RollingReferences").Copy)
            popDs.Tables("NestingOptions").Rows(0)("RollingReferences") = rollingDs.GetXml
        End If

        ' Required items, item sources and item lengths are copied from RequiredItems, because a
        ' table cannot be added to a second DataSet while it still belongs to the first.
        tmpDt = RequiredItems.Tables("RequiredItems").Copy
        tmpDt.TableName = "RequiredItems"
        popDs.Tables.Add(tmpDt)

        tmpDt = RequiredItems.Tables("ItemSource").Copy
        tmpDt.TableName = "ItemSource"
        popDs.Tables.Add(tmpDt)

        tmpDt = RequiredItems.Tables("ItemLengths").Copy
        tmpDt.TableName = "ItemLengths"
        popDs.Tables.Add(tmpDt)

        ' This runs before popDs is turned into XML, so each DXF text that uploads with a positive
        ' ID is sent as that ID and not as the full file text.
        UploadDxfFiles(popDs.Tables("CoveredAvailableLength"))

        ' An estimate listing goes to the estimate save procedure; every other value, including
        ' values outside the enum, goes to the contract save. Inventory locations are sent as a
        ' separate XML parameter rather than inside popDs.
        Select Case NestSourceType
            Case enuNestSourceType.EstimateListing
                objDb = New Support.Database("p_obj_estimate_nesting_save", ConnectString)
            Case Else
                objDb = New Support.Database("p_obj_contractnesting_Save", ConnectString)
        End Select
        objDb.Add("@UserName", UserName)
        objDb.Add("@XML", popDs.GetXml)
        objDb.Add("@Mode", LicenceMode)
        objDb.Add("@InventoryLocations", invDs.GetXml)

        Ds = CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

        ' Two result sets are named PurchaseOrders and NestingResult; any other count is taken as
        ' three, with SalesOrder in the middle, so fewer than two sets throws.
        Ds.Tables(0).TableName = "PurchaseOrders"
        If Ds.Tables.Count = 2 Then
            Ds.Tables(1).TableName = "NestingResult"
        Else
            Ds.Tables(1).TableName = "SalesOrder"
            Ds.Tables(2).TableName = "NestingResult"
        End If
        Return Ds

    End Function

    ''' <summary>
    ''' Copies seven pricing columns from each welded bar row into a new SourceItems table.
    ''' WeldedBars must have all of these columns, and each value must convert to the typed column
    ''' or be DBNull. The procedure's DataSet is returned without renaming; an empty table sends XML
    ''' with no rows.
    ''' </summary>
    Public Function GetWeldedBarPriceUnit(ByVal WeldedBars As DataTable, ByVal pLicenceMode As Integer) As DataSet
        Dim objDb As Support.Database
        Dim Ds As DataSet = New DataSet
        Dim dr As DataRow

        Ds.Tables.Add("SourceItems")
        Ds.Tables("SourceItems").Columns.Add("PriceUnitID", GetType(Int16))
        Ds.Tables("SourceItems").Columns.Add("Length", GetType(Double))
        Ds.Tables("SourceItems").Columns.Add("Weight", GetType(Double))
        Ds.Tables("SourceItems").Columns.Add("Area", GetType(Double))
        Ds.Tables("SourceItems").Columns.Add("Cost", GetType(Double))
        Ds.Tables("SourceItems").Columns.Add("ContractCurrencyID", GetType(Integer))
        Ds.Tables("SourceItems").Columns.Add("SupplierCurrencyID", GetType(Integer))

        For Each itemRow As DataRow In WeldedBars.Rows
            dr = Ds.Tables("SourceItems").NewRow

            dr("PriceUnitID") = itemRow("PriceUnitID")
            dr("Length") = itemRow("Length")
            dr("Weight") = itemRow("Weight")
            dr("Area") = itemRow("Area")
            dr("Cost") = itemRow("Cost")
            dr("ContractCurrencyID") = itemRow("ContractCurrencyID")
            dr("SupplierCurrencyID") = itemRow("SupplierCurrencyID")

            Ds.Tables("SourceItems").Rows.Add(dr)
        Next

        objDb = New Support.Database("p_obj_contractnesting_get_weldedbar_priceunit", ConnectString)

        objDb.Add("@UserName", UserName)
        objDb.Add("@XML", Ds.GetXml)
        objDb.Add("@Mode", pLicenceMode)

        GetWeldedBarPriceUnit = CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

    End Function

    Public Function GetNestedShapeData(ByVal NestedShapeIDs As DataSet) As DataSet
        Dim objDb As Support.Database

        ' This renames the caller's DataSet and its first table in place. GetXml uses DataSetName
        ' as the root element and table names as row elements, so the XML is shaped as NewDataSet
        ' and NestingResultItemDesign whatever names came in.
        NestedShapeIDs.DataSetName = "NewDataSet"
        NestedShapeIDs.Tables(0).TableName = "NestingResultItemDesign"

        objDb = New Support.Database("p_obj_nesting_getshapedata", ConnectString)

        objDb.Add("@username", UserName)
        objDb.Add("@XML", NestedShapeIDs.GetXml)

        GetNestedShapeData = CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)
    End Function

    ''' <summary>
    ''' Uploads each DXF text in the table and, when the upload returns a positive ID, clears the
    ''' text and keeps the ID. Any exception is swallowed per row, so a failed upload keeps its DXF
    ''' text with a DBNull ID, and the save goes on. The table is changed in place. The two ID
    ''' columns are added without checking for them first, so this suits one call on a fresh copy,
    ''' as ContractNestingSave makes.
    ''' </summary>
    Private Sub UploadDxfFiles(ByRef coveredAvailableLength As DataTable)
        ' When no row has DXF text, the method returns before adding the ID columns, so the saved
        ' XML then has no upload ID elements at all.
        If coveredAvailableLength.Select("CuttingPlanDXF Is Not Null Or OffcutDXF Is Not Null").Length = 0 Then Return

        Dim uploadCuttingPlanDXF_Id As New DataColumn("uploadCuttingPlanDXF_Id", GetType(Integer))
        Dim uploadOffcutDXF_Id As New DataColumn("uploadOffcutDXF_Id", GetType(Integer))

        coveredAvailableLength.Columns.AddRange(New DataColumn() {uploadCuttingPlanDXF_Id, uploadOffcutDXF_Id})

        For Each row As DataRow In coveredAvailableLength.Select("CuttingPlanDXF Is Not Null")

            Try
                row("uploadCuttingPlanDXF_Id") = UploadDxfFile(CStr(row("CuttingPlanDXF")))

                ' A returned ID of zero or less leaves the DXF text in place, so it is sent with
                ' the save as before.
                If row("uploadCuttingPlanDXF_Id") > 0 Then
                    row("CuttingPlanDXF") = DBNull.Value
                End If
            Catch ex As Exception

            End Try
        Next

        For Each row As DataRow In coveredAvailableLength.Select("OffcutDXF Is Not Null")

            Try
                row("uploadOffcutDXF_Id") = UploadDxfFile(CStr(row("OffcutDXF")))

                If row("uploadOffcutDXF_Id") > 0 Then
                    row("OffcutDXF") = DBNull.Value
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends one DXF text to the upload procedure and converts its scalar result to an Integer;
    ''' UploadDxfFiles catches any failure here, including a failed conversion.
    ''' </summary>
    Private Function UploadDxfFile(ByVal fileConents As String) As Integer
        Dim objDb As Support.Database

        objDb = New Support.Database("p_obj_contractnesting_upload_dxf", ConnectString)

        objDb.Add("@UserName", UserName)
        objDb.Add("@DxfFile", fileConents)

        Return CInt(objDb.Execute(Support.Database.ResultType.Scalar))
    End Function

    ''' <summary>
    ''' Uses the same procedure as GetOffcutBarMarkItems but identifies the nest by its saved result
    ''' ID and passes no DisplayInstances flag.
    ''' </summary>
    Public Function GetSavedNestOffcutBarMarkItems(ByVal NestResultID As Integer, ByVal ListingTypeID As Integer, ByVal IncludeCAM As Boolean) As DataSet
        Dim objDb As Support.Database

        objDb = New Support.Database("p_obj_contractnesting_get_offcut_markitems", ConnectString)

        objDb.Add("@username", UserName)
        objDb.Add("@NewNestingResultID", NestResultID)
        objDb.Add("@ListingTypeID", ListingTypeID)
        objDb.Add("@IncludeCAM", IncludeCAM)
        Return CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

    End Function

    ''' <summary>
    ''' NestingResultAllocationIDs is passed as one string; this method does not check or split it.
    ''' </summary>
    Public Function GetOffcutBarMarkItems(ByVal NestingResultAllocationIDs As String, ByVal ListingTypeID As Integer, ByVal IncludeCAM As Boolean, ByVal DisplayInstances As Boolean) As DataSet
        Dim objDb As Support.Database

        objDb = New Support.Database("p_obj_contractnesting_get_offcut_markitems", ConnectString)

        objDb.Add("@username", UserName)
        objDb.Add("@NestingResultAllocationIDs", NestingResultAllocationIDs)
        objDb.Add("@ListingTypeID", ListingTypeID)
        objDb.Add("@IncludeCAM", IncludeCAM)
        objDb.Add("@DisplayInstances", DisplayInstances)
        Return CType(objDb.Execute(Support.Database.ResultType.DataSet), DataSet)

    End Function
#End Region 'Methods

End Class

End Namespace
