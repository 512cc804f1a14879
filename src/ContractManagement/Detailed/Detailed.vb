' Four data-access classes built on BaseBusinessObject move contract mark, mark item, contract
' item and sequence lot data between callers and the database through named stored procedures.
' Each constructor fills the base class's table aliases and procedure names, which the overridden
' GetByID and Update read. Most other methods build a Database command for one procedure, add
' "@username" from the object's user plus their own parameters, and run it for a DataSet or a
' scalar. Incoming datasets are sent as XML from GetXml. Object state between calls is limited to
' the GUID fields and RecalculateUnits, which must be set before GetByID or Update to affect them.
Imports VelveTra.Base
Imports VelveTra.Constants
Imports VelveTra.Support

Namespace ContractManagement.Detailed
    ''' <summary>
    ''' Mark object: its constructor registers six table aliases for the mark, its phases and its
    ''' revision, each with a _Meta partner, and the insert, update, delete and get procedures; the
    ''' other methods call mark-specific procedures directly.
    ''' </summary>
    Public Class ContractMark
        Inherits BaseBusinessObject

#Region " Class Declarations "

        Private m_MarkGUID As New System.Guid

        Public Property MarkGUID() As System.Guid
            Get
                Return m_MarkGUID
            End Get
            Set(ByVal Value As System.Guid)
                m_MarkGUID = Value
            End Set
        End Property

#End Region

#Region " Contructor "

        ''' <summary>
        ''' TableAlias1 also names the dataset returned by GetByID and GetContractMarks
        ''' ("ContractMarkObject"), so changing it changes what callers see as the dataset name.
        ''' StoredProcSearch is left empty.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ContractMark"
            TableAlias2 = "ContractMark_Meta"
            TableAlias3 = "ContractMarkPhase"
            TableAlias4 = "ContractMarkPhase_Meta"
            TableAlias5 = "ContractRevision"
            TableAlias6 = "ContractRevision_Meta"
            TableAliasSearch = "ContractMark"
            StoredProcInsert = "p_obj_contract_detailedlisting_mark_insert"
            StoredProcUpdate = "p_obj_contract_detailedlisting_mark_update"
            StoredProcDelete = "p_obj_contract_detailedlisting_mark_delete"
            StoredProcDeleteByID = "p_obj_contract_detailedlisting_mark_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_detailedlisting_mark_getbyid"
        End Sub

#End Region
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet

            If StoredProcGetByID = "" Then
                Throw New Exception("This object does not support GetByID functionality")
            End If
            If strRunAsUser = "" Then strRunAsUser = UserName

            'Get the data
            Dim objDatabase As New Database(Me.StoredProcGetByID, Me.ConnectString, True, False, True)
            objDatabase.Add("@username", strRunAsUser)
            objDatabase.Add("@id", tintEntityID)

            ' The field is not reset after the call, so a GUID set once goes with every later
            ' GetByID on the same object until it is set back to Guid.Empty.
            If m_MarkGUID <> System.Guid.Empty Then
                objDatabase.Add("@MarkGUID", m_MarkGUID)
            End If

            ' When the flag is False the parameter is left out entirely rather than sent as 0, so
            ' the procedure's own default applies.
            If tblnCancelRecentlyUsed Then
                objDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

            'Set the name
            dstData.DataSetName = Me.TableAlias1 & "Object"

            'Rename the tables using the aliases
            Me.RenameDataTables(dstData)

            'Return the data
            Return dstData

        End Function


        ''' <summary>
        ''' Returns the procedure's result as is: the dataset and its tables are not renamed, unlike
        ''' GetByID.
        ''' </summary>
        Public Function GetAssemblyMarks(ByVal tintEntityID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_get_parentmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", tintEntityID)
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        ''' <summary>
        ''' The whole dataset goes in as XML, with no StripMetadata call as in
        ''' ContractMarkItem.Update, so whatever tables the caller's dataset holds are part of the
        ''' payload. The scalar result is returned as an Integer.
        ''' </summary>
        Public Function CopyMark(ByVal pobjDataSet As DataSet) As Integer
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_save_as_new", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function
        Public Function RephaseMarks(ByVal pintContractMarkPhaseID As Integer, _
                                            ByVal pintPhaseID As Integer, _
                                            ByVal pintQuantity As Integer) As Integer
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_rephase_marks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintContractMarkPhaseID)
            objDatabase.Add("@PhaseID", pintPhaseID)
            objDatabase.Add("@Quantity", pintQuantity)

            Return objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' The dataset gets the same "ContractMarkObject" name as GetByID, but RenameDataTables is
        ''' not called, so table names stay as returned.
        ''' </summary>
        Public Function GetContractMarks(ByVal pintContractID As Integer) As DataSet
            Dim objDatabase As New Database("p_obj_contract_get_marks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintContractID)

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
            dstData.DataSetName = Me.TableAlias1 & "Object"
            Return dstData
        End Function

        Public Sub HoldMark(ByVal pintMarkID As Integer, ByVal pstrNotes As String)

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_hold", Me.ConnectString, True, False, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintMarkID)
            objDatabase.Add("@OnHoldNotes", pstrNotes)
            objDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' Counterpart of HoldMark: sends only the user and the mark id, with no notes.
        ''' </summary>
        Public Sub UnHoldMark(ByVal pintMarkID As Integer)

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_unhold", Me.ConnectString, True, False, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintMarkID)
            objDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        Public Function BlackFlagMark(ByVal ContractListingID As Integer, ByVal MarkGUIDS As DataSet) As Boolean
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_blackflag", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractListingID", ContractListingID)
            objDatabase.Add("@ListingType", 2)
            objDatabase.Add("@GUIDXML", MarkGUIDS.GetXml())
            Return Not objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' The procedure must return at least five result sets in this order, since they are
        ''' renamed by position; fewer raise an error at the Tables index. The optional arguments
        ''' are always sent, so the defaults 0 and "" reach the procedure as real values.
        ''' </summary>
        Public Function GetMarkStatus(ByVal tintMarkID As Integer, Optional ByVal intContractListingID As Integer = 0, Optional ByVal strMarkName As String = "") As DataSet
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_status", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", tintMarkID)
            objDatabase.Add("@ContractListingID", intContractListingID)
            objDatabase.Add("@MarkName", strMarkName)

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
            dstData.Tables(0).TableName = "Mark"
            dstData.Tables(1).TableName = "MarkPhase"
            dstData.Tables(2).TableName = "MarkPhaseLot"
            dstData.Tables(3).TableName = "MarkPhaseLotItem"
            dstData.Tables(4).TableName = "MarkPhaseLotItemPurchaseOrder"

            ' The four relations chain Mark to MarkPhase to MarkPhaseLot to MarkPhaseLotItem to
            ' MarkPhaseLotItemPurchaseOrder. The final False means no unique or foreign key
            ' constraints are created, so child rows without a parent are kept and the relations
            ' serve only for navigation such as GetChildRows.
            dstData.Relations.Add("MarkPhase", dstData.Tables("Mark").Columns("MarkID"), dstData.Tables("MarkPhase").Columns("MarkID"), False)
            dstData.Relations.Add("MarkPhaseLot", dstData.Tables("MarkPhase").Columns("ContractMarkPhaseID"), dstData.Tables("MarkPhaseLot").Columns("ContractMarkPhaseID"), False)
            dstData.Relations.Add("MarkPhaseLotItem", dstData.Tables("MarkPhaseLot").Columns("ContractMarkPhaseLotID"), dstData.Tables("MarkPhaseLotItem").Columns("ContractMarkPhaseLotID"), False)
            dstData.Relations.Add("MarkPhaseLotItemPurchaseOrder", dstData.Tables("MarkPhaseLotItem").Columns("ContractMarkPhaseLotItemID"), dstData.Tables("MarkPhaseLotItemPurchaseOrder").Columns("ContractMarkPhaseLotItemID"), False)

            Return dstData
        End Function

        Public Function GetMarkStatusForGuid(ByVal ContractListingID As Integer, ByVal MarkGUID As Guid) As DataSet

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_status", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractListingID", ContractListingID)
            objDatabase.Add("@MarkGUID", MarkGUID)

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)
            dstData.Tables(0).TableName = "Mark"
            dstData.Tables(1).TableName = "MarkPhase"
            dstData.Tables(2).TableName = "MarkPhaseLot"
            dstData.Tables(3).TableName = "MarkPhaseLotItem"
            dstData.Tables(4).TableName = "MarkPhaseLotItemPurchaseOrder"

            dstData.Relations.Add("MarkPhase", dstData.Tables("Mark").Columns("MarkID"), dstData.Tables("MarkPhase").Columns("MarkID"), False)
            dstData.Relations.Add("MarkPhaseLot", dstData.Tables("MarkPhase").Columns("ContractMarkPhaseID"), dstData.Tables("MarkPhaseLot").Columns("ContractMarkPhaseID"), False)
            dstData.Relations.Add("MarkPhaseLotItem", dstData.Tables("MarkPhaseLot").Columns("ContractMarkPhaseLotID"), dstData.Tables("MarkPhaseLotItem").Columns("ContractMarkPhaseLotID"), False)
            dstData.Relations.Add("MarkPhaseLotItemPurchaseOrder", dstData.Tables("MarkPhaseLotItem").Columns("ContractMarkPhaseLotItemID"), dstData.Tables("MarkPhaseLotItemPurchaseOrder").Columns("ContractMarkPhaseLotItemID"), False)

            Return dstData
        End Function

        Public Function GetMarkStatusForTekla(ByVal ContractListingID As Integer, ByVal ListingType As Byte, ByVal GUIDXML As String) As DataSet
            Dim objDatabase As New Database("p_tekla_get_mark_status", Me.ConnectString, True, False, True)
            objDatabase.Add("@ContractListingID", ContractListingID)
            objDatabase.Add("@ListingTypeID", CInt(ListingType))
            objDatabase.Add("@XML", GUIDXML)
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        Public Function GetMarkStatusForTekla(ByVal Contract As String, ByVal ListingType As Byte, ByVal GUIDXML As String) As DataSet
            Dim objDatabase As New Database("p_tekla_get_mark_status", Me.ConnectString, True, False, True)
            objDatabase.Add("@Contract", Contract)
            objDatabase.Add("@ListingTypeID", CInt(ListingType))
            objDatabase.Add("@XML", GUIDXML)
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        ''' <summary>
        ''' Every argument is sent, including the optional ones at their defaults (0 and ""). The
        ''' assembly mark GUID is passed as a string, not a Guid. The scalar result is ignored.
        ''' </summary>
        Public Sub BatchUpdate(ByVal pintMarkID As Integer, _
                        ByVal pintCreateProductionWorkOrder As Integer, _
                        ByVal pblnUpdateMarkChildren As Boolean, _
                        ByVal pstrNotes As String, _
                        ByVal pblnAppendNotes As Boolean, _
                        ByVal pstrPaintFinish As String, _
                        ByVal pintContractMarkPhaseLotID As Integer, _
                        ByVal newContractBundleID As Integer, _
                        Optional ByVal executionClassId As Integer = 0, _
                        Optional ByVal transactionID As String = "", _
                        Optional ByVal existingContractBundleID As Integer = 0, _
                        Optional ByVal assemblyMarkGUID As String = "")


            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_batchupdate", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintMarkID)
            objDatabase.Add("@CreateProductionWorkOrder", pintCreateProductionWorkOrder)
            objDatabase.Add("@UpdateMarkChildren", pblnUpdateMarkChildren)
            objDatabase.Add("@Notes", pstrNotes)
            objDatabase.Add("@AppendNotes", pblnAppendNotes)
            objDatabase.Add("@PaintFinish", pstrPaintFinish)
            objDatabase.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
            objDatabase.Add("@NewContractBundleID", newContractBundleID)
            objDatabase.Add("@ExecutionClassId", executionClassId)
            objDatabase.Add("@TransactionID", transactionID)
            objDatabase.Add("@ExistingContractBundleID", existingContractBundleID)
            objDatabase.Add("@AssemblyMarkGUID", assemblyMarkGUID)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

    End Class

    ''' <summary>
    ''' Mark item object: registers four table aliases, for the item and its revision each with a
    ''' _Meta partner, and the item procedures. Its Update wraps and unwraps the first row's Notes
    ''' around the save.
    ''' </summary>
    Public Class ContractMarkItem
        Inherits BaseBusinessObject

#Region " Class Declarations "

        Private m_MarkItemGUID As New System.Guid
        Private m_RecalculateUnits As Boolean = True


        Public Property MarkItemGUID() As System.Guid
            Get
                Return m_MarkItemGUID
            End Get
            Set(ByVal Value As System.Guid)
                m_MarkItemGUID = Value
            End Set
        End Property

        Public Property RecalculateUnits() As Boolean
            Get
                Return m_RecalculateUnits
            End Get
            Set(ByVal Value As Boolean)
                m_RecalculateUnits = Value
            End Set
        End Property

#End Region

#Region " Contructor "

        ''' <summary>
        ''' Only four aliases are set here; TableAlias5 and TableAlias6 are not assigned by this
        ''' constructor.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ContractMarkItem"
            TableAlias2 = "ContractMarkItem_Meta"
            TableAlias3 = "ContractRevision"
            TableAlias4 = "ContractRevision_Meta"
            TableAliasSearch = "ContractMarkItem"
            StoredProcInsert = "p_obj_contract_detailedlisting_markitem_insert"
            StoredProcUpdate = "p_obj_contract_detailedlisting_markitem_update"
            StoredProcDelete = "p_obj_contract_detailedlisting_markitem_delete"
            StoredProcDeleteByID = "p_obj_contract_detailedlisting_markitem_deletebyid"
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_detailedlisting_markitem_getbyid"
        End Sub

