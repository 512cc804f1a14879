' Wraps inventory stored procedures for one user and connection string. Each method builds a
' Database call and sends the object's UserName, and lists of rows go as the XML of a DataSet.
' Most reads name the returned DataSet or its tables so callers can find them by name, while the
' update methods ignore what the procedure returns. GetByID also sends the tracking GUID and
' location type held in this object's properties, so those must be set before it is called. The
' reconciliation methods are all keyed by the same caller-supplied session GUID.
Imports VelveTra.Support
Imports VelveTra.Base
Imports BrivoRix.ClientServices
Imports VelveTra.Contracts
Imports VelveTra.Items

Namespace Item


    Public Class Inventory
        Inherits BaseBusinessObject

#Region "Variable"
        ''' <summary>
        ''' Stays -1 until the property is set, and GetByID always sends this value, so an object
        ''' whose property was never set sends -1.
        ''' </summary>
        Private mItemInventoryTrackingGuidID As Integer = -1
        Private mItemLocationTypeID As Integer = -1
#End Region

#Region "Properties"
        Public Property ItemInventoryTrackingGuidID() As Integer
            Get
                Return mItemInventoryTrackingGuidID
            End Get
            Set(ByVal value As Integer)
                mItemInventoryTrackingGuidID = value
            End Set
        End Property
        Public Property ItemLocationTypeID() As Integer
            Get
                Return mItemLocationTypeID
            End Get
            Set(ByVal value As Integer)
                mItemLocationTypeID = value
            End Set
        End Property
#End Region

