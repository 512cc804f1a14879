' Wraps stored procedures that fetch transactions and model data for export, record export
' progress, and store and work on imported files. Each method builds one Database command with the
' current UserName and ConnectString and runs it once. Where a DataSet comes back, the method
' renames its tables by position so callers can find them by name. The export getters from
' GetPurchaseInvoiceTransactions to GetCurrentInventory share one shape, a GroupedData table and
' an UngroupedData table. The import methods save a DataSet's XML as a file record, list or fetch
' those records, and run procedures on a saved record by its TransactionImportID.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Data.SqlClient

Namespace SystemSettings

    Public Class TransactionInterface
        Inherits BaseBusinessObject

#Region "Constructors"

        ''' <summary>
        ''' The base constructor runs first. The procedure names set here are what the overridden
        ''' Insert and Update run; the rest are kept on the base object.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "TransactionInterface"
            TableAlias2 = "TransactionInterface_Meta"
            TableAliasSearch = "TransactionInterface"

            StoredProcInsert = "p_obj_TransactionInterface_insert"
            StoredProcUpdate = "p_obj_TransactionInterface_update"
            StoredProcDelete = "p_obj_TransactionInterface_delete"
            StoredProcSearch = "p_obj_TransactionInterface_search"
            StoredProcGetByID = "p_obj_TransactionInterface_getbyid"
            StoredProcImport = "p_obj_TransactionInterface_import"
            StoredProcExport = "p_obj_TransactionInterface_export"
            StoredProcDeleteByID = "p_obj_TransactionInterface_deletebyid"

        End Sub

#End Region

#Region "Data Transfer Operations"

#Region "Insert"

        ''' <summary>
        ''' Sends the DataSet XML plus the Script value from row 0 of table 0, and returns the
        ''' scalar through CInt. An empty first table or a missing Script column throws before the
        ''' call. An empty StoredProcInsert skips the call and returns 0.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer

            If StoredProcInsert <> "" Then

                ' Create instance of Database class.

                Dim lobjDatabase As New Database(StoredProcInsert, ConnectString)

                ' Add parameters.

                With lobjDatabase

                    .Add("@UserName", UserName)
                    .Add("@XML", tobjDataSet.GetXml)
                    .Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))

                    Insert = CInt(.Execute(Database.ResultType.Scalar))

                End With

            End If

        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' The argument is typed Object, so GetXml and Tables bind late at run time. Script comes
        ''' from the first row of the first table, as in Insert, and the scalar result is ignored.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)

            If StoredProcUpdate <> "" Then

                ' Create instance of Database class.

                Dim lobjDatabase As New Database(StoredProcUpdate, ConnectString)

                ' Add parameters.

                With lobjDatabase

                    .Add("@UserName", UserName)
                    .Add("@XML", tobjDataSet.GetXml)
                    .Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))

                    .Execute(Database.ResultType.Scalar)

                End With

            End If

        End Sub