#End Region
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet

            If StoredProcGetByID = "" Then
                Throw New Exception("This object does not support GetByID functionality")
            End If
            If strRunAsUser = "" Then strRunAsUser = UserName

            'Get the data
            Dim objDatabase As New Database(Me.StoredProcGetByID, Me.ConnectString, True, False, True)
            objDatabase.Add("@username", strRunAsUser)
            objDatabase.Add("@id", tintEntityID)

            If m_MarkItemGUID <> System.Guid.Empty Then
                objDatabase.Add("@MarkItemGUID", m_MarkItemGUID)
            End If

            If tblnCancelRecentlyUsed Then
                objDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

            'Set the name
            dstData.DataSetName = Me.TableAlias1 & "Object"

            'Rename the tables using the aliases
            Me.RenameDataTables(dstData)

            'Return the data
            Return dstData

        End Function
        Public Function GetByIDWithNull() As DataSet
            Dim strStoredProcGetByID As String
            strStoredProcGetByID = "p_obj_contract_detailedlisting_markitem_getall"

            'Get the data
            Dim objDatabase As New Database(strStoredProcGetByID, Me.ConnectString, True, False, True)

            Dim dstData As DataSet = objDatabase.Execute(Database.ResultType.DataSet, False, True)

            'Return the data
            Return dstData

        End Function
        ''' <summary>
        ''' tobjDataSet is declared as Object, so Tables and GetXml are resolved at run time. Only
        ''' row 0 of the first table has its Notes wrapped in "|~" markers before the save and
        ''' unwrapped afterwards; other rows are sent as they are. Example: Notes "abc" is sent as
        ''' "|~abc|~" and reads "abc" again after the call.
        ''' </summary>
        Public Overrides Sub Update(ByVal tobjDataSet As Object)

            'Make sure the object has an update stored procedure
            If StoredProcUpdate = "" Then
                Throw New Exception("This object does not support update functionality")
            End If

            'We need to make sure ascii and utf-8 characters are not confused
            If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                tobjDataSet.Tables(0).Rows(0).Item("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0).Item("Notes") & "|~"
            End If


            Try

                'Strip out metadata tables 
                Dim objMyDataSet As DataSet
                ' CType on a reference type does not copy the object, so StripMetadata changes the
                ' caller's own DataSet and those changes remain after Update returns. A
                ' non-DataSet argument fails here, after the notes were wrapped; the Finally block
                ' still removes the markers.
                objMyDataSet = CType(tobjDataSet, DataSet)
                StripMetadata(objMyDataSet)
                tobjDataSet = objMyDataSet

                'Update the item
                Dim objDatabase As New Database(Me.StoredProcUpdate, Me.ConnectString, True, False, True)
                objDatabase.Add("@UserName", Me.UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml)
                ' Sends the RecalculateUnits property, which is True unless the caller changed it.
                objDatabase.Add("@RecalculateUnits", m_RecalculateUnits)
                objDatabase.Execute(Database.ResultType.Scalar, False, True)

            Catch ex As Exception
                Throw ex
            Finally
                ' Saved or not, the markers are removed again. This leaves the caller's dataset with
                ' plain notes, so a later save does not wrap them twice ("|~|~abc|~|~").
                If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                    tobjDataSet.Tables(0).Rows(0).Item("Notes") = tobjDataSet.Tables(0).Rows(0).Item("Notes").ToString.Replace("|~", "")
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Looks up by contract item id rather than by mark item id, and returns the procedure's
        ''' dataset unchanged.
        ''' </summary>
        Public Function GetExistingMarkItem(ByVal pintContractItemID As Integer) As DataSet
            'Get the data
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_markitem_check_exists", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractItemID", pintContractItemID)
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Function

        Public Function GetContractItems(ByVal pintContractListingID As Integer, ByVal pintItemTypeID As Int16) As DataSet

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_get_contractitems", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintContractListingID)
            objDatabase.Add("@ItemTypeID", CInt(pintItemTypeID))
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Function

        ''' <summary>
        ''' Takes the same parameters as GetContractItems but calls a different procedure, so the
        ''' two can differ only in what the database returns.
        ''' </summary>
        Public Function GetContractItemsProdCon(ByVal pintContractListingID As Integer, ByVal pintItemTypeID As Int16) As DataSet

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_get_contractitems_prodcon", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintContractListingID)
            objDatabase.Add("@ItemTypeID", CInt(pintItemTypeID))
            Return objDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Function

        Public Sub HoldMarkItem(ByVal pintMarkItemID As Integer, ByVal pstrNotes As String, Optional ByVal pintContratItemID As Integer = -1)
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_markitem_hold", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintMarkItemID)
            objDatabase.Add("@OnHoldNotes", pstrNotes)
            objDatabase.Add("@ContractItemID", pintContratItemID)
            objDatabase.Execute(Database.ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Counterpart of HoldMarkItem: sends only the user and the mark item id; the DataSet
        ''' result is discarded.
        ''' </summary>
        Public Sub UnHoldMarkItem(ByVal pintMarkItemID As Integer)

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_markitem_unhold", Me.ConnectString, True, False, True)

            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintMarkItemID)
            objDatabase.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        Public Function BlackFlagMarkItem(ByVal ContractListingID As Integer, ByVal MarkItemGUIDS As DataSet) As Boolean
            Dim objDatabase As New Database("p_obj_contract_detailedlisting_mark_blackflag", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractListingID", ContractListingID)
            objDatabase.Add("@ListingType", 3)
            objDatabase.Add("@GUIDXML", MarkItemGUIDS.GetXml())
            Return Not objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        Public Sub BatchUpdate(ByVal pobjDataSet As DataSet, _
                                     ByVal pIgnoreForProcurement As Byte, _
                                     ByVal pBatckFlush As Integer, _
                                     ByVal pCreateProductionWorkOrder As Integer, _
                                     ByVal pApplyToAllMarkItems As Byte, _
                                     ByVal pstrNotes As String, _
                                     ByVal pblnAppendNotes As Boolean, _
                                     ByVal pstrPaintFinish As String, _
                                     ByVal newContractBundleID As Integer)

            Dim objDatabase As New Database("p_obj_contract_detailedlisting_markitem_batchupdate", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Add("@IgnoreForProcurement", CInt(pIgnoreForProcurement))
            objDatabase.Add("@BackFlush", pBatckFlush)
            objDatabase.Add("@CreateProductionWorkOrder", pCreateProductionWorkOrder)
            objDatabase.Add("@ApplyToAllMarkItems", CInt(pApplyToAllMarkItems))
            objDatabase.Add("@Notes", pstrNotes)
            objDatabase.Add("@AppendNotes", pblnAppendNotes)
            objDatabase.Add("@PaintFinish", pstrPaintFinish)
            objDatabase.Add("@NewContractBundleID", newContractBundleID)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

    End Class

    ''' <summary>
    ''' Read-only configuration: StoredProcGetByID is the only procedure name set, and the insert,
    ''' update, delete and search names are empty strings.
    ''' </summary>
    Public Class ContractItem
        Inherits BaseBusinessObject

#Region " Contructor "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ContractItem"
            TableAlias2 = "ContractItem_Meta"
            TableAliasSearch = ""
            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcDeleteByID = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_detailedlisting_contractitem_getbyid"
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Sequence lot object: only the update and get-by-id procedures are named, and updates go
    ''' through UpdateEx, which also needs the contract listing id.
    ''' </summary>
    Public Class ContractSequenceLott
        Inherits BaseBusinessObject

#Region " Contructor "

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ContractSequenceLott"
            TableAlias2 = "ContractSequenceLott_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = "ContractSequenceLott"
            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_contract_sequencelott_updateex"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_contract_sequencelott_getbyid"
        End Sub

#End Region

        ''' <summary>
        ''' Unlike ContractMarkItem.Update, an empty update procedure makes this return quietly
        ''' instead of throwing. tobjDataSet is late-bound, so any object with a GetXml method is
        ''' accepted, and no metadata stripping is done before the XML is built.
        ''' </summary>
        Public Sub UpdateEx(ByVal tobjDataSet As Object, ByVal tintContractListingID As Integer)

            'Make sure the object has an update stored procedure
            If StoredProcUpdate = "" Then
                Exit Sub 'Some objects contain ContractXXX_Meta tables but have not yet had table aliases assigned
            End If

            'Update the object
            Dim objDatabase As New Database(Me.StoredProcUpdate, Me.ConnectString, True, False, True)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@ContractListingID", tintContractListingID)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

    End Class


End Namespace