#Region "Methods"
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            ' TableAlias1 also names the GetByID result: "Inventory" gives a DataSet called
            ' "InventoryObject".
            TableAlias1 = "Inventory"
            TableAlias2 = "Inventory_Meta"
            TableAliasSearch = "Inventory"
            StoredProcUpdate = "p_obj_iteminventory_update"
            StoredProcSearch = "p_obj_iteminventory_search"
            StoredProcGetByID = "p_obj_iteminventory_getbyid"
        End Sub

        ''' <summary>
        '''   Updates the Object
        ''' </summary>
        ''' <param name="tobjDataSet"></param>
        Public Overloads Sub Update(ByVal tobjDataSet As Object, ByVal Optional strDescription As String = "")
            ' An empty procedure name makes Update throw before the caller's DataSet is touched.
            If StoredProcUpdate = "" Then
                Throw New Exception("This object does not support update functionality")
            End If


            ' Wraps the first row's Notes in |~ markers, so "cut to size" becomes "|~cut to
            ' size|~". This changes the caller's DataSet in place, and the markers are removed
            ' again once the update has run.
            If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                tobjDataSet.Tables(0).Rows(0).Item("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0).Item("Notes") & "|~"
            End If

            Try
                ' StripMetadata runs inside the Try, so the Finally still takes the Notes markers
                ' out if it or the database call throws.
                StripMetadata(tobjDataSet)

                ' The whole DataSet goes to the procedure as one XML string. tobjDataSet is
                ' late-bound, so at run time it must expose Tables and GetXml, and it must have a
                ' first table.
                Dim db As New Database(StoredProcUpdate, ConnectString)
                db.Add("@UserName", UserName)
                db.Add("@XML", tobjDataSet.GetXml)
                db.Add("@TransactionDescription", strDescription)
                db.Execute(Database.ResultType.Scalar, False, True)
            Catch ex As Exception
                Throw ex
            Finally
                If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                    ' Replace removes every |~ in Notes, so any |~ the text already held before
                    ' the call is removed as well.
                    tobjDataSet.Tables(0).Rows(0).Item("Notes") = tobjDataSet.Tables(0).Rows(0).Item("Notes").ToString().Replace("|~", "")
                End If
            End Try

        End Sub

        Public Overloads Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            If StoredProcGetByID = "" Then
                Throw New Exception("This object does not support GetByID functionality")
            End If
            If strRunAsUser = "" Then
                strRunAsUser = UserName
            End If
            Dim db As New Database(StoredProcGetByID, ConnectString)
            db.Add("@username", strRunAsUser)
            db.Add("@id", tintEntityID)
            db.Add("@ItemInventoryTrackingGuidID", mItemInventoryTrackingGuidID)
            db.Add("@ItemLocationTypeID", mItemLocationTypeID)
            If tblnCancelRecentlyUsed Then
                db.Add("@CancelRecentlyUsed", 1)
            End If
            ' return a dataset
            Dim objDataSet As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            objDataSet.DataSetName = TableAlias1 & "Object"
            ' The set is named first, then RenameDataTables is applied to it.
            RenameDataTables(objDataSet)

            Return objDataSet
        End Function

        ''' <summary>
        ''' Looks up by transaction line ID and returns the procedure's tables as they come, with
        ''' the set named "ItemTransactionHeader".
        ''' </summary>
        Public Function gettransactionpointer(ByVal ItemInventoryTransID As Integer) As DataSet
            Dim db As New Database("p_obj_iteminventory_trans_getparent", ConnectString)
            With db
                .Add("@username", UserName)
                .Add("@TransActionLineID", ItemInventoryTransID)
            End With
            Dim objdataset As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            objdataset.DataSetName = "ItemTransactionHeader"
            Return objdataset
        End Function

        Public Function releaselock(ByVal ItemInventoryTransID As Integer, Optional ByVal ItemInventoryTrackingGuidID As Integer = -1) As Boolean
            Dim db As New Database("p_obj_iteminventory_releaselock", ConnectString)
            With db
                .Add("@username", UserName)
                .Add("@TransactionLineID", ItemInventoryTransID)
                'If called by the code without an InventoryTrackingGuid, we will need to clear the locks of all items with the TransactionLineID
                If ItemInventoryTrackingGuidID <> -1 Then
                    .Add("@ItemInventoryTrackingGuidID", ItemInventoryTrackingGuidID)
                End If
            End With
            db.Execute(Database.ResultType.Scalar, False, True)
            Return True
        End Function

        Public Function GetMarks(ByVal pPhaseID As Integer) As DataSet
            ' Any exception is caught and turned into an empty DataSet, so callers get the same
            ' result for an error as for a phase with no marks.
            Try
                'execute sp
                Dim db As New Database("p_obj_contract_detailedlisting_get_phase_marks", ConnectString)
                db.Add("@username", UserName)
                db.Add("@PhaseID", pPhaseID)
                Return db.Execute(Database.ResultType.DataSet, False, True)
            Catch ex As Exception
                Return New DataSet
            End Try
        End Function

        ''' <summary>
        ''' Returns the procedure's tables unchanged and only names the set "ItemSupplierObject". It
        ''' is Overridable, so a derived class can replace the lookup.
        ''' </summary>
        Public Overridable Function GetItemSupplier(ByVal tintItemID As Integer, ByVal tintSupplierID As Integer) As DataSet
            'execute sp
            Dim db As New Database("p_obj_purchaseorder_getitemsupplier", ConnectString)
            db.Add("@username", UserName)
            db.Add("@id", tintItemID)
            db.Add("@SupplierID", tintSupplierID)
            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            'set default dataset name
            ds.DataSetName = "ItemSupplierObject"

            ' return dataset
            Return ds
        End Function

        Public Function GetShape(ByVal ShapeID As Integer) As String
            Dim db As New Database("p_obj_ItemInventoryShape_getbyid", ConnectString)
            db.Add("@username", UserName)
            db.Add("@ItemInventoryShapeID", ShapeID)
            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            ' Only the first row counts. Nothing is returned when there is no table or the first
            ' table has no rows.
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item("Shape")
            Else
                Return Nothing
            End If
        End Function

        Public Function GetAlternateInventory(ByVal ItemID As Integer, ByVal Length As Double, ByVal Width As Double, ByVal IgnoreInventory As DataTable, Optional ByVal FacilityID As Integer = Nothing) As DataSet
            Dim ignoreDS As New DataSet
            ignoreDS.DataSetName = "Inventory"
            ' A DataTable can belong to only one DataSet, so IgnoreInventory must not already sit
            ' in another set. It is wrapped here only to get XML under the root "Inventory".
            ignoreDS.Tables.Add(IgnoreInventory)
            Dim db As New Database("p_obj_iteminventory_SearchAlternateItem", ConnectString)
            db.Add("@username", UserName)
            If FacilityID <> 0 Then db.Add("@FacilityID", FacilityID)
            db.Add("@ItemID", ItemID)
            db.Add("@Length", Length)
            db.Add("@Width", Width)
            db.Add("@IgnoreInventory", ignoreDS.GetXml())
            ' The table is detached after GetXml has captured the string, which hands it back to
            ' the caller without the temporary parent.
            ignoreDS.Tables.Remove(IgnoreInventory)
            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            'set default dataset name
            ds.DataSetName = "ItemSupplierObject"

            ' return dataset
            Return ds
        End Function

        ''' <summary>
        ''' InventoryIDs is sent whole as XML, and changetype and changeValue pass through
        ''' unchanged. The returned DataSet is discarded.
        ''' </summary>
        Public Sub BatchUpdatePricing(ByVal InventoryIDs As DataSet, ByVal changetype As Integer, ByVal changeValue As Double, ByVal changeDescription As String)
            Dim db As New Database("p_obj_ItemInventory_updatePricing", ConnectString)
            db.Add("@username", UserName)
            db.Add("@XML", InventoryIDs.GetXml)
            db.Add("@changetype", changetype)
            db.Add("@changeValue", changeValue)
            db.Add("@changeDescription", changeDescription)
            db.Execute(Database.ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Each optional field has its own rule. CEMark and CastReference are left out only when
        ''' Nothing, so an empty string is still sent. CountryOfOrigin is left out for Nothing or
        ''' "", because VB string equality treats them alike. MillOrigin is trimmed and left out
        ''' when empty or blank, so "  UK " is sent as "UK".
        ''' </summary>
        Public Sub BatchUpdateItemProperties(ByVal InventoryIDs As DataSet, ByVal CEMark As String, ByVal CastReference As String, ByVal CountryOfOrigin As String, ByVal MillOrigin As String)
            Dim db As New Database("p_obj_ItemInventory_BatchUpdate", ConnectString)
            db.Add("@username", UserName)
            db.Add("@XML", InventoryIDs.GetXml)
            If CEMark IsNot Nothing Then db.Add("@CEMark", CEMark)
            If CastReference IsNot Nothing Then db.Add("@CastReference", CastReference)
            If (CountryOfOrigin <> String.Empty) Then db.Add("@CountryOfOrigin", CountryOfOrigin)
            If (Not String.IsNullOrEmpty(MillOrigin) AndAlso Not String.IsNullOrEmpty(MillOrigin.Trim)) Then db.Add("@MillOrigin", MillOrigin.Trim)
            db.Execute(Database.ResultType.DataSet, False, True)
        End Sub
        ''' <summary>
        ''' Sends tobjDataSet as XML with the barcode interface ID under a session GUID. The
        ''' BarcodeListing methods and RemoveTempWizardRecords below take the same GUID.
        ''' </summary>
        Public Sub InventoryReconciliationParse(ByVal tobjDataSet As DataSet, ByVal pstrSessionGuid As String, ByVal pintBarcodeInterfaceID As Integer)
            Dim db As New Database("p_obj_inventory_reconciliation_parse", ConnectString)
            db.Add("@username", UserName)
            db.Add("@XML", tobjDataSet.GetXml())
            db.Add("@BarcodeInterfaceID", pintBarcodeInterfaceID)
            db.Add("@SessionGuid", pstrSessionGuid)
            Dim objDataSet As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Deletes by session GUID alone and ignores the scalar result.
        ''' </summary>
        Public Sub RemoveTempWizardRecords(ByVal SessionGuid As String)
            Dim db As New Database("p_obj_inventory_reconciliation_delete", ConnectString)
            db.Add("@username", UserName)
            db.Add("@SessionGUID", SessionGuid)
            db.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Function BarcodeListingGet(ByVal SessionGuid As String, ByVal CheckExistingImports As Boolean) As DataSet
            Dim db As New Database("p_obj_inventory_reconciliation_get", ConnectString)
            db.Add("@username", UserName)
            db.Add("@SessionGuid", SessionGuid)
            db.Add("@CheckExistingImports", CheckExistingImports)
            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            ' The procedure must return at least three tables, or renaming the third throws. Their
            ' order fixes the names set here.
            ds.Tables(0).TableName = "BarcodeUploads"
            ds.Tables(1).TableName = "BarcodeUploads_Meta"
            ds.Tables(2).TableName = "RecordTypeCounts"
            Return ds
        End Function

        Public Function BarcodeListingGetRevisions(ByVal SessionGuid As String, _
                                                    ByVal CheckExistingImports As Boolean, _
                                                    ByRef ChangedItems As DataSet, _
                                                    ByVal ItemLocations As String) As DataSet
            Dim db As New Database("p_obj_inventory_reconciliation_get_revisions", ConnectString)
            db.Add("@username", UserName)
            db.Add("@SessionGuid", SessionGuid)
            db.Add("@CheckExistingImports", CheckExistingImports)
            db.Add("@ItemLocations", ItemLocations)

            ' ChangedItems is trimmed in place to the listed columns before it is serialised, so
            ' the caller's table loses every other column. A Nothing ChangedItems simply leaves
            ' @XML out.
            If ChangedItems IsNot Nothing Then
                Dim BarcodeValidFieldsForChanges() As String = {"InventoryBarcodeListingID", _
                                                                "Ignore", _
                                                                "Length", _
                                                                "Width", _
                                                                "Area", _
                                                                "ItemLocation"}
                ' The columns are read from a clone, so removing them from the real table does not
                ' change the collection being enumerated.
                For Each dc As DataColumn In ChangedItems.Tables(0).Clone.Columns
                    If Not BarcodeValidFieldsForChanges.Contains(dc.ColumnName) Then
                        ChangedItems.Tables(0).Columns.Remove(dc.ColumnName)
                    End If
                Next
                db.Add("@XML", ChangedItems.GetXml)
            End If

            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            ds.Tables(0).TableName = "BarcodeRevisions"
            ds.Tables(1).TableName = "BarcodeRevisions_Meta"
            ds.Tables(2).TableName = "RecordTypeCounts"
            Return ds
        End Function
        Public Function BarcodeListingCommit(ByVal SessionGuid As String, _
                                             ByVal CheckExistingImports As Boolean, _
                                             ByRef ChangedItems As DataSet, _
                                             ByVal IgnoreItems As Boolean, _
                                             ByVal ReviseItems As Boolean, _
                                             ByVal RemoveItems As Boolean) As DataSet
            Dim db As New Database("p_obj_inventory_reconciliation_action", ConnectString)
            db.Add("@username", UserName)
            db.Add("@SessionGuid", SessionGuid)
            db.Add("@CheckExistingImports", CheckExistingImports)
            db.Add("@IgnoreItems", IgnoreItems)
            db.Add("@ReviseItems", ReviseItems)
            db.Add("@RemoveItems", RemoveItems)

            If ChangedItems IsNot Nothing Then
                ' Commit keeps only the ID and Ignore columns, a narrower list than the revisions
                ' call, and again changes the caller's table.
                Dim BarcodeValidFieldsForChanges() As String = {"InventoryBarcodeListingID", _
                                                                "Ignore"}
                For Each dc As DataColumn In ChangedItems.Tables(0).Clone.Columns
                    If Not BarcodeValidFieldsForChanges.Contains(dc.ColumnName) Then
                        ChangedItems.Tables(0).Columns.Remove(dc.ColumnName)
                    End If
                Next
                db.Add("@XML", ChangedItems.GetXml)
            End If

            Dim ds As DataSet = db.Execute(Database.ResultType.DataSet, False, True)
            ' remove extra tables
            If ds.Tables.Count > 1 Then
                ' Walking down from Count - 2 keeps only the last table. With three tables,
                ' indexes 1 then 0 are removed, and the former third table becomes Tables(0).
                ' Going downward keeps the remaining indexes valid.
                For i As Integer = ds.Tables.Count - 2 To 0 Step -1
                    ds.Tables.RemoveAt(i)
                Next
            End If
            ' At least one table must come back, or Tables(0) throws.
            ds.Tables(0).TableName = "BarcodeRevisionActions"
            Return ds
        End Function
#End Region

    End Class

End Namespace
