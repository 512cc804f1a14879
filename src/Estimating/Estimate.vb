' Provides data access for estimates. The constructor names the result tables and the default
' stored procedures on the inherited base object. Every other method builds one Support.Database
' command, adds the user name and its own parameters, and executes it for either a scalar or a
' DataSet. DataSets passed in are sent to the server as XML through GetXml. Several returned
' DataSets have their tables renamed by position so callers can address them by name. The CAD
' listing methods each pass the caller's session GUID along with the estimate ID or the XML.
Namespace Estimating

Public Class Estimate
    Inherits Base.BaseBusinessObject

    ''' <summary>
    ''' Empty strings fill the base constructor's last two arguments. TableAlias1 to TableAlias9
    ''' name the estimate tables and their _Meta companions, TableAlias10 is left empty, and the
    ''' search results take the "Estimate" name.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "Estimate"
        TableAlias2 = "Estimate_Meta"
        TableAlias3 = "EstimateEnquiry"
        TableAlias4 = "EstimateEnquiry_Meta"
        TableAlias5 = "EstimateSubSection"
        TableAlias6 = "EstimateSubSection_Meta"
        TableAlias7 = "EstimateExtra"
        TableAlias8 = "EstimateExtra_Meta"
        TableAlias9 = "ItemListingHiddenFields"
        TableAlias10 = ""

        TableAliasSearch = "Estimate"

        StoredProcInsert = "p_obj_Estimate_insert"
        StoredProcUpdate = "p_obj_Estimate_update"
        StoredProcDelete = "p_obj_Estimate_delete"
        StoredProcSearch = "p_obj_Estimate_search"
        StoredProcGetByID = "p_obj_Estimate_getbyid"
        StoredProcDeleteByID = "p_obj_Estimate_deletebyid"

    End Sub
    ''' <summary>
    ''' Always passes False and an empty run-as user to the base call, whatever values the caller
    ''' supplies for those optional arguments.
    ''' </summary>
    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Return MyBase.GetByID(tintEntityID, False, "")
    End Function
    ''' <summary>
    ''' Returns the scalar result of p_obj_estimate_insert_alt as the Integer result. FacilityID is
    ''' 1 when the caller omits it.
    ''' </summary>
    Public Function Insert(ByVal tstrEstimateName As String, ByVal tintUsageEnabled As Int16, ByVal tintFittingsMode As Int16, ByVal tintTemplateEstimateID As Int32, _
                           ByVal pEstimateDescription As String, Optional ByVal FacilityID As Integer = 1) As Integer
        'Overloaded to accommodate AlternateMode
        'Insert procedure is changing in V2 - too much to overload.
        'Therefore another insert function is used with different parameters.
        Dim oData As New Support.Database("p_obj_estimate_insert_alt", ConnectString, True, False, True)

        With oData
            .Add("@UserName", UserName)
            .Add("@Name", tstrEstimateName)
            .Add("@UsageEnabled", tintUsageEnabled)
            .Add("@FittingsMode", tintFittingsMode)
            .Add("@TemplateEstimateID", tintTemplateEstimateID)
            .Add("@Description", pEstimateDescription)
            .Add("@FacilityID", FacilityID)

            Return .Execute(Support.Database.ResultType.Scalar, False, True)

        End With

    End Function
    ''' <summary>
    ''' The whole DataSet goes to the server as one XML string, together with the estimate and CAD
    ''' interface IDs. The first result table is renamed EstimateCADListing, so the procedure must
    ''' return at least one table or Tables(0) throws.
    ''' </summary>
    Public Function CADListingParse(ByVal tobjDataSet As DataSet, ByVal tnEstimateID As Integer, ByVal tnCadInterfaceID As Integer, ByVal SessionGUID As String) As DataSet

        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_parse", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@XML", tobjDataSet.GetXml())
            .Add("@EstimateID", tnEstimateID)
            .Add("@cadinterfaceid", tnCadInterfaceID)
            .Add("@SessionGUID", SessionGUID)
            Dim dsParse As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
            dsParse.Tables(0).TableName = "EstimateCADListing"
            Return dsParse
        End With

    End Function
    Public Function CADListingGet(ByVal tnEstimateID As Integer, ByVal SessionGUID As String) As DataSet

        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_get", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@ID", tnEstimateID)
            .Add("@SessionGUID", SessionGUID)
            Dim dsMetaSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
            ' Uses the same table name as CADListingParse, so callers can treat parsed and
            ' reloaded listings the same way.
            dsMetaSet.Tables(0).TableName = "EstimateCADListing"
            Return dsMetaSet
        End With

    End Function
    Public Sub CADListingDelete(ByVal tnEstimateID As Integer, ByVal SessionGUID As String, Optional ByVal tblnNewEstimate As Boolean = False)

        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_delete", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@ID", tnEstimateID)
            .Add("@NewEstimate", tblnNewEstimate)
            .Add("@SessionGUID", SessionGUID)
            Dim dsPlateID As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
        End With

    End Sub
    Public Sub CADListingPerformPlateLogic(ByVal tnEstimateID As Integer, ByVal SessionGUID As String)

        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_plate_logic", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@ID", tnEstimateID)
            .Add("@SessionGUID", SessionGUID)
            .Execute(Support.Database.ResultType.DataSet, False, True)
        End With

    End Sub

    ''' <summary>
    ''' tintPersistCrossReferences defaults to 1. The DataSet is only read through GetXml, and the
    ''' procedure's scalar result is discarded.
    ''' </summary>
    Public Sub CADListingLoad(ByRef tobjDataSet As DataSet, ByVal SessionGUID As String, Optional ByVal tintPersistCrossReferences As Int32 = 1)

        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_load", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@XML", tobjDataSet.GetXml())
            .Add("@PersistCrossReferences", tintPersistCrossReferences)
            .Add("@SessionGUID", SessionGUID)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With
    End Sub

    Public Sub CADListingCreateEstimate(ByVal tobjDataSet As DataSet, ByVal tstrName As String, ByVal tintEstimateType As Integer, ByVal tblnFittingMode As Boolean, ByVal tintLabourMatrix As Integer, ByVal SessionGUID As String)

        ' Calls the same load procedure as CADListingLoad, but sends only the user name, the XML
        ' and the session GUID, without @PersistCrossReferences.
        Dim oCmd As New Support.Database("p_obj_estimate_cadlisting_load", ConnectString, True, False, True)
        With oCmd
            .Add("@username", UserName)
            .Add("@XML", tobjDataSet.GetXml())
            .Add("@SessionGUID", SessionGUID)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With

    End Sub
    Public Function GetReviewPrices(ByVal tnEstimateID As Integer) As DataSet
        Dim oCmd As New Support.Database("p_obj_estimate_get_review_unitprices", ConnectString, True, False, True)
        With oCmd
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            Return .Execute(Support.Database.ResultType.DataSet, False, True)
        End With
    End Function
    ''' <summary>
    ''' Returns the full DataSet from p_obj_estimate_calculate. StruCadLiteCalculate calls the same
    ''' procedure with extra price parameters.
    ''' </summary>
    Public Function Calculate(ByVal tnEstimateID As Integer) As DataSet

        Dim oData As New Support.Database("p_obj_estimate_calculate", ConnectString, True, False, True)

        With oData
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            Return .Execute(Support.Database.ResultType.DataSet, False, True)
        End With
    End Function
    Public Function GetByID_Summary(ByVal tnEstimateID As Integer) As DataRow

        Dim oData As New Support.Database("p_obj_estimate_getbyid_summary", ConnectString, True, False, True)

        With oData
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            Dim obj1DataSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)

            ' Exactly one row is required. Zero rows or several rows both give Nothing, so callers
            ' must check the result before reading the row.
            If obj1DataSet.Tables(0).Rows.Count = 1 Then
                '1 record found - OK
                Return obj1DataSet.Tables(0).Rows(0)
            Else
                Return Nothing
            End If
        End With

    End Function
    Public Function GetNestingInputs(ByVal tnEstimateID As Integer, Optional ByVal tintSubsectionID As Integer = 0) As DataSet

        Dim oData As New Support.Database("p_obj_estimate_get_nesting_inputs", ConnectString, True, False, True)

        With oData
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            .Add("@subsectionid", tintSubsectionID)
            Return .Execute(Support.Database.ResultType.DataSet, False, True)
        End With

    End Function
    ''' <summary>
    ''' Builds three XML inputs: the source items, a copy of the facilities table, and a table of
    ''' inventory location IDs parsed from InventoryLookup. It sends them to the nesting wizard
    ''' procedure with the contract, batch, sourcing flags, mill length and width limits, and
    ''' currency.
    ''' </summary>
    Public Function GetEstimateNestingWizard(ByVal SourceItems As DataSet, ByVal ContractIDs As String, ByVal BatchID As Integer, ByVal MaterialSource As Short, _
                                              ByVal PrelimAllocations As Short, ByVal UseFreeInventory As Boolean, ByVal UseFreePurchaseOrders As Boolean, _
                                              ByVal UseSuppliers As Boolean, ByVal Facilities As DataTable, ByVal POFacilityID As Short, ByVal InventoryLookup As String, _
                                              MillMinLength As Double, MillMaxLength As Double, MillMinPLength As Double, MillMaxPLength As Double, _
                                              MillMinPWidth As Double, MillMaxPWidth As Double, _
                                              ByVal CurrencyID As Integer) As DataSet
        Dim oData As Support.Database
        Dim oInventoryLocs As New DataSet()
        Dim strInventoryLoc As String
        Dim oRow As DataRow
        Dim Facilitiesdsx As New DataSet
        ' Copy is needed because a DataTable can belong to only one DataSet. Adding the caller's
        ' table directly would throw if it already has a parent, and the rename below would change
        ' the caller's table.
        Dim Facilitiesx As DataTable = Facilities.Copy
        Facilitiesdsx.Tables.Add(Facilitiesx)
        Facilitiesdsx.Tables(0).TableName = "Facilities"
        'Prepare inventory locations dataset
        oInventoryLocs.Tables.Add("InventoryLocations")
        oInventoryLocs.Tables("InventoryLocations").Columns.Add("InventoryLocationID", GetType(Integer))
        'Prepare inventory locations input
        For Each strInventoryLoc In InventoryLookup.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            oRow = oInventoryLocs.Tables("InventoryLocations").NewRow
            oRow("InventoryLocationID") = CType(strInventoryLoc, Integer)
            oInventoryLocs.Tables("InventoryLocations").Rows.Add(oRow)
        Next
        'Get prelim allocations
        oData = New Support.Database("p_obj_contractnesting_getestimatewizard", ConnectString, True, False, True)
        With oData
            .Add("@UserName", UserName)
            .Add("@ContractIDs", ContractIDs)
            .Add("@BatchID", BatchID)
            ' When UseSuppliers is False, the fixed value 4 is sent in place of MaterialSource.
            ' IIf evaluates both branches and returns an Object.
            .Add("@MaterialSource", IIf(Not UseSuppliers, 4, MaterialSource))
            .Add("@PrelimAllocations", PrelimAllocations)
            .Add("@UseFreeInventory", UseFreeInventory)
            .Add("@UseFreePurchaseOrders", UseFreePurchaseOrders)
            .Add("@XML", SourceItems.GetXml)
            .Add("@Facilities", Facilitiesdsx.GetXml)
            .Add("@POFacilityID", POFacilityID)
            .Add("@InventoryLocations", oInventoryLocs.GetXml)
            .Add("@MillMinLength", MillMinLength)
            .Add("@MillMaxLength", MillMaxLength)
            .Add("@MillMinPLength", MillMinPLength)
            .Add("@MillMaxPLength", MillMaxPLength)
            .Add("@MillMinPWidth", MillMinPWidth)
            .Add("@MillMaxPWidth", MillMaxPWidth)
            .Add("@ContractCurrencyID", CurrencyID)
            Dim tDS As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
            ' Tables are named by position, so the procedure must return at least seven result
            ' sets in exactly this order. Fewer tables make an index throw before the DataSet is
            ' returned.
            tDS.Tables(0).TableName = "RequiredItems"
            tDS.Tables(1).TableName = "ItemSource"
            tDS.Tables(2).TableName = "ItemLengths"
            tDS.Tables(3).TableName = "PurchaseOrders"
            tDS.Tables(4).TableName = "SourceItems"
            tDS.Tables(5).TableName = "ItemProperties"
            tDS.Tables(6).TableName = "AlternateItems"
            Return tDS
        End With
    End Function
    Public Function GetNestingResults(ByVal tnEstimateID As Integer) As DataSet

        Dim oData As New Support.Database("p_obj_estimate_get_nesting_results", ConnectString, True, False, True)

        With oData
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            Return .Execute(Support.Database.ResultType.DataSet, False, True)
        End With

    End Function
    ''' <summary>
    ''' Shares p_obj_estimate_insert_alt with Insert. It sends zero for usage and fittings mode, and
    ''' an XML payload instead of a description and facility. The template ID defaults to 0 and the
    ''' new ID comes back as the scalar.
    ''' </summary>
    Public Function StruCadLiteInsert(ByVal tstrEstimateName As String, ByVal tcXML As String, Optional tintTemplateEstimateID As Integer = 0) As Integer

        Dim oData As New Support.Database("p_obj_estimate_insert_alt", ConnectString, True, False, True)

        With oData
            .Add("@UserName", UserName)
            .Add("@Name", tstrEstimateName)
            .Add("@UsageEnabled", 0)
            .Add("@FittingsMode", 0)
            .Add("@TemplateEstimateID", tintTemplateEstimateID)
            .Add("@XML", tcXML)

            Return .Execute(Support.Database.ResultType.Scalar, False, True)

        End With

    End Function
    Public Sub StruCadLiteCalculate(ByVal tnEstimateID As Integer, ByVal tcReviewPricesXML As String)

        Dim oData As New Support.Database("p_obj_estimate_calculate", ConnectString, True, False, True)

        With oData
            .Add("@username", UserName)
            .Add("@id", tnEstimateID)
            .Add("@PersistMaterialPrices", 1)
            .Add("@p1", 4)
            .Add("@CheckRatesXML", tcReviewPricesXML)
            Dim oResult As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
        End With

    End Sub
    ''' <summary>
    ''' Runs the item-listing calculation for the whole estimate; the scalar result is not kept.
    ''' </summary>
    Public Sub StruCadLiteCalculateWeightAreaValue(ByVal tnEstimateID As Integer)

        Dim oData As New Support.Database("p_obj_estimate_calculate_itemlisting_all", ConnectString, True, False, True)

        With oData
            .Add("@UserName", UserName)
            .Add("@id", tnEstimateID)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With
    End Sub
    ''' <summary>
    ''' Expects at least three elements, in order: row limit, estimate ID and name. A DBNull element
    ''' leaves its parameter out of the call entirely.
    ''' </summary>
    Public Function StruCadLiteSearch(ByVal tarrParameters() As Object) As DataSet

        Dim vData As New Support.Database("p_obj_estimate_search_lite", ConnectString, True, False, True)

        With vData
            .Add("@username", UserName)

            If IsDBNull(tarrParameters(0)) = False Then .Add("@rows", tarrParameters(0))
            'id if known 
            If IsDBNull(tarrParameters(1)) = False Then .Add("@id", tarrParameters(1))
            'Name
            If IsDBNull(tarrParameters(2)) = False Then
                Dim lstrName As Object
                lstrName = tarrParameters(2)
                ' An empty name is sent as "*". For example, {50, DBNull.Value, ""} sends @rows 50
                ' and @name "*", with no @id.
                If Len(lstrName) = 0 Then
                    lstrName = "*"
                End If
                .Add("@name", lstrName)
            End If

            Dim lobjDataSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
            ' Naming mirrors the base search: the DataSet takes TableAlias1 and the first table
            ' takes TableAliasSearch, both "Estimate" from the constructor. The table count check
            ' keeps an empty result from throwing.
            lobjDataSet.DataSetName = TableAlias1
            If lobjDataSet.Tables.Count >= 1 And TableAliasSearch <> "" Then
                lobjDataSet.Tables(0).TableName = TableAliasSearch
            End If

            Return lobjDataSet

        End With

    End Function
    Public Function GetNextEstimateName() As String
        Dim lstrName As String
        Dim lobjRow As DataRow
        Dim lobjMetaRows As DataRow()
        ' Fetches ID 0 through the base GetByID and filters its meta table (TableAlias2) to the
        ' rows describing the Name column.
        lobjMetaRows = MyBase.GetByID(0, False, "").Tables(TableAlias2).Select("[ColumnName] = 'Name'", "")
        If Not lobjMetaRows Is Nothing Then
            For Each lobjRow In lobjMetaRows
                ' The first row with a non-null Default supplies the name. Rows with null defaults
                ' are skipped.
                If Not IsDBNull(lobjRow("Default")) Then
                    lstrName = lobjRow("Default")
                    Return lstrName
                End If
            Next
        End If
        ' Reached when no meta row matches or every matching default is null.
        lstrName = ""
        Return lstrName
    End Function
    ''' <summary>
    ''' Sends the source estimate ID, the new name and the DataSet as XML. The scalar result is
    ''' returned as the Integer result.
    ''' </summary>
    Public Function SaveAsNew(ByVal tstrEstimateName As String, ByVal tintEstimateID As Integer, ByVal tobjDataSet As DataSet) As Integer
        Dim oData As New Support.Database("p_obj_estimate_saveasnew", ConnectString, True, False, True)
        With oData
            .Add("@UserName", UserName)
            .Add("@id", tintEstimateID)
            .Add("@Name", tstrEstimateName)
            .Add("@XML", tobjDataSet.GetXml)
            'Return ID of the new item
            Return .Execute(Support.Database.ResultType.Scalar, False, True)
        End With
    End Function

    Public Sub RemoveItemsByFacility(ByVal EstimateAssemblyID As Int32, ByVal FacilityID As Int32)
        Dim oCmd As New Support.Database("p_obj_estimate_remove_items_by_facility", ConnectString, True, False, True)
        With oCmd
            .Add("@username", UserName)
            .Add("@ID", EstimateAssemblyID)
            .Add("@FacilityID", FacilityID)
            Dim dsResult As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
        End With
    End Sub

    ''' <summary>
    ''' Sends every row of the DataSet in a single XML call, so many item-listing changes take one
    ''' round trip.
    ''' </summary>
    Public Sub BatchUpdate(ByVal tobjDataSet As DataSet)

        Dim oCmd As New Support.Database("p_obj_estimate_itemlisting_batchupdate", ConnectString, True, False, True)

        With oCmd
            .Add("@username", UserName)
            .Add("@XML", tobjDataSet.GetXml())
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With

    End Sub

    Public Sub ImportQsAnalysis(ByVal estimateId As Integer, ByVal qSAnalysisId As Integer, ByVal mergeOptions As Byte)
        Dim oData As New Support.Database("p_obj_estimate_boq_qsanalysis_import", ConnectString, True, False, True)
        With oData
            .Add("@username", UserName)
            .Add("@EstimateID", estimateId)
            .Add("@QSAnalysisID", qSAnalysisId)
            .Add("@MergeOptions", mergeOptions)
            .Execute(Support.Database.ResultType.Scalar, False, True)
        End With
    End Sub
End Class

End Namespace