#End Region

        Public Function GetPurchaseInvoiceTransactions() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_purchaseinvoice", ConnectString)
            Dim dsStockReceipts As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsStockReceipts = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ' The seven getters from here to GetCurrentInventory all name their first two
                ' tables GroupedData and UngroupedData, so one consumer can read any of them the
                ' same way.
                dsStockReceipts.Tables(0).TableName = "GroupedData"
                dsStockReceipts.Tables(1).TableName = "UngroupedData"

            End With

            Return dsStockReceipts

        End Function

        ''' <summary>
        ''' Follows the same pattern against the purchase order procedure. The variable name
        ''' dsStockReceipts is reused, but it holds whatever this procedure returns.
        ''' </summary>
        Public Function GetPurchaseOrderTransactions() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_purchaseorder", ConnectString)
            Dim dsStockReceipts As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsStockReceipts = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsStockReceipts.Tables(0).TableName = "GroupedData"
                dsStockReceipts.Tables(1).TableName = "UngroupedData"

            End With

            Return dsStockReceipts

        End Function

        ''' <summary>
        ''' Follows the same two-table pattern against the inventory transactions procedure.
        ''' </summary>
        Public Function GetInventoryTransactions() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_inventorytransactions", ConnectString)
            Dim dsInventoryTransactions As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsInventoryTransactions = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsInventoryTransactions.Tables(0).TableName = "GroupedData"
                dsInventoryTransactions.Tables(1).TableName = "UngroupedData"

            End With

            Return dsInventoryTransactions

        End Function

        ''' <summary>
        ''' Follows the same two-table pattern; dsStockIssues holds the sales invoice procedure's
        ''' result.
        ''' </summary>
        Public Function GetSalesInvoiceTransactions() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_salesinvoice", ConnectString)
            Dim dsStockIssues As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsStockIssues = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsStockIssues.Tables(0).TableName = "GroupedData"
                dsStockIssues.Tables(1).TableName = "UngroupedData"

            End With

            Return dsStockIssues

        End Function

        ''' <summary>
        ''' Follows the same two-table pattern against the employee timesheet procedure.
        ''' </summary>
        Public Function GetTimesheetTransactions() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_employeetimesheet", ConnectString)
            Dim dsEmployeeTimesheets As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsEmployeeTimesheets = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsEmployeeTimesheets.Tables(0).TableName = "GroupedData"
                dsEmployeeTimesheets.Tables(1).TableName = "UngroupedData"

            End With

            Return dsEmployeeTimesheets

        End Function

        Public Function GetDetailedListingMarkItems(ByVal ContractListingID As Integer, ByVal ProductionData As DataSet) As DataSet

            'Create instance of Database Class.
            Dim lobjDatabase As New Database("p_obj_transactioninterface_getmarkitemstoexport_assemblymarks_different_drawings", ConnectString)
            Dim dsAssemblyMarkItems As DataSet

            'Add parameters
            With lobjDatabase

                .Add("@UserName", UserName)
                If ContractListingID > 0 Then
                    .Add("@ContractListingID", ContractListingID)
                End If
                If ProductionData IsNot Nothing Then
                    .Add("@XML", ProductionData.GetXml)
                End If

                dsAssemblyMarkItems = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsAssemblyMarkItems.Tables(0).TableName = "GroupedData"
                dsAssemblyMarkItems.Tables(1).TableName = "UngroupedData"

            End With

            Return dsAssemblyMarkItems

        End Function

        ''' <summary>
        ''' Returns the same GroupedData and UngroupedData pair as the transaction getters, so
        ''' export code can handle it the same way.
        ''' </summary>
        Public Function GetCurrentInventory() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getinventory", ConnectString)
            Dim dsCurrentInventory As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                dsCurrentInventory = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsCurrentInventory.Tables(0).TableName = "GroupedData"
                dsCurrentInventory.Tables(1).TableName = "UngroupedData"

            End With

            Return dsCurrentInventory

        End Function
        ''' <summary>
        ''' The transaction ID is never sent on its own; the interface type ID always goes with it,
        ''' so both must describe the same transaction.
        ''' </summary>
        Public Sub SetTransactionToExported(ByVal pID As Integer, ByVal pTransactionInterfaceTypeID As Integer)
            Dim lobjDatabase As New Database("p_obj_transactioninterface_settransactiontoexported", ConnectString)
            Dim ds As DataSet

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@TransactionID", pID)
                .Add("@TransactionInterfaceTypeID", pTransactionInterfaceTypeID)

                ds = CType(.Execute(Database.ResultType.Scalar), DataSet)
            End With

        End Sub
        ''' <summary>
        ''' Calls the amendment procedure once for one purchase order ID and ignores its scalar.
        ''' Calling it again runs the procedure again, since nothing here checks for a repeat.
        ''' </summary>
        Public Sub IncrementPurchaseOrderEDIAmendment(ByVal id As Integer)

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_incrementpurchaseorder_ediamendment", ConnectString)

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)
                .Add("@ID", id)

                .Execute(Database.ResultType.Scalar)

            End With

        End Sub

        Public Function GetPurchaseOrderForEDI(ByVal id As Integer) As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getpurchaseordertoexport_edi", ConnectString)
            Dim dsPurchaseOrder As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)
                .Add("@ID", id)

                ' The renames need at least two result sets, header first and items second, named
                ' PurchaseOrder and PurchaseOrderItem.
                dsPurchaseOrder = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsPurchaseOrder.Tables(0).TableName = "PurchaseOrder"
                dsPurchaseOrder.Tables(1).TableName = "PurchaseOrderItem"

            End With

            Return dsPurchaseOrder

        End Function

        ''' <summary>
        ''' GetMillSuppliers
        ''' </summary>
        Public Function GetMillSuppliers() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getmillsuppliers", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                ' No table is renamed, so the tables keep the names the Database call gives them
                ' and callers should index by position.
                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)

            End With

            Return lobjResults

        End Function

        ''' <summary>
        ''' GetOpenPurchaseOrders
        ''' </summary>
        Public Function GetOpenPurchaseOrders() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getopenpurchaseorders", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                ' As with GetMillSuppliers, the tables are returned unrenamed.
                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)

            End With

            Return lobjResults

        End Function
