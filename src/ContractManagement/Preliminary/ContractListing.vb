' Wraps the stored procedures behind preliminary contract listings, their marks and their sequence
' lists. ContractListing sets up the base object and shapes the DataSets it returns by naming
' them, renaming tables or dropping a column. It also drives a CAD listing staging area where
' every CADListing call passes a contract or listing id together with a session GUID. Its
' user-field overrides switch TableAlias1 to ContractPrelimListing around each base call and set
' it back afterwards. ContractPrelimMark reads marks and links their status tables with relations,
' and ContractPrelimSequenceList sends sequence edits as XML through its update procedure.
Imports VelveTra.Support
Imports Library.Interface
Imports Library.Utility
Imports System.Data
Imports StruMIS.Server.Utility
Imports StruMIS.Server.Support.IE.General
Imports StruMIS.Data
Imports System.Data.OleDb
Imports StruMIS
Imports StruMIS.Components
Imports VelveTra.Support.IE.CAD

Namespace ContractManagement.Preliminary


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contract Listing Class
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------

    Public Class ContractListing
        Inherits Base.BaseBusinessObject

        ''' <summary>
        ''' TableAlias3 to TableAlias6 are set to empty strings, so only the listing table and its
        ''' meta table carry aliases for the base class.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            '####################################################################
            ' Objects OWN alias should be set in TableAlias1
            ' When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.
            '####################################################################
            TableAlias1 = "ContractListing"
            TableAlias2 = "ContractListing_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = "ContractListing"
            StoredProcInsert = "p_obj_contract_prelimlisting_insert"
            StoredProcUpdate = "p_obj_contract_prelimlisting_update"
            StoredProcDelete = "p_obj_contract_prelimlisting_delete"
            StoredProcSearch = "p_obj_contract_prelimlisting_search"
            StoredProcGetByID = "p_obj_contract_prelimlisting_getbyid"
            StoredProcDeleteByID = "p_obj_contract_prelimlisting_delete_byid"
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Get Contract Listings
        ''' </summary>
        ''' <param name="tintContractListingID">ID of the ContractListing</param>
        ''' <param name="SplitPartCovered">Include Split Part Covered column in output dataset</param>
        ''' <returns>Dataset containing the items for the ContractListing</returns>
        ''' <remarks>
        ''' </remarks>
        Public Overridable Function GetListings(ByVal tintContractListingID As Integer, ByVal SplitPartCovered As Boolean) As DataSet
            Dim objDb As New Database("p_obj_contract_prelimlisting_get_listings", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@id", tintContractListingID)
            ' SplitPartCovered is passed as a Boolean, and the procedure decides whether to
            ' include that column.
            objDb.Add("@SplitPartCovered", SplitPartCovered)

            Dim objDataSet As DataSet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' The DataSet name becomes the root element of any XML that callers produce with
            ' GetXml.
            objDataSet.DataSetName = "ContractListings"

            ' An empty result, or a first table without PrelimMark, is returned unchanged;
            ' otherwise that column is dropped before callers see it.
            If objDataSet.Tables.Count > 0 Then
                If objDataSet.Tables(0).Columns.Contains("PrelimMark") Then
                    objDataSet.Tables(0).Columns.Remove("PrelimMark")
                End If
            End If


            Return objDataSet
        End Function

        ''' <summary>
        ''' tstrContractIDs goes to the procedure as a single string, and this code neither splits
        ''' nor checks it.
        ''' </summary>
        Public Overridable Function GetBatchListings(ByVal tstrContractIDs As String) As DataSet
            Dim objDb As New Database("p_obj_contract_prelimlisting_get_batch_listing", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ids", tstrContractIDs)

            Dim objDataSet As DataSet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ContractBatchListing"
            Return objDataSet

        End Function

        ''' <summary>
        ''' User-field lookups use the ContractPrelimListing alias, the same name
        ''' GetBusinessObjectName returns, not ContractListing. TableAlias1 is set back to
        ''' ContractListing once the base call ends.
        ''' </summary>
        Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
            Me.TableAlias1 = "ContractPrelimListing"
            ' Finally puts the alias back even when the base lookup throws, so later calls on this
            ' object see ContractListing again.
            Try
                Return MyBase.GetUserFieldData(pIntID)
            Finally
                Me.TableAlias1 = "ContractListing"
            End Try
        End Function

        ''' <summary>
        ''' Same alias switch as GetUserFieldData, but for the user-field definitions rather than
        ''' one record's values.
        ''' </summary>
        Public Overrides Function GetUserFields() As DataSet
            Me.TableAlias1 = "ContractPrelimListing"
            Try
                Return MyBase.GetUserFields()
            Finally
                Me.TableAlias1 = "ContractListing"
            End Try
        End Function

        ''' <summary>
        ''' Switches the alias for the base save of one entity's user-field values and restores
        ''' ContractListing once the base call returns.
        ''' </summary>
        Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
            Me.TableAlias1 = "ContractPrelimListing"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            Me.TableAlias1 = "ContractListing"
        End Sub

        ''' <summary>
        ''' Same switch, used for saving the user-field definitions.
        ''' </summary>
        Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
            Me.TableAlias1 = "ContractPrelimListing"
            MyBase.UpdateUserFields(objDataSet)
            Me.TableAlias1 = "ContractListing"
        End Sub

        ''' <summary>
        ''' Returns the same ContractPrelimListing name that the user-field overrides switch to, not
        ''' the TableAlias1 value set in the constructor.
        ''' </summary>
        Overrides ReadOnly Property GetBusinessObjectName() As String
            Get
                Return "ContractPrelimListing"
            End Get
        End Property
#Region "Contract Listing"

        ''' <summary>
        ''' Uses its own _insert_alt procedure keyed by contract id, not the StoredProcInsert set in
        ''' the constructor, and returns the procedure's scalar as the Integer result.
        ''' </summary>
        Public Function Insert(ByVal tintContractID As Integer) As Integer

            Dim objDB As New Database("p_obj_contract_prelimlisting_insert_alt", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@ID", tintContractID)

            Return objDB.Execute(Database.ResultType.Scalar, False, True)

        End Function

        ''' <summary>
        ''' Sends the CAD rows as XML along with the contract, interface and session keys; the
        ''' DataSet the procedure returns is kept in a local and not passed back.
        ''' </summary>
        Public Sub CADListingParse(ByVal tobjDataSet As DataSet, ByVal tnContractID As Integer, ByVal tnCadInterfaceID As Integer, ByVal SessionGUID As String)

            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_parse", ConnectString, True, False, True)


            objDb.Add("@username", UserName)
            objDb.Add("@XML", tobjDataSet.GetXml())
            objDb.Add("@ContractID", tnContractID)
            objDb.Add("@cadinterfaceid", tnCadInterfaceID)
            objDb.Add("@SessionGUID", SessionGUID)

            Dim objDataSet As DataSet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Sub

        ''' <summary>
        ''' Needs at least three result tables, renamed in order to the listing, its meta table and
        ''' the record type counts; a shorter result throws when an index is missing.
        ''' </summary>
        Public Overloads Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGUID As String) As DataSet
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_get", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@ID", tnContractID)
            objDb.Add("@SessionGUID", SessionGUID)
            CADListingGet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)
            CADListingGet.Tables(0).TableName = "ContractPrelimCADListing"
            CADListingGet.Tables(1).TableName = "ContractPrelimCADListing_Meta"
            CADListingGet.Tables(2).TableName = "RecordTypeCounts"
        End Function

        Public Overloads Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGUID As String, ByVal pblnCountOnly As Boolean) As Integer
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_get", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@ID", tnContractID)
            objDb.Add("@SessionGUID", SessionGUID)
            objDb.Add("@CountOnly", pblnCountOnly)
            CADListingGet = CType(objDb.Execute(Database.ResultType.Scalar, False, True), Integer)

        End Function

        Public Sub CADListingDelete(ByVal tnContractListingID As Integer, ByVal SessionGUID As String, Optional ByVal tblnNewRecord As Boolean = False)

            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_delete", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ID", tnContractListingID)
            objDb.Add("@New", tblnNewRecord)
            objDb.Add("@SessionGUID", SessionGUID)

            Dim objDataSet As DataSet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Sub

        ''' <summary>
        ''' Sends only the changed rows of pobjDataSet to the revalidation procedure, after copying
        ''' ItemID and ID_BasedOff from NewItems onto those change rows; neither ByRef argument is
        ''' reassigned here.
        ''' </summary>
        Public Sub CADListingRevalidateMarks(ByVal pintContractID As Integer,
                                             ByVal SessionGUID As String,
                                             ByRef pobjDataSet As DataSet,
                                             ByVal pblnUserRevalidate As Boolean,
                                             ByRef NewItems As DataTable)
            Dim objchanges As DataSet
            Dim newItem As DataRow
            Dim matchingRow As DataRow

            'Load only rows that changed so we can do update of source dataset.
            objchanges = pobjDataSet.GetChanges()

            ' GetChanges returns Nothing when pobjDataSet has no pending changes. An empty DataSet
            ' keeps the later GetXml call working, and because it has no tables it also skips the
            ' copy loop.
            If objchanges Is Nothing Then
                objchanges = New DataSet()
            End If

            'Now copy new items back to source table if found (audit/staging items are always new).
            If NewItems IsNot Nothing AndAlso objchanges.Tables.Count > 0 Then

                ' Modelled to match the audit changes.
                If Not objchanges.Tables(0).Columns.Contains("ID_BasedOff") AndAlso NewItems.Columns.Contains("ID_BasedOff") Then
                    ' The column is added, typed Int32, only when NewItems carries ID_BasedOff and
                    ' the change table lacks it, so the assignment below has somewhere to go.
                    objchanges.Tables(0).Columns.Add("ID_BasedOff", GetType(System.Int32))
                End If

                ' Now we massage the changes table to match the audit update expectations so that the ItemID is returned to the
                ' ButtonEditColumn that needed it.

                For Each newItem In NewItems.Rows
                    ' Match the ContractPrelimCADListingID
                    For Each matchingRow In objchanges.Tables(0).Select("ContractPrelimCADListingID=" & newItem.Item("CADListingID").ToString)
                        ' Transfer the ItemID value
                        matchingRow.Item("ItemID") = newItem.Item("ItemID")
                        ' Transfer the ID_BasedOff value
                        If objchanges.Tables(0).Columns.Contains("ID_BasedOff") AndAlso NewItems.Columns.Contains("ID_BasedOff") Then
                            ' Example: a NewItems row with CADListingID 42, ItemID 900 and
                            ' ID_BasedOff 17 sets those two values on every change row whose
                            ' ContractPrelimCADListingID is 42, and leaves unmatched rows alone.
                            ' The writes land on the GetChanges copy, not on pobjDataSet.
                            matchingRow.Item("ID_BasedOff") = newItem.Item("ID_BasedOff")
                        End If
                    Next
                Next
            End If

            ' Call the Validation stored procedure
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_revalidatemark", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            ' When nothing changed, this is the XML of an empty DataSet, and the procedure is
            ' still called.
            objDb.Add("@XML", objchanges.GetXml())
            objDb.Add("@contractid", pintContractID)
            objDb.Add("@UserRevalidate", pblnUserRevalidate)
            objDb.Add("@SessionGUID", SessionGUID)
            objDb.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' The whole DataSet, changed or not, is sent as XML; tnInvalidMarksOnly is an Integer flag
        ''' passed unchanged, and the result set is discarded.
        ''' </summary>
        Public Sub CADListingAutoMark(ByRef tobjDataSet As DataSet, ByVal tnAutoMarkingID As Integer, ByVal SessionGUID As String, ByVal tnInvalidMarksOnly As Integer)
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_automark", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@XML", tobjDataSet.GetXml())
            objDb.Add("@AutoMarking", tnAutoMarkingID)
            objDb.Add("@InvalidMarksOnly", tnInvalidMarksOnly)
            objDb.Add("@SessionGUID", SessionGUID)
            objDb.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        Public Function CADListingLoad(ByVal contractId As Integer,
                                       ByVal sessionGuid As String,
                                       ByRef revisionDataset As DataSet,
                                       ByVal persistCrossReferences As Integer,
                                       ByVal ignoreInvalidMarks As Boolean,
                                       ByVal autoRelease As Integer,
                                       ByVal ignoreNewItems As Boolean,
                                       ByVal changeItems As Byte,
                                       ByVal ignoreRemoveItems As Boolean) As Integer
            Dim dsCopy As DataSet = Nothing
            Dim drLocal As DataRow = Nothing

            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_load", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ContractID", contractId)
            objDb.Add("@PersistCrossReferences", persistCrossReferences)
            objDb.Add("@IgnoreInvalidMarks", ignoreInvalidMarks)
            objDb.Add("@AutoRelease", autoRelease)
            objDb.Add("@SessionGUID", sessionGuid)

            If revisionDataset IsNot Nothing Then
                ' Clone copies only the schema, so dsCopy starts empty and is filled only by the
                ' rows imported below.
                dsCopy = revisionDataset.Clone()

                'The primary key of this dataset (contractRevisionId) is NOT COMPLETELY UNIQUE SO WE RESET THE ACCEPTCHANGES 
                'TO ENSURE EACH ROW IS UNIQUE MUCH LIKE GRIDVIEW BEHAVIOUR
                revisionDataset.AcceptChanges()

                ' Example: an Ignore=1 row with RevisionStatus 1 is skipped when changeItems is 2
                ' and imported when changeItems is 1. Status 0 rows drop out when ignoreNewItems
                ' is True, and status 2 rows when ignoreRemoveItems is True.
                For Each drLocal In revisionDataset.Tables(0).Select("Ignore=1")
                    'Any Item with a Revision State of New (0) will be ignored if "Ignore New Items" is checked
                    If (Not (ignoreNewItems And (drLocal("RevisionStatus") = 0))) _
                        And Not ((changeItems = 2) And (drLocal("RevisionStatus") = 1)) _
                        And Not (ignoreRemoveItems And (drLocal("RevisionStatus") = 2)) Then
                        ' ImportRow keeps the row's values and the Unchanged state it got from the
                        ' AcceptChanges above.
                        dsCopy.Tables(0).ImportRow(drLocal)
                    End If
                Next

                ' ColumnsToProcess is set to these two names just before RemoveUnwantedColumns
                ' works on the copy's first table.
                ColumnsToProcess = New List(Of String) From {
                                                "ContractPrelimCADListingID",
                                                "Ignore"
                                            }

                'remove the unwanted columns
                RemoveUnwantedColumns(dsCopy.Tables(0))
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                ' The revision flags are sent only in this branch, and changeItems goes as an
                ' Integer via CInt.
                objDb.Add("@XML", dsCopy.GetXml())
                objDb.Add("@IgnoreNewItems", ignoreNewItems)
                objDb.Add("@ChangeItems", CInt(changeItems))
                objDb.Add("@IgnoreRemoveItems", ignoreRemoveItems)
            End If

            Return objDb.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' The scalar reply is narrowed implicitly to Byte, so a value outside 0 to 255 would raise
        ''' an overflow on conversion.
        ''' </summary>
        Public Function CADListingGetRevisions_Prepare(contractId As Integer,
                                                        sessionGuid As String) As Byte
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_revised_items_get_prepare", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ContractID", contractId)
            objDb.Add("@SessionGUID", sessionGuid)

            Return objDb.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Runs the status procedure for the same contract and session pair and discards its reply.
        ''' </summary>
        Public Sub CADListingGetRevisions_Status(contractId As Integer,
                                                        sessionGuid As String)

            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_revised_items_get_status_items", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ContractID", contractId)
            objDb.Add("@SessionGUID", sessionGuid)

            objDb.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Needs three result tables, renamed in order to the listing, the record type counts and
        ''' the nested marks.
        ''' </summary>
        Public Function CADListingGetRevisions_Results(contractId As Integer,
                                                        sessionGuid As String) As DataSet
            Dim result As DataSet = Nothing
            Dim objDb As New Database("p_obj_contract_prelimlisting_cadlisting_revised_items_get_result_items", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@ContractID", contractId)
            objDb.Add("@SessionGUID", sessionGuid)

            result = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)
            result.Tables(0).TableName = "ContractPrelimCADListing"
            result.Tables(1).TableName = "RecordTypeCounts"
            result.Tables(2).TableName = "NestedMarks"

            Return result
        End Function

        Public Sub ImportEstimate(ByVal tintContractListingID As Integer, ByVal tintEstimateID As Integer, ByVal tintPhaseID As Integer, ByVal tintListID As Integer, ByVal tintAutoMarking As Integer, ByVal tintFittings As Boolean)
            Dim objDataBase As New Database("p_obj_contract_prelimlisting_import_estimate", ConnectString, True, False, True)
            objDataBase.Add("@UserName", UserName)
            objDataBase.Add("@ID", tintContractListingID)
            objDataBase.Add("@estimateid", tintEstimateID)
            objDataBase.Add("@phaseid", tintPhaseID)
            objDataBase.Add("@listid", tintListID)
            objDataBase.Add("@automarking", tintAutoMarking)
            ' CInt(True) is -1 in Visual Basic, so Math.Abs sends 1 for True and 0 for False as
            ' @fittings.
            objDataBase.Add("@fittings", Math.Abs(CInt(tintFittings)))
            objDataBase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Runs the listing calculation in the database and returns nothing to the caller.
        ''' </summary>
        Public Sub Calculate(ByVal tintContractListingID As Integer)

            Dim objDb As New Database("p_obj_contract_prelimlisting_calculate", ConnectString, True, False, True)

            objDb.Add("@UserName", UserName)
            objDb.Add("@ID", tintContractListingID)
            objDb.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Sends the whole rowsToBatchUpdate set as one XML document along with the listing id.
        ''' </summary>
        Public Sub BatchUpdate(rowsToBatchUpdate As DataSet, contractListingId As Integer)
            Dim objDb As New Database("p_obj_contract_prelimlisting_mark_batchupdate", ConnectString, True, False, True)
            objDb.Add("@username", UserName)
            objDb.Add("@XML", rowsToBatchUpdate.GetXml())
            objDb.Add("@contractListingID", contractListingId)
            objDb.Execute(Database.ResultType.Scalar, False, True)
        End Sub


#End Region

    End Class


    ''' <summary>
    ''' Business object for preliminary marks, with mark sequences and contract revisions as its
    ''' further aliases; GetByIDEx adds the listing id to the usual get-by-id call.
    ''' </summary>
    Public Class ContractPrelimMark
        Inherits Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            '####################################################################
            ' Objects OWN alias should be set in TableAlias1
            ' When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.
            '####################################################################
            TableAlias1 = "ContractPrelimMark"
            TableAlias2 = "ContractPrelimMark_Meta"
            TableAlias3 = "ContractPrelimMarkSequence"
            TableAlias4 = "ContractPrelimMarkSequence_Meta"
            TableAlias5 = "ContractRevision"
            TableAlias6 = "ContractRevision_Meta"
            TableAliasSearch = "ContractPrelimMark"
            StoredProcInsert = "p_obj_contract_prelimmark_insert"
            StoredProcUpdate = "p_obj_contract_prelimmark_update"
            StoredProcDelete = "p_obj_contract_prelimmark_delete"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_prelimmark_getbyid"
            StoredProcDeleteByID = "p_obj_contract_prelimmark_deletebyid"
        End Sub

        Public Overridable Function GetByIDEx(ByVal tintContractListingItemID As Integer, ByVal tintContractListingID As Integer) As DataSet

            ' Returns Nothing when StoredProcGetByID is empty; otherwise it calls that procedure
            ' with the mark id and the listing id.
            If StoredProcGetByID = "" Then
                Return Nothing
            End If

            Dim db As New Database(StoredProcGetByID, ConnectString, True, False, True)

            db.Add("@username", UserName)
            db.Add("@id", tintContractListingItemID)
            db.Add("@contractlistingid", tintContractListingID)

            Dim objDataSet As DataSet = CType(db.Execute(Database.ResultType.DataSet, False, True), DataSet)

            ' With the constructor's alias this names the set ContractPrelimMarkObject, after
            ' which RenameDataTables processes it.
            objDataSet.DataSetName = MyBase.TableAlias1 + "Object"
            RenameDataTables(objDataSet)

            Return objDataSet
        End Function

        Public Sub UpdateItemStatus(ByVal tintSequenceID As Integer, ByVal tintStatus As Integer)

            Dim db As New Database("p_obj_contract_prelimmark_updatestatus", ConnectString, True, False, True)

            db.Add("@username", UserName)
            db.Add("@id", tintSequenceID)
            db.Add("@statusid", tintStatus)

            db.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Needs three result tables and links them: Mark to MarkSequence by ContractPrelimMarkID,
        ''' and MarkSequence to MarkPurchaseOrder by SequenceID.
        ''' </summary>
        Public Function GetMarkStatus(ByVal tintMarkID As Integer) As DataSet
            Dim objDataSet As DataSet
            Dim objDb As New Database("p_obj_contract_prelimlisting_mark_status", ConnectString, True, False, True)

            objDb.Add("@username", UserName)
            objDb.Add("@id", tintMarkID)

            objDataSet = CType(objDb.Execute(Database.ResultType.DataSet, False, True), DataSet)

            objDataSet.Tables(0).TableName = "Mark"
            objDataSet.Tables(1).TableName = "MarkSequence"
            objDataSet.Tables(2).TableName = "MarkPurchaseOrder"

            ' The final False creates the relations without constraints, so child rows with no
            ' matching parent raise no error, while callers can still navigate with GetChildRows.
            objDataSet.Relations.Add("MarkSequence", objDataSet.Tables(0).Columns("ContractPrelimMarkID"), objDataSet.Tables(1).Columns("ContractPrelimMarkID"), False)
            objDataSet.Relations.Add("MarkPurchaseOrder", objDataSet.Tables(1).Columns("SequenceID"), objDataSet.Tables(2).Columns("SequenceID"), False)
            Return objDataSet
        End Function

    End Class

    Public Class ContractPrelimSequenceList
        Inherits Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            '####################################################################
            ' Objects OWN alias should be set in TableAlias1
            ' When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.
            '####################################################################
            TableAlias1 = "ContractPrelimSequenceList"
            TableAlias2 = "ContractPrelimSequenceList_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = "ContractPrelimSequenceList"
            ' The insert, delete and search names are empty, which leaves only update and
            ' get-by-id set up for the base class.
            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_contract_prelimsequencelist_updateex"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_prelimsequencelist_getbyid"

        End Sub

        ''' <summary>
        ''' tobjDataSet is typed Object, so GetXml is bound at run time; nothing is sent when
        ''' StoredProcUpdate is empty.
        ''' </summary>
        Sub UpdateEx(ByVal tobjDataSet As Object, ByVal tintContractListingID As Integer)
            If StoredProcUpdate <> "" Then

                Dim objDataBase As New Database(StoredProcUpdate, ConnectString, True, False, True)

                objDataBase.Add("@UserName", UserName)
                objDataBase.Add("@ContractListingID", tintContractListingID)
                objDataBase.Add("@XML", tobjDataSet.GetXml())

                objDataBase.Execute(Database.ResultType.Scalar, False, True)

            End If
        End Sub
    End Class
End Namespace
