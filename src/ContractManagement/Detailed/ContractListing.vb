' Gives one contract's detailed listing access to the database: almost every method opens a
' VelveTra.Support.Database call to one stored procedure and adds the current user name. It then
' adds ids, flags or a session GUID and either returns the DataSet with its tables renamed and
' relations added, or discards a scalar. Client tables go over as XML from DataSet.GetXml, usually
' after being copied and trimmed to the columns set in the shared ColumnsToProcess list. The CAD
' load, remove and revise steps share a ByRef Database object, which is re-pointed at each step's
' procedure unless debug mode or a web-service connection forces a new one. TableAlias1 also sets
' the DataSet name, so most results are named ContractListingObject.
Namespace ContractManagement.Detailed
''' <summary>
''' Adds the detailed-listing and CAD-interface procedures to the base business object; the base
''' keeps the user name, connection string, aliases and ColumnsToProcess used throughout.
''' </summary>
Public Class ContractListing
	Inherits VelveTra.Base.BaseBusinessObject

#Region " Public Properties "
	'---This advanced debug mode runs the create and revise routines in VelveTra instead of in the WebService so it can be debugged more easily
	Public Property CadinterfaceDebugMode As Boolean

#End Region

#Region " Public Routines "

	''' <summary>
	''' Passes the user name and connection string to the base along with two empty strings, then
	''' fills in the aliases and the six standard procedure names that this instance carries.
	''' </summary>
	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
		MyBase.New(tstrUserName, tstrConnectString, "", "")

		' Table Names
		Me.TableAlias1 = "ContractListing"
		' The second alias names the listing's meta table; the two empty aliases mean no third or
		' fourth table is named.
		Me.TableAlias2 = "ContractListing_Meta"
		Me.TableAlias3 = ""
		Me.TableAlias4 = ""
		Me.TableAliasSearch = "ContractListing"

		' Stored Procedures
		Me.StoredProcInsert = "p_obj_contract_detailedlisting_insert"
		Me.StoredProcUpdate = "p_obj_contract_detailedlisting_update"
		Me.StoredProcDelete = "p_obj_contract_detailedlisting_delete"
		Me.StoredProcSearch = "p_obj_contract_detailedlisting_search"
		Me.StoredProcGetByID = "p_obj_contract_detailedlisting_getbyid"
		Me.StoredProcDeleteByID = "p_obj_contract_detailedlisting_deletebyid"
	End Sub

	''' <summary>
	''' Serialises the whole DataSet to XML and returns ContractListingID from the first row of the
	''' first result table. An empty first table makes Rows(0) throw, and the returned value is
	''' converted implicitly to Integer.
	''' </summary>
	Public Function CADListingParse(ByVal tobjDataSet As DataSet, ByVal tnContractID As Integer, ByVal tnCadInterfaceID As Integer, SessionGuid As String, ByRef warningMessage As String) As Integer
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_parse", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@XML", tobjDataSet.GetXml)
		lobjData.Add("@ContractID", tnContractID)
		lobjData.Add("@cadinterfaceid", tnCadInterfaceID)
		lobjData.Add("@SessionGuid", SessionGuid)
		Dim ldsList As DataSet = lobjData.Execute(Support.Database.ResultType.DataSet, False, True)

		' A second result table is treated as a warning. Its first row's WarningMessage is copied
		' out; with only one table, warningMessage keeps whatever value the caller passed in.
		If ldsList.Tables.Count > 1 Then
			warningMessage = ldsList.Tables(1).Rows(0)("WarningMessage")
		End If

		Return ldsList.Tables(0).Rows(0)("ContractListingID")
	End Function

	''' <summary>
	''' Returns the full CAD listing for a contract and session. Tables 0 to 2 are renamed by
	''' position, so fewer than three result tables makes this throw.
	''' </summary>
	Public Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGuid As String) As DataSet
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_get", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ID", tnContractID)
		lobjData.Add("@SessionGuid", SessionGuid)
		Dim ldsList As DataSet = lobjData.Execute(Support.Database.ResultType.DataSet, False, True)
		ldsList.Tables(0).TableName = "ContractDetailedCADListing"
		ldsList.Tables(1).TableName = "ContractDetailedCADListing_Meta"
		ldsList.Tables(2).TableName = "RecordTypeCounts"
		Return ldsList
	End Function

	Public Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGuid As String, ByVal pblnCountOnly As Boolean) As Integer
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_get", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ID", tnContractID)
		lobjData.Add("@SessionGuid", SessionGuid)
		lobjData.Add("@CountOnly", pblnCountOnly)
		Dim lintRecordcount As Integer = lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
		Return lintRecordcount
	End Function

	Public Sub CADListingDelete(ByVal SessionGuid As String, ByVal tnContractListingID As Integer, Optional ByVal tblnNewRecord As Boolean = False)
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_delete", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ID", tnContractListingID)
		lobjData.Add("@New", tblnNewRecord)
		lobjData.Add("@SessionGuid", SessionGuid)
		Dim ldsList As DataSet = lobjData.Execute(Support.Database.ResultType.DataSet, False, True)
	End Sub

	''' <summary>
	''' Sends only the rows the caller has changed. If NewItems is given, each changed row whose
	''' ContractDetailedCADListingID matches a NewItems CADListingID first gets that row's ItemID,
	''' and its ID_BasedOff when NewItems has that column. For example, a NewItems row with
	''' CADListingID 15 and ItemID 7 sets ItemID to 7 on the changed row with id 15.
	''' </summary>
	Public Sub CADListingRevalidateMarks(ByVal SessionGuid As String, ByVal pintContractID As Integer, ByRef pobjDataSet As DataSet, ByVal pblnUserRevalidate As Boolean, ByRef NewItems As DataTable)
		' GetChanges returns a separate DataSet, so writes made through it below leave
		' pobjDataSet's own rows untouched. It returns Nothing when nothing has changed.
		Dim ldtRevalidatemarks As DataSet = pobjDataSet.GetChanges

		' An empty DataSet stands in when nothing changed, so GetXml below still has something to
		' serialise and the procedure still runs.
		If ldtRevalidatemarks Is Nothing Then ldtRevalidatemarks = New DataSet

		If NewItems IsNot Nothing AndAlso ldtRevalidatemarks.Tables.Count > 0 Then
			' The changed rows may lack ID_BasedOff. The column is added as Integer so the copy in
			' the inner loop has somewhere to go.
			If Not ldtRevalidatemarks.Tables(0).Columns.Contains("ID_BasedOff") AndAlso NewItems.Columns.Contains("ID_BasedOff") Then
				ldtRevalidatemarks.Tables(0).Columns.Add("ID_BasedOff", GetType(Integer))
			End If
			For Each newitem As DataRow In NewItems.Rows
				' The filter is built from the NewItems value as text, for example
				' "ContractDetailedCADListingID=15". Every matching changed row is updated, and a
				' NewItems row with no match changes nothing.
				For Each drChange As DataRow In ldtRevalidatemarks.Tables(0).Select("ContractDetailedCADListingID=" & newitem("CADListingID").ToString)
					drChange("ItemID") = newitem("ItemID")

					If ldtRevalidatemarks.Tables(0).Columns.Contains("ID_BasedOff") AndAlso NewItems.Columns.Contains("ID_BasedOff") Then
						drChange("ID_BasedOff") = newitem("ID_BasedOff")
					End If
				Next
			Next
		End If

		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revalidatemark", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@XML", ldtRevalidatemarks.GetXml)
		lobjData.Add("@contractid", pintContractID)
		lobjData.Add("@UserRevalidate", pblnUserRevalidate)
		lobjData.Add("@SessionGuid", SessionGuid)
		lobjData.Execute(Support.Database.ResultType.DataSet, False, True)
	End Sub

	''' <summary>
	''' One step of the CAD load. With debug mode on or a web-service connection, a new Database
	''' replaces the caller's object through the ByRef argument. Otherwise the caller's command gets
	''' this procedure's name and its parameters are cleared, so nothing from the previous step
	''' carries over.
	''' </summary>
	Public Sub CADListingLoadMarks(ByVal pintContractID As Integer, ByVal SessionGUID As String, ByRef pobjRevisionDataset As DataSet, ByVal IgnoreNewItems As Boolean, ByVal IgnoreChangeItems As Boolean, ByVal IgnoreRemoveItems As Boolean, ByVal RemoveInvalidRevisedMarks As Boolean, ByVal pintPersistCrossReferences As Integer, ByRef lobjDB As VelveTra.Support.Database)
		' OrElse reads ConnectionType only when debug mode is off. In that case lobjDB must not be
		' Nothing, while in debug mode a Nothing argument is simply replaced.
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_load_marks", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_load_marks"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@SessionGUID", SessionGUID)
		lobjDB.Add("@PersistCrossReferences", pintPersistCrossReferences)
		' Without a revision DataSet, only the user, contract, session and cross-reference
		' parameters are sent; the XML and the four flags are left out.
		If pobjRevisionDataset IsNot Nothing Then
			' Clone copies the schema but no rows, giving an empty table with the same columns to
			' import into.
			Dim dsRowImport As DataSet = pobjRevisionDataset.Clone()
			' Commits all pending edits on the caller's DataSet, so a later GetChanges on it, as
			' used by CADListingRevalidateMarks, returns Nothing until it is edited again.
			pobjRevisionDataset.AcceptChanges()
			For Each drRevisionDataset As DataRow In pobjRevisionDataset.Tables(0).Select("Ignore=1")
				' In VB, And binds tighter than OrElse, so each flag is paired with its own status
				' (0, 1 or 2). A row is skipped only when its status class is already being
				' ignored in bulk. For example, with IgnoreChangeItems True a status-1 row is
				' skipped, while a status-0 row is imported if IgnoreNewItems is False.
				If Not (IgnoreNewItems And drRevisionDataset("RevisionStatus") = 0 _
			OrElse IgnoreChangeItems And drRevisionDataset("RevisionStatus") = 1 _
			OrElse IgnoreRemoveItems And drRevisionDataset("RevisionStatus") = 2) Then
					dsRowImport.Tables(0).ImportRow(drRevisionDataset)
				End If
			Next
			' ColumnsToProcess is instance state, so it is set just before each
			' RemoveUnwantedColumns call. Here only the id and the Ignore flag reach the XML.
			Me.ColumnsToProcess = New List(Of String)({"ContractDetailedCADListingID", "Ignore"}) ' Valid Columns to Process
			Me.RemoveUnwantedColumns(dsRowImport.Tables(0))
			System.GC.Collect()
			System.GC.WaitForPendingFinalizers()
			lobjDB.Add("@XML", dsRowImport.GetXml) ' This only takes the rows to be ignored
			lobjDB.Add("@IgnoreNewItems", IgnoreNewItems)
			lobjDB.Add("@IgnoreChangeItems", IgnoreChangeItems)
			lobjDB.Add("@IgnoreRemoveItems", IgnoreRemoveItems)
			lobjDB.Add("@RemoveInvalidRevisedMarks", RemoveInvalidRevisedMarks)
		End If
		' Runs as a scalar and discards the result; this step reports back only through the
		' database.
		lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	''' <summary>
	''' Same reuse of lobjDB as CADListingLoadMarks. When exactly one table comes back it is named
	''' SourceItems; any other table count keeps the names Execute gave.
	''' </summary>
	Public Function CADListingLoadMarkItems(ByVal pintContractID As Integer, ByVal SessionGUID As String, ByVal ReturnMarkItems As Boolean, ByVal HoldMarksWhenNewMarkItemDoesNotImport As Boolean, ByRef lobjDB As VelveTra.Support.Database) As DataSet
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_load_markitems", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_load_markitems"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@ReturnMarkItems", ReturnMarkItems)
		lobjDB.Add("@HoldMarksWhenNewMarkItemDoesNotImport", HoldMarksWhenNewMarkItemDoesNotImport)
		lobjDB.Add("@SessionGUID", SessionGUID)
		Dim lobjDataset As DataSet = lobjDB.Execute(Support.Database.ResultType.DataSet, False, True)
		If lobjDataset.Tables.Count = 1 Then lobjDataset.Tables(0).TableName = "SourceItems"
		Return lobjDataset
	End Function

	''' <summary>
	''' Same reuse of lobjDB as the other load steps, and returns nothing to the caller.
	''' </summary>
	Public Sub CADListingLoadPhaseLots(ByVal pintContractID As Integer, ByVal SessionGUID As String, ByRef lobjDB As VelveTra.Support.Database)
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_load_phase_lots", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_load_phase_lots"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@SessionGUID", SessionGUID)
		lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	''' <summary>
	''' Returns the scalar as an Integer production batch id. CInt throws if the procedure yields
	''' DBNull or a value outside the Integer range.
	''' </summary>
	Public Function CADListingLoadUpdateTotals(ByVal pintContractID As Integer, ByVal SessionGUID As String, ByVal pintPersistCrossReferences As Integer, ByVal pintIgnoreInvalidMarks As Integer, ByRef lobjDB As VelveTra.Support.Database) As Integer
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_load_update_totals", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_load_update_totals"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@PersistCrossReferences", pintPersistCrossReferences)
		lobjDB.Add("@IgnoreInvalidMarks", pintIgnoreInvalidMarks)
		lobjDB.Add("@SessionGUID", SessionGUID)
		Dim lintProductionBatchID As Integer = CInt(lobjDB.Execute(Support.Database.ResultType.Scalar, False, True))
		Return lintProductionBatchID
	End Function

	''' <summary>
	''' The scalar is narrowed to Byte by implicit conversion, so a value outside 0 to 255 raises an
	''' OverflowException.
	''' </summary>
	Public Function CADListingGetRevisions_Prepare(ByVal pintContractID As Integer, ByVal SessionGUID As String) As Byte
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_prepare", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", pintContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		Dim lintMetaInterfaceID As Byte = lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
		Return lintMetaInterfaceID
	End Function

	''' <summary>
	''' Like the change, remove and status steps below, it takes the same contract id and session
	''' GUID and discards its result; CADListingGetRevisions_Results is the step in this group that
	''' returns data.
	''' </summary>
	Public Sub CADListingGetRevisions_NewItems(ByVal pintContractID As Integer, ByVal SessionGUID As String)
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_new_items", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", pintContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	Public Sub CADListingGetRevisions_ChangeItems(ByVal pintContractID As Integer, ByVal SessionGUID As String)
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_change_items", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", pintContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	Public Sub CADListingGetRevisions_RemoveItems(ByVal pintContractID As Integer, ByVal SessionGUID As String)
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_remove_items", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", pintContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	Public Sub CADListingGetRevisions_Status(ByVal pintContractID As Integer, ByVal SessionGUID As String)
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_status_items", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", pintContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		lobjData.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	''' <summary>
	''' Renames five result tables by position, so fewer than five makes this throw. The ItemSource
	''' relation links work orders to their contract rows without creating constraints, so duplicate
	''' parent ids or child rows with no parent are still accepted.
	''' </summary>
	Public Function CADListingGetRevisions_Results(ByVal tnContractID As Integer, ByVal SessionGUID As String) As DataSet
		Dim lobjData As New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_get_result_items", Me.ConnectString, True, False, True)
		lobjData.Add("@username", Me.UserName)
		lobjData.Add("@ContractID", tnContractID)
		lobjData.Add("@SessionGUID", SessionGUID)
		Dim ldsList As DataSet = lobjData.Execute(Support.Database.ResultType.DataSet, False, True)
		ldsList.Tables(0).TableName = "ContractDetailedCADListing"
		ldsList.Tables(1).TableName = "RecordTypeCounts"
		ldsList.Tables(2).TableName = "NestedMarkItems"
		ldsList.Tables(3).TableName = "ProductionWorkOrder"
		ldsList.Tables(4).TableName = "ProductionWorkOrderContract"
		ldsList.Relations.Add("ItemSource", ldsList.Tables("ProductionWorkOrder").Columns("ProductionWorkOrderID"), ldsList.Tables("ProductionWorkOrderContract").Columns("ProductionWorkOrderID"), False)
		Return ldsList
	End Function

	''' <summary>
	''' Same reuse of lobjDB as the load steps. The two hold flags are passed straight to the
	''' procedure.
	''' </summary>
	Public Sub CADListingRemoveMarkItems(ByVal pintContractID As Integer, ByVal SessionGUID As String, ByVal pblnHoldMarkItems As Boolean, ByVal HoldRemovedSiblingMarkItems As Boolean, ByRef lobjDB As VelveTra.Support.Database)
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_remove", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_revised_items_remove"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@HoldMarkItems", pblnHoldMarkItems)
		lobjDB.Add("@HoldRemovedSiblingMarkItems", HoldRemovedSiblingMarkItems)
		lobjDB.Add("@SessionGUID", SessionGUID)
		lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	''' <summary>
	''' Same reuse of lobjDB as the load steps. Only the two ByVal flags and lobjDB are declared
	''' explicitly; the contract id and session GUID fall back to VB's default of ByVal.
	''' </summary>
	Public Sub CADListingReviseMarkItems(pintContractID As Integer, SessionGUID As String, ByVal pintPersistCrossReferences As Boolean,
										 ByVal HoldRevisedSiblingMarkItems As Boolean, ByRef lobjDB As VelveTra.Support.Database)
		If CadinterfaceDebugMode OrElse lobjDB.ConnectionType = Support.Database.EnuConnectionType.WSConnection Then
			lobjDB = New VelveTra.Support.Database("p_obj_contract_detailedlisting_cadlisting_revised_items_revise", Me.ConnectString, True, False, True)
		Else
			lobjDB.mobjCommand.CommandText = "p_obj_contract_detailedlisting_cadlisting_revised_items_revise"
			lobjDB.mobjCommand.Parameters.Clear()
		End If
		lobjDB.Add("@username", Me.UserName)
		lobjDB.Add("@ContractID", pintContractID)
		lobjDB.Add("@PersistCrossReferences", pintPersistCrossReferences)
		lobjDB.Add("@HoldRevisedSiblingMarkItems", HoldRevisedSiblingMarkItems)
		lobjDB.Add("@SessionGUID", SessionGUID)
		lobjDB.Execute(Support.Database.ResultType.Scalar, False, True)
	End Sub

	''' <summary>
	''' Returns the listing's drawings in a DataSet named ContractListingObject, the name shared by
	''' most read methods here.
	''' </summary>
	Public Function GetDrawings(pintContractListingID As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_drawings", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function
	''' <summary>
	''' A DataTable can belong to only one DataSet, so a copy is added rather than the caller's
	''' table. The copy is renamed Drawings, which fixes the row element name in the XML and leaves
	''' the caller's table name unchanged.
	''' </summary>
	Public Sub CopyMark(ByVal Drawinglist As DataTable, ByVal pintToContractListingID As Integer)
		Dim ds As New DataSet
		ds.Tables.Add(Drawinglist.Copy)
		ds.Tables(0).TableName = "Drawings"
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_copy_mark_XML", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@xml", ds.GetXml)
			.Add("@ToContractListingID", pintToContractListingID)
			.Execute(Support.Database.ResultType.Scalar, False, True)
		End With
	End Sub

	''' <summary>
	''' Looks up drawings for copying from one listing to another, filtered by the given drawing
	''' name.
	''' </summary>
	Public Function CopyDrawingsSearch(ByVal pintFromContractListingID As Integer, ByVal pintToContractListingID As Integer,
									   ByVal pstrDrawingName As String) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_copy_drawing_search", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@FromContractListingID", pintFromContractListingID)
			.Add("@ToContractListingID", pintToContractListingID)
			.Add("@DrawingName", pstrDrawingName)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	''' <summary>
	''' Searches the preliminary marks of the listing that match prelimMark.
	''' </summary>
	Public Function PrelimImportSearch(ByVal contractListingId As Integer, ByVal prelimMark As String) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_import_prelim_search", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@PrelimMark", prelimMark)
			Dim resultDataSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			resultDataSet.DataSetName = Me.TableAlias1 & "Object"
			Return resultDataSet
		End With
	End Function

	''' <summary>
	''' Copies the caller's sequence table, keeps only SequenceID and sends it as
	''' ContractPrelimMarkSequence XML. The ByRef table is only read, never replaced or edited.
	''' </summary>
	Public Sub PrelimImport(ByVal contractListingId As Integer, ByRef sequenceTable As DataTable)
		Dim dsSequence As New DataSet
		dsSequence.Tables.Add(sequenceTable.Copy)

		ColumnsToProcess = New List(Of String)({"SequenceID"}) ' Valid Columns to Process
		RemoveUnwantedColumns(dsSequence.Tables(0))
		dsSequence.Tables(0).TableName = "ContractPrelimMarkSequence"

		With New Support.Database("p_obj_contract_detailedlisting_import_prelim", ConnectString, True, False, True)
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@XML", dsSequence.GetXml)
			.Execute(Support.Database.ResultType.Scalar, False, True)
		End With
	End Sub

	Public Function GetMarks(pintContractListingID As Integer, Optional pintContractDrawingID As Integer = 0, Optional pblnDisplayPhases As Boolean = False, Optional DisplayInstances As Boolean = False, Optional DisplayBlackFlagInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_marks", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@ContractDrawingid", pintContractDrawingID)
			If pblnDisplayPhases Then
				.Add("@DisplayPhases", 1)
			End If
			If DisplayInstances Then
				.Add("@DisplayInstances", 1)
			End If
			If DisplayBlackFlagInstances Then
				.Add("@DisplayBlackFlagInstances", 1)
			End If
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			ldsDrawings.Tables(0).TableName = "Marks"
			Return ldsDrawings
		End With
	End Function

	Public Function GetMarkItems(pintContractMarkID As Integer, Optional MarkGUID As System.Guid = Nothing, Optional DisplayBlackFlagInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_markitems", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractMarkID)
			If MarkGUID <> Guid.Empty Then
				.Add("@MarkGUID", MarkGUID)
			End If
			If DisplayBlackFlagInstances Then
				.Add("@DisplayBlackFlagInstances", 1)
			End If
			Dim ldsMarkItems As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarkItems.DataSetName = Me.TableAlias1 & "Object"
			ldsMarkItems.Tables(0).TableName = "MarkItems"
			Return ldsMarkItems
		End With
	End Function

	Public Function GetListingTotals(pintContractListingID As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_totals", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	Public Function GetListingTotals(pintContractID As Long) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_totals", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@ContractID", CType(pintContractID, Double))
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	''' <summary>
	''' Unlike most read methods, the DataSet is returned with the name Execute gave it.
	''' </summary>
	Public Function GetCompletedContractListingInventoryAtSite(ByVal pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_marks_at_site", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)

			Return .Execute(Support.Database.ResultType.DataSet, False, True)
		End With
	End Function

	''' <summary>
	''' Like the site inventory query, the DataSet keeps the name Execute gave it.
	''' </summary>
	Public Function GetContractListingAllocatedInventory(ByVal pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_allocated_items_in_inventory", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)

			Return .Execute(Support.Database.ResultType.DataSet, False, True)
		End With
	End Function

	''' <summary>
	''' Returns the listing's marks that are on hold, in a DataSet named ContractListingObject.
	''' </summary>
	Public Function GetMarksOnHold(pintContractListingID As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_cadlisting_get_marks_onhold", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	''' <summary>
	''' The mark-item, process and location queries below follow the same pattern: listing id plus a
	''' DisplayInstances flag that is always sent.
	''' </summary>
	Public Function GetMarksAtProductionStage(pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_marks_at_production_stage", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	Public Function GetMarkItemsAtProductionStage(pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_markitems_at_production_stage", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	Public Function GetMarksAtProductionProcess(pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_marks_at_production_process", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	''' <summary>
	''' Uses a sales-invoice procedure keyed by contract id rather than listing id, and leaves the
	''' DataSet name unset.
	''' </summary>
	Public Function GetMarksInvoiced(pintContractID As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_salesinvoice_getcontractmarks", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractID)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			Return ldsDrawings
		End With
	End Function

	Public Function GetMarkItemsAtProductionProcess(pintContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_markitems_at_production_process", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	Public Function GetMarkItemsByUnit(pintContractListingID As Integer, pType As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_markitem_at_units", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", pintContractListingID)
			.Add("@Type", pType)
			Dim ldsDrawings As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsDrawings.DataSetName = Me.TableAlias1 & "Object"
			Return ldsDrawings
		End With
	End Function

	''' <summary>
	''' The Int16 item type is widened with CInt before being added.
	''' </summary>
	Public Function GetContractItems(ContractID As Integer, pintItemTypeID As Int16) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_contractitems", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@ContractID", ContractID)
			.Add("@ItemTypeID", CInt(pintItemTypeID))
			Return .Execute(Support.Database.ResultType.DataSet, False, True)
		End With
	End Function

	Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
		' TableAlias1 is switched for the base call and set back afterwards, here and in
		' GetUserFields, so later reads on this instance still name their DataSet
		' ContractListingObject.
		Me.TableAlias1 = "ContractDetailedListing"
		Try
			Return MyBase.GetUserFieldData(pIntID)
		Finally
			Me.TableAlias1 = "ContractListing"
		End Try
	End Function
	''' <summary>
	''' Same temporary TableAlias1 switch as GetUserFieldData, restored in Finally even if the base
	''' call throws.
	''' </summary>
	Public Overrides Function GetUserFields() As DataSet
		Me.TableAlias1 = "ContractDetailedListing"
		Try
			Return MyBase.GetUserFields()
		Finally
			Me.TableAlias1 = "ContractListing"
		End Try
	End Function
	''' <summary>
	''' Switches TableAlias1 around the base update without a Try, so it is restored only when the
	''' base call returns normally.
	''' </summary>
	Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
		Me.TableAlias1 = "ContractDetailedListing"
		MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
		Me.TableAlias1 = "ContractListing"
	End Sub

	Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
		Me.TableAlias1 = "ContractDetailedListing"
		MyBase.UpdateUserFields(objDataSet)
		Me.TableAlias1 = "ContractListing"
	End Sub
	''' <summary>
	''' Returns the same name that TableAlias1 takes during the user-field calls, not the
	''' ContractListing alias.
	''' </summary>
	Public Overrides ReadOnly Property GetBusinessObjectName As String
		Get
			Return "ContractDetailedListing"
		End Get
	End Property

	''' <summary>
	''' Returns every listed mark item for the listing, with the first table renamed MarkItems.
	''' </summary>
	Public Function GetAllListedMarkItems(ContractListingID As Integer) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_all_listed_markitems", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			Dim ldsMarkItems As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarkItems.DataSetName = Me.TableAlias1 & "Object"
			ldsMarkItems.Tables(0).TableName = "MarkItems"
			Return ldsMarkItems
		End With
	End Function

	''' <summary>
	''' Shares its procedure with GetMarkItemsAtProductionLocation; only the work order type sent
	''' differs, 2 here and 3 there.
	''' </summary>
	Public Function GetMarksAtProductionLocation(ContractListingID As Integer, Optional SubContractorsOnly As Boolean = False, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Const WorkOrderTypeID_Break As Integer = 2
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_production_locations", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			.Add("@WorkOrderTypeID", WorkOrderTypeID_Break)
			.Add("@SubContractorsOnly", SubContractorsOnly)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsMarks As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarks.DataSetName = Me.TableAlias1 & "Object"
			Return ldsMarks
		End With
	End Function

	Public Function GetMarkItemsAtProductionLocation(ContractListingID As Integer, Optional SubContractorsOnly As Boolean = False, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Const WorkOrderTypeID_Bend As Integer = 3
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_production_locations", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			.Add("@WorkOrderTypeID", WorkOrderTypeID_Bend)
			.Add("@SubContractorsOnly", SubContractorsOnly)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim ldsMarkItems As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarkItems.DataSetName = Me.TableAlias1 & "Object"
			Return ldsMarkItems
		End With
	End Function

	''' <summary>
	''' Shares its procedure with GetMarkItemsByDocumentDrawingStatus; the listing type sent, 1 here
	''' and 2 there, decides whether marks or mark items come back.
	''' </summary>
	Public Function GetMarksByDocumentDrawingStatus(ContractListingID As Integer) As DataSet
		Const ListingTypeID_Mark As Integer = 1
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_document_status", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			.Add("@ListingTypeID", ListingTypeID_Mark)
			Dim ldsMarks As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarks.DataSetName = Me.TableAlias1 & "Object"
			Return ldsMarks
		End With
	End Function

	Public Function GetMarkItemsByDocumentDrawingStatus(ContractListingID As Integer) As DataSet
		Const ListingTypeID_MarkItem As Integer = 2
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_document_status", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			.Add("@ListingTypeID", ListingTypeID_MarkItem)
			Dim ldsMarkItems As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsMarkItems.DataSetName = Me.TableAlias1 & "Object"
			Return ldsMarkItems
		End With
	End Function

	''' <summary>
	''' Returns the listing's marks that appear on site delivery notes.
	''' </summary>
	Public Function GetMarksBySiteDeliveryNote(ContractListingID As Integer, Optional ByVal pDisplayInstances As Boolean = False) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_marks_on_delivery_notes", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@id", ContractListingID)
			.Add("@DisplayInstances", pDisplayInstances)
			Dim lDataSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			lDataSet.DataSetName = Me.TableAlias1 & "Object"
			Return lDataSet
		End With
	End Function

	Public Function GetAllMarkItems(ByVal contractListingId As Integer,
										 ByVal phaseId As Integer, ByVal lotId As Integer, ByVal itemId As Integer,
										 ByVal sectionTypeId As Integer, ByVal sectionSize As String,
										 ByVal displayInstances As Boolean, ByVal displayBlackFlagInstances As Boolean,
										 ByVal combinedMarkItems As Boolean, ByVal splitMarkItems As Boolean) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_markitems_all", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@PhaseID", phaseId)
			.Add("@LotID", lotId)
			.Add("@ItemID", itemId)
			.Add("@SectionTypeID", sectionTypeId)
			.Add("@DisplayInstances", displayInstances)
			.Add("@DisplayBlackFlagInstances", displayBlackFlagInstances)
			.Add("@ShowCombinedMarkItems", combinedMarkItems)
			.Add("@ShowSplitMarkItems", splitMarkItems)
			If sectionSize <> String.Empty Then
				.Add("@SectionSize", sectionSize)
			End If
			Dim resultDataSet As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			resultDataSet.DataSetName = Me.TableAlias1 & "Object"
			resultDataSet.Tables(0).TableName = "MarkItems"
			resultDataSet.Tables(1).TableName = "ChildMarkItems"
			' Each MarkItems row is linked to its ChildMarkItems by MarkItemID. Because no
			' constraints are created, duplicate MarkItemIDs in the parent table do not throw.
			resultDataSet.Relations.Add("ChildMarkItems", resultDataSet.Tables("MarkItems").Columns("MarkItemID"), resultDataSet.Tables("ChildMarkItems").Columns("MarkItemID"), False)
			Return resultDataSet
		End With
	End Function

	''' <summary>
	''' Sends two trimmed copies, CombinedBars and CombinedMarkItems, in one XML document. Both keep
	''' bId, which links each mark item to its bar. The caller's tables are only read.
	''' </summary>
	Public Sub CombineMarkItems(ByVal contractListingId As Integer, ByRef combinedBars As DataTable, ByRef combinedMarkItems As DataTable)
		Dim dsCombinedMarkItems As New DataSet
		dsCombinedMarkItems.Tables.Add(combinedBars.Copy)
		dsCombinedMarkItems.Tables.Add(combinedMarkItems.Copy)
		dsCombinedMarkItems.Tables(0).TableName = "CombinedBars"
		dsCombinedMarkItems.Tables(1).TableName = "CombinedMarkItems"

		ColumnsToProcess = New List(Of String)({"bId", "ContractItemID", "TotalLength", "Name"}) ' Valid Columns to Process
		RemoveUnwantedColumns(dsCombinedMarkItems.Tables(0))

		ColumnsToProcess = New List(Of String)({"bId", "MarkItemID", "PhaseID", "LotID", "Quantity"}) ' Valid Columns to Process
		' Columns.Remove throws if the column is missing, so combinedMarkItems must have a
		' TotalLength column.
		dsCombinedMarkItems.Tables(1).Columns.Remove("TotalLength")
		RemoveUnwantedColumns(dsCombinedMarkItems.Tables(1))

		With New Support.Database("p_obj_contract_detailedlisting_combine_mark_items", ConnectString, True, False, True)
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@XML", dsCombinedMarkItems.GetXml)
			.Execute(Support.Database.ResultType.Scalar, False, True)
		End With
	End Sub

	''' <summary>
	''' Sends a trimmed copy of the selected mark items with their phase quantities. It returns the
	''' MarkItems and SplitMarkItems tables related on Id, with no constraints.
	''' </summary>
	Public Function PrepareSplitMarkItem(ByVal contractListingId As Integer, ByVal markItems As DataTable) As DataSet
		Dim dsMarkItems As New DataSet
		dsMarkItems.Tables.Add(markItems.Copy)
		dsMarkItems.Tables(0).TableName = "MarkItems"

		ColumnsToProcess = New List(Of String)({"MarkID", "PhaseID", "ContractItemID", "Quantity", "PhaseQuantity", "PhaseSplitQuantity"}) ' Valid Columns to Process
		RemoveUnwantedColumns(dsMarkItems.Tables(0))

		With New Support.Database("p_obj_contract_detailedlisting_split_markitems_prepare", ConnectString, True, False, True)
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@XML", dsMarkItems.GetXml)
			Dim result As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			result.DataSetName = Me.TableAlias1 & "Object"
			result.Tables(0).TableName = "MarkItems"
			result.Tables(1).TableName = "SplitMarkItems"
			result.Relations.Add("SplitMarkItems", result.Tables("MarkItems").Columns("Id"), result.Tables("SplitMarkItems").Columns("Id"), False)
			Return result
		End With
	End Function

	''' <summary>
	''' Reads tables 0 and 1 of the given DataSet by position and renames the copies Marks and
	''' MarkItems, so the incoming table names do not matter. Each copy is trimmed to its own column
	''' list.
	''' </summary>
	Public Sub SplitMarkItems(ByVal contractListingId As Integer, ByVal markItems As DataSet)
		Dim dsMarkItems As New DataSet
		dsMarkItems.Tables.Add(markItems.Tables(0).Copy)
		dsMarkItems.Tables.Add(markItems.Tables(1).Copy)
		dsMarkItems.Tables(0).TableName = "Marks"
		dsMarkItems.Tables(1).TableName = "MarkItems"

		ColumnsToProcess = New List(Of String)({"PhaseID", "MarkItemID", "Quantity"}) ' Valid Columns to Process
		RemoveUnwantedColumns(dsMarkItems.Tables(0))

		ColumnsToProcess = New List(Of String)({"PhaseID", "MarkItemID", "MarkItem", "Length", "Width", "ItemID", "SectionTypeID", "Cambering", "Radius", "CAMXML", "CAMFormat"}) ' Valid Columns to Process
		RemoveUnwantedColumns(dsMarkItems.Tables(1))

		With New Support.Database("p_obj_contract_detailedlisting_split_markitems", ConnectString, True, False, True)
			.Add("@username", Me.UserName)
			.Add("@ContractListingID", contractListingId)
			.Add("@XML", dsMarkItems.GetXml)
			.Execute(Support.Database.ResultType.Scalar, False, True)
		End With
	End Sub

	''' <summary>
	''' The contracts string is passed through unchanged. The first two result tables are renamed
	''' Batches and Bundles, and with no access modifier the function is Public.
	''' </summary>
	Function GetBatchesForContracts(ByVal contracts As String) As DataSet
		Dim lobjData As New Support.Database("p_obj_contract_detailedlisting_get_batches_for_contracts", Me.ConnectString, True, False, True)
		With lobjData
			.Add("@username", Me.UserName)
			.Add("@contracts", contracts)
			Dim ldsBatches As DataSet = .Execute(Support.Database.ResultType.DataSet, False, True)
			ldsBatches.Tables(0).TableName = "Batches"
			ldsBatches.Tables(1).TableName = "Bundles"
			Return ldsBatches
		End With
	End Function

#End Region

End Class
End Namespace