#Region "Saving and Reading imports to and from the DB"
        ''' <summary>
        ''' Stores an imported file as the DataSet's XML together with its import type and file
        ''' name.
        ''' </summary>
        Public Sub SaveTransactionImport(ByVal pDataSet As DataSet, ByVal pTransactionImportType As Integer, ByVal pReferenceID As Integer, ByVal pReferenceName As String, ByVal pReferenceID2 As Integer, ByVal pFileName As String)
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_insert", ConnectString)

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@ImportTypeID", pTransactionImportType)
                ' The reference is sent as an ID or as a name, never both. A pReferenceID of 5
                ' sends @ReferenceID 5 and drops the name, while 0 sends @ReferenceName instead,
                ' even if that string is empty.
                If pReferenceID > 0 Then .Add("@ReferenceID", pReferenceID) Else .Add("@ReferenceName", pReferenceName)
                ' The second reference is sent only when it is above 0; otherwise the parameter is
                ' left out.
                If pReferenceID2 > 0 Then .Add("@ReferenceID2", pReferenceID2)
                .Add("@FileName", pFileName)
                .Add("@File", pDataSet.GetXml)
                .Execute(Database.ResultType.Scalar)
            End With
        End Sub

        Public Function RetrieveTransactionImports() As DataSet
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_get_all", ConnectString)
            Dim dsTransactionImports As DataSet

            ' Add parameters.

            With lobjDatabase
                ' No filter beyond @UserName is passed.
                .Add("@UserName", UserName)
                dsTransactionImports = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

            Return dsTransactionImports
        End Function

        Public Function RetrieveTransactionImportsByType(ByVal pTransactionImportType As Integer) As DataSet
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_get_by_type", ConnectString)
            Dim dsTransactionImports As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                ' Filters only by import type.
                .Add("@ImportTypeID", pTransactionImportType)
                dsTransactionImports = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

            Return dsTransactionImports
        End Function

        Public Function RetrieveTransactionImportsByTypeAndReference(ByVal pTransactionImportType As Integer, ByVal pReference As Integer) As DataSet
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_get_by_reference", ConnectString)
            Dim dsTransactionImports As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@ImportTypeID", pTransactionImportType)
                ' Looks up by reference ID only. No method here looks up by the @ReferenceName
                ' that SaveTransactionImport can store instead.
                .Add("@ReferenceID", pReference)
                dsTransactionImports = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

            Return dsTransactionImports
        End Function

        Public Function RetrieveTransactionImportByID(ByVal pTransactionImportID As Integer) As DataSet
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_get_by_id", ConnectString)
            Dim dsTransactionImports As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                ' Fetches a single saved import by its ID; tables are returned unrenamed.
                .Add("@TransactionImportID", pTransactionImportID)
                dsTransactionImports = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

            Return dsTransactionImports
        End Function

        Public Sub TransactionImportRollReferences(ByVal pTransactionImportID As Integer)
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_rollreference_import", ConnectString)

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                ' Runs the roll-reference procedure against one saved import ID and ignores the
                ' scalar result.
                .Add("@TransactionImportID", pTransactionImportID)
                .Execute(Database.ResultType.Scalar)
            End With
        End Sub

        Public Sub TransactionImportPOUpdates(ByVal pTransactionImportID As Integer, pUpdateXML As String)
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_purchaseorderupdate_import", ConnectString)

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@TransactionImportID", pTransactionImportID)
                ' The update XML arrives as a ready-made string rather than a DataSet, so the
                ' caller is responsible for its shape.
                .Add("@XML", pUpdateXML)
                .Execute(Database.ResultType.Scalar)
            End With
        End Sub

        Public Sub TransactionImportDelete(ByVal pTransactionImportID As Integer, ByVal pImportTypeID As Integer)
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_deletebyid", ConnectString)

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@TransactionImportID", pTransactionImportID)
                ' The delete procedure receives the import type together with the import ID.
                .Add("@ImportTypeID", pImportTypeID)
                .Execute(Database.ResultType.Scalar)
            End With
        End Sub

        Public Function TransactionImportPOMatch(ByVal pTransactionImportID As Integer) As DataSet
            ' Create instance of Database class.
            Dim lobjDatabase As New Database("p_obj_transactionimport_purchaseorderupdate_compare", ConnectString)
            Dim dsPOImportItems As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@UserName", UserName)
                .Add("@TransactionImportID", pTransactionImportID)
                dsPOImportItems = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ' DataSetName becomes the root element of any XML written from this result. The
                ' two renames need at least two result sets, header first and match rows second.
                dsPOImportItems.DataSetName = "PurchaseOrderImports"
                dsPOImportItems.Tables(0).TableName = "PurchaseOrderHeader"
                dsPOImportItems.Tables(1).TableName = "PurchaseOrderMatch"
            End With

            Return dsPOImportItems
        End Function
