' Manages purchase orders through the shared business-object base, either against the database via
' stored procedures or, when WebServiceMode is on, through the web client's PurchaseOrder object,
' created and disposed per call. Both constructors run Setup, which registers the table aliases
' and procedure names used by inherited operations and by Insert and Update here. Item operations
' trim a caller's DataSet to the key columns a procedure needs and send it as XML, changing that
' DataSet in place. GetByID links items to additions by RelationKey under the name held in
' relationName, and Insert and Update pass PurchaseOrderAuthorisationGUID only once it has been
' set.
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PurchaseOrder
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        Setup()
    End Sub

    ''' <summary>
    ''' Takes a web service URL and authentication token for the base class; both constructors call
    ''' Setup, so aliases and procedure names are set whichever one is used.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, ByVal strumisWebServiceUrl As String, ByVal authenticationToken As String)
        MyBase.New(tstrUserName, tstrConnectString, strumisWebServiceUrl, authenticationToken)
        Setup()
    End Sub

    Private Sub Setup()
        'Set up table aliases
        Me.TableAlias1 = "PurchaseOrder"
        Me.TableAlias2 = "PurchaseOrder_Meta"
        Me.TableAlias3 = "PurchaseOrderItem"
        Me.TableAlias4 = "PurchaseOrderItem_Meta"
        ' Aliases 5 and 6 name the Addition tables that GetByID relates to PurchaseOrderItem.
        Me.TableAlias5 = "Addition"
        Me.TableAlias6 = "Addition_Meta"
        Me.TableAliasSearch = "PurchaseOrder"

        'Setup stored procedures
        Me.StoredProcInsert = "p_obj_PurchaseOrder_insert"
        Me.StoredProcUpdate = "p_obj_PurchaseOrder_update"
        Me.StoredProcDelete = "p_obj_PurchaseOrder_delete"
        Me.StoredProcSearch = "p_obj_PurchaseOrder_search"
        Me.StoredProcGetByID = "p_obj_PurchaseOrder_getbyid"
        Me.StoredProcDeleteByID = "p_obj_purchaseorder_deletebyid"
    End Sub

    Public Function GetContractOrders(pSupplierID As Integer, pContractID As Integer) As DataSet
        Dim objOnzeDatabase As Support.Database
        Dim objContractOrdersResultsDataset As DataSet

        objOnzeDatabase = New Support.Database("p_obj_purchaseorder_getcontractorders", ConnectString, True, False, True)
        objOnzeDatabase.Add("@UserName", UserName)
        objOnzeDatabase.Add("@SupplierID", pSupplierID)
        objOnzeDatabase.Add("@ContractID", pContractID)

        objContractOrdersResultsDataset = objOnzeDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        objContractOrdersResultsDataset.Tables(0).TableName = "ContractOrders"

        GetContractOrders = objContractOrdersResultsDataset
    End Function

    Public Function GetEMailDetails(ByVal intOrderId As Integer) As DataSet
        Dim objOnzeDatabase As Support.Database
        Dim objEMailDetailsResultsDataset As DataSet

        objOnzeDatabase = New Support.Database("p_obj_Purchasing_GetEMailDetails", ConnectString, True, False, True)
        objOnzeDatabase.Add("@UserName", UserName)
        objOnzeDatabase.Add("@PurchaseOrderID", intOrderId)

        objEMailDetailsResultsDataset = objOnzeDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        objEMailDetailsResultsDataset.Tables(0).TableName = "EMailDetails"

        GetEMailDetails = objEMailDetailsResultsDataset
    End Function

    ''' <summary>
    ''' Trims the caller's first table to PurchaseOrderItemID only, then asks the procedure to move
    ''' those items to PurchaseOrderID, with CopyUserFields sent as a flag. The removal changes the
    ''' caller's DataSet itself, so its other columns are gone afterwards.
    ''' </summary>
    Public Sub MovePurchaseOrderItems(ByRef SelectedRows As System.Data.DataSet, PurchaseOrderID As Integer, CopyUserFields As Boolean)
        Dim AllowedColumns As String() = {"PurchaseOrderItemID"}

        ' Constraints are cleared first because Columns.Remove throws when a column is part of a
        ' unique or foreign-key constraint.
        SelectedRows.Tables(0).Constraints.Clear()
        ' Looping over a clone's columns lets columns be removed from the real table without
        ' changing the collection being enumerated, which would throw.
        For Each objColumn As System.Data.DataColumn In SelectedRows.Tables(0).Clone.Columns
            If Not AllowedColumns.Contains(objColumn.ColumnName) Then
                SelectedRows.Tables(0).Columns.Remove(objColumn.ColumnName)
            End If
        Next

        Dim objDatabaseActions As Support.Database
        objDatabaseActions = New Support.Database("p_obj_purchaseorder_move_purchaseorderitems", ConnectString, True, False, True)
        objDatabaseActions.Add("@UserName", UserName)
        objDatabaseActions.Add("@XML", SelectedRows.GetXml)
        objDatabaseActions.Add("@PurchaseOrderID", PurchaseOrderID)
        objDatabaseActions.Add("@CopyUserFields", CopyUserFields)

        objDatabaseActions.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Same trimming as MovePurchaseOrderItems but also keeps ItemInventoryTrackingGuidID; a table
    ''' with PurchaseOrderItemID, Qty and ItemInventoryTrackingGuidID is sent with Qty dropped. The
    ''' first result table is renamed OutstandingPurchaseOrderItems.
    ''' </summary>
    Public Function GetOutstandingPurchaseOrderItems(ByRef SelectedRows As System.Data.DataSet) As DataSet
        Dim AllowedColumns As String() = {"PurchaseOrderItemID", "ItemInventoryTrackingGuidID"}

        SelectedRows.Tables(0).Constraints.Clear()
        For Each objColumn As System.Data.DataColumn In SelectedRows.Tables(0).Clone.Columns
            If Not AllowedColumns.Contains(objColumn.ColumnName) Then
                SelectedRows.Tables(0).Columns.Remove(objColumn.ColumnName)
            End If
        Next

        Dim objDatabaseActions As Support.Database
        Dim objResultsDataset As DataSet
        objDatabaseActions = New Support.Database("p_obj_purchaseorder_get_outstanding_purchaseorderitems", ConnectString, True, False, True)
        objDatabaseActions.Add("@UserName", UserName)
        objDatabaseActions.Add("@XML", SelectedRows.GetXml)

        objResultsDataset = objDatabaseActions.Execute(Support.Database.ResultType.DataSet, False, True)

        objResultsDataset.Tables(0).TableName = "OutstandingPurchaseOrderItems"

        'Return the resultset
        Return objResultsDataset
    End Function

    Public Sub CancelPurchaseOrderItems(ByRef SelectedRows As System.Data.DataSet)
        ' Picks rows that have a reservation whose type is not 0 or 5; rows with no reservation,
        ' or type 0 or 5, stay and are cancelled.
        Dim objDataRows() As System.Data.DataRow = SelectedRows.Tables(0).Select("ItemReservationID Is Not Null And ReservationType Not In(0,5)")

        'Don't attempt to cancel items which are reserved or allocated as these cant get deleted
        For Each objDataRow As DataRow In objDataRows
            objDataRow.Delete()
        Next

        ' These three columns must exist, since Remove throws on an unknown name; they are dropped
        ' so the XML carries only the remaining columns.
        SelectedRows.Tables(0).Columns.Remove("ItemReservationID")
        SelectedRows.Tables(0).Columns.Remove("ReservationType")
        SelectedRows.Tables(0).Columns.Remove("NestingResultAllocationID")
        ' AcceptChanges turns the Delete marks into real removals, so Rows.Count below counts only
        ' rows to cancel: of three rows where one has ReservationType 2, two remain; if every row
        ' was reserved the count is 0 and no call is made.
        SelectedRows.AcceptChanges()

        If SelectedRows.Tables(0).Rows.Count > 0 Then
            Dim objDatabaseActions As Support.Database
            objDatabaseActions = New Support.Database("p_obj_purchaseorder_cancel_purchaseorderitems", ConnectString, True, False, True)
            objDatabaseActions.Add("@UserName", UserName)
            objDatabaseActions.Add("@XML", SelectedRows.GetXml)

            objDatabaseActions.Execute(Support.Database.ResultType.Scalar, False, True)
        End If
    End Sub

    Public Overrides Function Search(tarrParameters() As Object) As DataSet
        Dim objSearchResults As System.Data.DataSet

        ' In web-service mode a web client object is created for this call only and disposed by
        ' Using; otherwise the base database search runs.
        If WebServiceMode Then
            Using objPurchaseOrder As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                objSearchResults = objPurchaseOrder.Search(tarrParameters)
            End Using
        Else
            objSearchResults = MyBase.Search(tarrParameters)
        End If

        Return objSearchResults
    End Function

    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim objResultsDataset As DataSet
        Dim objMainTable As DataColumn()
        Dim objChildTable As DataColumn()

        ' Either source must return tables named PurchaseOrderItem and Addition, each with a
        ' RelationKey column, or the lines below throw.
        If WebServiceMode Then
            Using objPurchaseOrder As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                objResultsDataset = objPurchaseOrder.GetById(tintEntityID)
            End Using
        Else
            objResultsDataset = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
        End If

        'Add the item and additions item relationship
        ReDim objMainTable(-1)
        ReDim objChildTable(-1)

        objMainTable = {objResultsDataset.Tables("PurchaseOrderItem").Columns("RelationKey")}
        objChildTable = {objResultsDataset.Tables("Addition").Columns("RelationKey")}

        ' This Relations.Add overload also creates constraints, so RelationKey must be unique
        ' within PurchaseOrderItem and every non-null Addition RelationKey must match an item, or
        ' the call throws. Callers can then reach an item's additions through the relation name
        ' held in relationName.
        objResultsDataset.Relations.Add(mRelationName, objMainTable, objChildTable)

        GetByID = objResultsDataset
    End Function

    Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer

        ' Web-service mode hands the DataSet to the web client as is; otherwise the base insert
        ' runs.
        If WebServiceMode Then
            Using webBusObj = New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                Insert = webBusObj.Insert(tobjDataSet)
            End Using
        Else
            Insert = MyBase.Insert(tobjDataSet)
        End If

    End Function

    Public Overloads Function Insert(ByVal tobjDataSet As DataSet, modifyValues As Integer, SourceUserFieldPurchaseOrderID As Integer) As Integer
        If WebServiceMode Then
            Using webBusObj = New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                Insert = webBusObj.Insert(tobjDataSet)
            End Using
        Else
            If StoredProcInsert = "" Then
                Throw New Exception("This object does not support insert functionality")
            End If

            'Notes is restricted to 255 chars, so it is wrapped in markers to allow longer text
            If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                tobjDataSet.Tables(0).Rows(0)("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0)("Notes") & "|~"
            End If

            ' Spaces are removed from every column name in every table, e.g. "Order Qty" becomes
            ' "OrderQty", so GetXml writes element names without spaces; the renames stay on the
            ' caller's DataSet.
            For Each dt As DataTable In tobjDataSet.Tables
                For Each dc As DataColumn In dt.Columns
                    'Remove all spaces from column names (caused when we xmllise by Sql)
                    dc.ColumnName = dc.ColumnName.Replace(" ", "")
                Next
            Next

            ' StripMetadata runs after the Notes wrap and the renames and before GetXml, so the
            ' XML is built from the already altered DataSet.
            StripMetadata(tobjDataSet)

            Dim spec As New VelveTra.Support.Database(StoredProcInsert, ConnectString, True, False, True)
            spec.Add("@UserName", UserName)
            spec.Add("@XML", tobjDataSet.GetXml)
            spec.Add("@ModifyValues", modifyValues)
            ' A source order ID of 0 or less leaves the parameter off.
            If SourceUserFieldPurchaseOrderID > 0 Then
                spec.Add("@SourceUserFieldPurchaseOrderID", SourceUserFieldPurchaseOrderID)
            End If

            ' The authorisation GUID is sent only after a caller has set the property to a
            ' non-empty value; it stays set on this object for later Insert and Update calls.
            If Not PurchaseOrderAuthorisationGUID = String.Empty Then
                spec.Add("@PurchaseOrderAuthorisationGUID", PurchaseOrderAuthorisationGUID)
            End If
            ' The procedure's scalar result becomes the return value; CInt throws if it cannot be
            ' converted to Integer.
            Insert = CInt(spec.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True))
        End If

    End Function


    ''' <summary>
    ''' Shadows hides the base Update instead of overriding it, so a call through a
    ''' BaseBusinessObject reference runs the base version and skips the web-service branch and
    ''' Notes handling here.
    ''' </summary>
    Public Shadows Sub Update(ByVal tobjDataSet As DataSet)

        If WebServiceMode Then
            Using webBusiObj = New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                ' The web client needs the order ID, read from the first PurchaseOrder row, so
                ' that table must exist with at least one row.
                Call webBusiObj.Update(CInt(tobjDataSet.Tables("PurchaseOrder").Rows(0)("PurchaseOrderID")), tobjDataSet)
            End Using
        Else
            'Make sure that the user has specified a component to update
            If StoredProcUpdate = "" Then
                Throw New System.Exception("This object does not support update functionality")
            End If

            'Notes is restricted to 255 chars, so it is wrapped in markers to allow longer text
            If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                tobjDataSet.Tables(0).Rows(0)("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0)("Notes") & "|~"
            End If

            ' Try/Finally makes the marker removal run even when stripping or the procedure call
            ' throws; the exception still reaches the caller.
            Try
                'Remove all the metadata components of the dataset
                StripMetadata(tobjDataSet)

                Dim spec As New VelveTra.Support.Database(StoredProcUpdate, ConnectString, True, False, True)
                spec.Add("@UserName", UserName)
                spec.Add("@XML", tobjDataSet.GetXml)

                If Not PurchaseOrderAuthorisationGUID = String.Empty Then
                    spec.Add("@PurchaseOrderAuthorisationGUID", PurchaseOrderAuthorisationGUID)
                End If

                Call spec.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

            Finally
                'Remove the notes markers again
                If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                    ' Saved or not, the markers are stripped, so a later save with the same DataSet
                    ' does not wrap Notes twice. Replace also removes any |~ the text itself held.
                    tobjDataSet.Tables(0).Rows(0)("Notes") = tobjDataSet.Tables(0).Rows(0)("Notes").ToString.Replace("|~", "")
                End If
            End Try
        End If

    End Sub

    Public Overrides Sub Delete(ByVal dataSet As Object)
        If WebServiceMode Then
            ' Web-service mode reads the ID from the first PurchaseOrder row and hands off to the
            ' Integer overload; DirectCast throws if the argument is not a DataSet.
            Me.Delete(CInt(DirectCast(dataSet, DataSet).Tables("PurchaseOrder").Rows(0)("PurchaseOrderID")))
        Else
            MyBase.Delete(dataSet)
        End If
    End Sub

    Public Overrides Sub Delete(ByVal entityId As Integer)
        If WebServiceMode Then
            Using webBusinessObject As New BrivoRixWebClient.Purchasing.PurchaseOrder(StrumisWebServiceUrl, UserName, AuthenticationToken)
                webBusinessObject.Delete(entityId)
            End Using
        Else
            MyBase.Delete(entityId)
        End If
    End Sub

    ''' <summary>
    ''' No user name is sent; the GUID and authoriser ID select the order. The procedure must return
    ''' four result sets, named in order PurchaseOrder, PurchaseOrderItem, UserCostCodeLimit and
    ''' Authorisers.
    ''' </summary>
    Public Function GetByGuid(ByVal purchaseOrderGuid As String, AuthoriserUserID As Integer) As DataSet
        'This is used to display a purchase order to be authorised by the user

        Dim objDatabaseActions As VelveTra.Support.Database
        Dim objResultsDataset As DataSet

        objDatabaseActions = New VelveTra.Support.Database("p_obj_purchaseorder_getbyguid", ConnectString, True, False, True)
        objDatabaseActions.Add("@PurchaseOrderAuthorisationGUID", purchaseOrderGuid)
        objDatabaseActions.Add("@AuthoriserUserID", AuthoriserUserID)

        objResultsDataset = objDatabaseActions.Execute(Support.Database.ResultType.DataSet, False, True)
        objResultsDataset.Tables(0).TableName = "PurchaseOrder"
        objResultsDataset.Tables(1).TableName = "PurchaseOrderItem"
        objResultsDataset.Tables(2).TableName = "UserCostCodeLimit"
        objResultsDataset.Tables(3).TableName = "Authorisers"

        'Return the resultset
        GetByGuid = objResultsDataset
    End Function

    ''' <summary>
    ''' Sends the GUID, order ID and authoriser ID to the request procedure; the returned DataSet is
    ''' not read.
    ''' </summary>
    Public Sub RequestAuthorisation(ByVal purchaseOrderGuid As String, PurchaseOrderID As Integer, AuthoriserUserID As Integer)
        Dim objDatabaseActions As VelveTra.Support.Database

        objDatabaseActions = New VelveTra.Support.Database("p_obj_purchaseorder_requestauthorisation", ConnectString, True, False, True)
        objDatabaseActions.Add("@PurchaseOrderAuthorisationGUID", purchaseOrderGuid)
        objDatabaseActions.Add("@PurchaseOrderID", PurchaseOrderID)
        objDatabaseActions.Add("@UserID", AuthoriserUserID)

        Dim objResults As System.Data.DataSet = objDatabaseActions.Execute(Support.Database.ResultType.DataSet, False, True)

    End Sub

    ''' <summary>
    ''' Returns the procedure's tables as they come back, without renaming, for the given order
    ''' only.
    ''' </summary>
    Public Function AuthoriseList(ByVal purchaseOrderId As Integer) As DataSet
        Dim objDatabaseActions As VelveTra.Support.Database
        Dim objResultsDataset As DataSet

        objDatabaseActions = New VelveTra.Support.Database("p_obj_purchaseorder_authoriselist", ConnectString, True, False, True)
        objDatabaseActions.Add("@PurchaseOrderID", purchaseOrderId)

        objResultsDataset = objDatabaseActions.Execute(Support.Database.ResultType.DataSet, False, True)

        'Return the resultset
        AuthoriseList = objResultsDataset

    End Function

#Region "Properties"
    ''' <summary>
    ''' Name given to the item-to-addition relation in GetByID; set relationName before calling
    ''' GetByID to use another name.
    ''' </summary>
    Private mRelationName As String = "Addition"
    Public Property relationName() As String
        Set(ByVal value As String)
            mRelationName = value
        End Set
        Get
            Return mRelationName
        End Get
    End Property

    Private mPurchaseOrderAuthorisationGUID As String = String.Empty
    Public Property PurchaseOrderAuthorisationGUID() As String
        Set(ByVal value As String)
            mPurchaseOrderAuthorisationGUID = value
        End Set
        Get
            Return mPurchaseOrderAuthorisationGUID
        End Get
    End Property

#End Region

End Class
End Namespace
