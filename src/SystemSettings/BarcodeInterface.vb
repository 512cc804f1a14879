' Wraps a set of stored procedures that record, read, check and move barcode data. Each method
' builds one Database command from the current UserName and ConnectString and runs it once. The
' constructor fills the inherited table aliases and procedure names, and the overridden Insert and
' Update read those names. The upload procedures for parse, get, move, revalidate and delete all
' take the same session GUID string, so a caller passes one value across a sequence of calls on
' the same upload. The RF methods send a single barcode or a session step to their own procedures
' and hand the named result tables back.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings

    Public Class BarcodeInterface
        Inherits BaseBusinessObject

#Region "Constructors"

        ''' <summary>
        ''' The base constructor stores the user name and connection string first. The aliases and
        ''' procedure names set after it are what Insert and Update below run; for example, Insert
        ''' calls p_obj_BarcodeInterface_insert.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "BarcodeInterface"
            TableAlias2 = "BarcodeInterface_Meta"
            TableAliasSearch = "BarcodeInterface"

            StoredProcInsert = "p_obj_BarcodeInterface_insert"
            StoredProcUpdate = "p_obj_BarcodeInterface_update"
            StoredProcDelete = "p_obj_BarcodeInterface_delete"
            StoredProcSearch = "p_obj_BarcodeInterface_search"
            StoredProcGetByID = "p_obj_BarcodeInterface_getbyid"
            StoredProcDeleteByID = "p_obj_BarcodeInterface_deletebyid"
            StoredProcExport = "p_obj_BarcodeInterface_export"
            StoredProcImport = "p_obj_BarcodeInterface_import"

        End Sub
#End Region