#End Region

#End Region

#Region "P2 Operations"
        ''' <summary>
        ''' GetOpenSDS2Models
        ''' </summary>
        Public Function GetOpenSDS2Models() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getopen_sds2_models", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                ' No table is renamed; callers index the result by position.
                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)

            End With

            Return lobjResults

        End Function

        Public Function GetOpenAdvanceSteelModels() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getopen_advance_steel_models", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                ' Follows the same unrenamed pattern against the Advance Steel procedure.
                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)

            End With

            Return lobjResults

        End Function

        ''' <summary>
        ''' GetOpenDetailedListings
        ''' </summary>
        Public Function GetOpenDetailedListings() As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_getopen_detailed_listings", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)

                ' Follows the same unrenamed pattern against the detailed listings procedure.
                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)

            End With

            Return lobjResults

        End Function
        ''' <summary>
        ''' GetSDS2ModelStatus
        ''' </summary>
        Public Function GetSDS2ModelStatus(ByVal id As Integer) As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_sds2_status", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)
                .Add("@ID", id)

                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ' P2_Data_Transfer becomes the XML root element when this result is serialised.
                ' The five renames need at least five result sets in the order MetaData, Member,
                ' MemberProperties, Fabricator, MemberStatus.
                lobjResults.DataSetName = "P2_Data_Transfer"
                lobjResults.Tables(0).TableName = "MetaData"
                lobjResults.Tables(1).TableName = "Member"
                lobjResults.Tables(2).TableName = "MemberProperties"
                lobjResults.Tables(3).TableName = "Fabricator"
                lobjResults.Tables(4).TableName = "MemberStatus"

            End With

            Return lobjResults

        End Function

        Public Function GetAdvanceSteelModelStatus(ByVal id As Integer) As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_transactioninterface_gettransactionstoexport_advance_steel_status", ConnectString)
            Dim lobjResults As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@UserName", UserName)
                .Add("@ID", id)

                lobjResults = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ' Uses the same P2_Data_Transfer root name as the SDS2 status export, but renames
                ' only the first table, so at least one result set is needed.
                lobjResults.DataSetName = "P2_Data_Transfer"
                lobjResults.Tables(0).TableName = "MarkItems"

            End With

            Return lobjResults

        End Function
#End Region
    End Class

End Namespace