#Region "Insert"

        ''' <summary>
        ''' Sends the whole DataSet as XML plus the Script value from row 0 of table 0, and returns
        ''' the scalar result through CInt. The DataSet needs at least one table with one row and a
        ''' Script column, or the indexer throws before the procedure runs. If StoredProcInsert is
        ''' empty, nothing runs and the function returns 0, the Integer default.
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
        ''' Takes the same parameters as Insert, but the scalar result is ignored. The argument is
        ''' typed Object, so GetXml and Tables are resolved by late binding at run time; an argument
        ''' not shaped like a DataSet fails there, not at compile time.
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

        Public Sub BarcodeListingParse(ByVal tobjDataSet As DataSet, ByVal pstrSessionGuid As String, ByVal pintBarcodeInterfaceID As Integer, ByVal pintProcessingOptions As Byte)
            ' StripMetadata gets the caller's DataSet before GetXml runs. The XML sent therefore
            ' reflects the DataSet as it stands after that call, and the caller holds that same
            ' object afterwards.
            StripMetadata(tobjDataSet)
            Dim lobjDatabase As New Database("p_obj_barcode_upload_parse", ConnectString)

            ' Create instance of Database class.

            Dim ds As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@XML", tobjDataSet.GetXml)
                .Add("@BarcodeInterfaceID", pintBarcodeInterfaceID)
                .Add("@SessionGuid", pstrSessionGuid)
                ' The Byte options are widened with CInt, so the procedure receives a value from 0
                ' to 255; for example, a Byte of 3 is sent as the integer 3.
                .Add("@ProcessingOptions", CInt(pintProcessingOptions))
                ds = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

        End Sub

        ''' <summary>
        ''' Reads back the rows held for one session; the unprocessed-items flag is passed through
        ''' unchanged.
        ''' </summary>
        Public Function BarcodeListingGet(ByVal pstrSessionGuid As String, ByVal pblnGetUnprocessedItems As Boolean) As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_barcode_upload_get", ConnectString)
            Dim ds As DataSet

            ' Add parameters.

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@SessionGuid", pstrSessionGuid)
                .Add("@GetUnprocessedItems", pblnGetUnprocessedItems)
                ds = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ' The renames go by position, so the procedure must return at least three result
                ' sets in this order; if fewer come back, the indexer throws before the DataSet is
                ' returned.
                ds.Tables(0).TableName = "BarcodeUploads"
                ds.Tables(1).TableName = "BarcodeUploads_Meta"
                ds.Tables(2).TableName = "RecordTypeCounts"
            End With

            Return ds
        End Function
        ''' <summary>
        ''' Calls the delete procedure for one session GUID; the scalar result is ignored.
        ''' </summary>
        Public Sub RemoveTempWizardRecords(ByVal pstrSessionGuid As String)
            Dim lobjDatabase As New Database("p_obj_barcode_upload_delete", ConnectString)

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@SessionGUID", pstrSessionGuid)
                .Execute(Database.ResultType.Scalar)

            End With

        End Sub

        ''' <summary>
        ''' Unlike parse and revalidate, this call sends no interface ID, only the XML, session and
        ''' options. pblnIgnoreInvalidProcesses defaults to False when the caller omits it.
        ''' </summary>
        Public Sub BarcodeListingMove(ByVal tobjDataSet As DataSet, ByVal pstrSessionGuid As String, ByVal pintProcessingOptions As Byte, Optional ByVal pblnIgnoreInvalidProcesses As Boolean = False, Optional ByVal MovedOn As String = "")
            StripMetadata(tobjDataSet)
            Dim lobjDatabase As New Database("p_obj_barcode_upload_move", ConnectString)

            ' Add parameters.
            With lobjDatabase
                .Add("@username", UserName)
                .Add("@XML", tobjDataSet.GetXml)
                .Add("@SessionGUID", pstrSessionGuid)
                .Add("@ProcessingOptions", CInt(pintProcessingOptions))
                .Add("@IgnoreInvalidProcesses", pblnIgnoreInvalidProcesses)
                ' @MovedOn is added only for a non-empty string. With the default "", the
                ' parameter is left out entirely, so the procedure gets no value for it rather
                ' than an empty string.
                If MovedOn <> "" Then
                    .Add("@MovedOn", MovedOn)
                End If
                .Execute(Database.ResultType.DataSet)
            End With
        End Sub

        ''' <summary>
        ''' Strips the DataSet and sends its XML with the interface ID, session and options, as
        ''' BarcodeListingParse does. The result is run for its effect and not returned. pobjDataSet
        ''' is ByRef but is never reassigned here.
        ''' </summary>
        Public Sub BarcodeListingRevalidateMarks(ByVal pintBarcodeInterfaceID As Integer, ByVal pstrSessionGuid As String, ByRef pobjDataSet As DataSet, pintProcessingOptions As Byte)
            StripMetadata(pobjDataSet)

            Dim lobjDatabase As New Database("p_obj_barcode_upload_revalidatemark", ConnectString)

            ' Add parameters.
            With lobjDatabase
                .Add("@username", UserName)
                .Add("@XML", pobjDataSet.GetXml)
                .Add("@BarcodeInterfaceID", pintBarcodeInterfaceID)
                .Add("@SessionGUID", pstrSessionGuid)
                .Add("@ProcessingOptions", CInt(pintProcessingOptions))
                .Execute(Database.ResultType.DataSet)
            End With

        End Sub

        Public Function RFBarcodingValidate(ByVal pstrSessionGUID As String, ByVal pstrBarcode As String, _
                                            ByVal pintEmployee As Integer, ByVal pstrDateTime As String, _
                                            ByVal pintProposedMovementChildren As Integer _
                                            ) As DataSet

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_barcode_rf_validate", ConnectString)
            Dim dsBarcodePermissions As DataSet

            ' Add parameters.

            With lobjDatabase

                .Add("@username", UserName)
                .Add("@SessionGUID", pstrSessionGUID)
                .Add("@Barcode", pstrBarcode)
                .Add("@EmployeeID", pintEmployee)
                ' The date and time go as a string, so their format is whatever the caller
                ' supplies; nothing is parsed here.
                .Add("@DateTime", pstrDateTime)
                .Add("@ProposedMovementChildren", pintProposedMovementChildren)
                dsBarcodePermissions = CType(.Execute(Database.ResultType.DataSet), DataSet)

                ' These renames assume at least four result sets in this fixed order. If fewer
                ' come back, an IndexOutOfRangeException is raised before anything is returned.
                dsBarcodePermissions.Tables(0).TableName = "ReturnValue"
                dsBarcodePermissions.Tables(1).TableName = "Processes"
                dsBarcodePermissions.Tables(2).TableName = "ProposedMovements"
                dsBarcodePermissions.Tables(3).TableName = "MarkItemDetails"

            End With

            Return dsBarcodePermissions

        End Function

        ''' <summary>
        ''' pintMoveForwards is sent as given, so how its value steers the step is decided by the
        ''' procedure. The scalar comes back converted with CInt.
        ''' </summary>
        Public Function RFBarcodingProgress(ByVal pstrSessionGUID As String, pintMoveForwards As Integer) As Integer

            ' Create instance of Database class.

            Dim lobjDatabase As New Database("p_obj_barcode_rf_progress", ConnectString)

            ' Add parameters.

            With lobjDatabase

                .Add("@username", UserName)
                .Add("@SessionGUID", pstrSessionGUID)
                .Add("@MoveForwards", pintMoveForwards)

                Return CInt(.Execute(Database.ResultType.Scalar))

            End With

        End Function

        Public Function RFAddItemToDeliveryNote(ByVal pintPWOCID As Integer, ByVal pintProductionDeliveryNoteID As Integer, ByVal pintProductionProcessID As Integer) As DataSet
            Dim lobjDatabase As New Database("p_obj_barcode_rf_add_item_to_delivery_note", ConnectString)
            Dim dsProductionDeliveryNote As DataSet

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@PWOCID", pintPWOCID)
                .Add("@NoteID", pintProductionDeliveryNoteID)
                .Add("@ProcessID", pintProductionProcessID)
                dsProductionDeliveryNote = CType(.Execute(Database.ResultType.DataSet), DataSet)
                dsProductionDeliveryNote.Tables(0).TableName = "ReturnValue"

            End With

            Return dsProductionDeliveryNote

        End Function
        '****************************************************
        'New Methods for the Mark Item Inventory
        '****************************************************
        Public Sub InventoryBarcodeListingParse(ByVal BarcodeDS As DataSet, ByVal SessionGuid As String, ByVal BarcodeInterfaceID As Integer)
            ' This is the inventory counterpart of BarcodeListingParse. It does not call
            ' StripMetadata and sends no processing options, so the DataSet's full XML goes as it
            ' is.
            Dim lobjDatabase As New Database("p_obj_inventory_barcode_parse", ConnectString)
            Dim ds As DataSet

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@XML", BarcodeDS.GetXml)
                .Add("@BarcodeInterfaceID", BarcodeInterfaceID)
                .Add("@SessionGuid", SessionGuid)
                ds = CType(.Execute(Database.ResultType.DataSet), DataSet)
            End With

        End Sub

        Public Function InventoryBarcodeListingGet(ByVal SessionGuid As String) As DataSet
            Dim lobjDatabase As New Database("p_obj_inventory_barcode_get", ConnectString)
            Dim ds As DataSet

            With lobjDatabase
                .Add("@username", UserName)
                .Add("@SessionGuid", SessionGuid)
                ds = CType(.Execute(Database.ResultType.DataSet), DataSet)
                ds.Tables(0).TableName = "InventoryBar"
                ds.Tables(1).TableName = "MarkItem"
                ' The relation named MarkItem links InventoryBar.ID as parent to MarkItem.ID as
                ' child, so callers can walk rows with GetChildRows. Both tables need an ID
                ' column. Passing False adds no unique or foreign-key constraint, so duplicate
                ' parent IDs or child rows without a parent raise no error.
                ds.Relations.Add("MarkItem", ds.Tables(0).Columns("ID"), ds.Tables(1).Columns("ID"), False)
            End With

            Return ds
        End Function

    End Class

End Namespace
