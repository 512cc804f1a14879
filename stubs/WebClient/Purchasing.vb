' Stand-in for the application's web API server and its sign-in: not the real web API client.
' PurchaseOrder keeps its records as BaseClasses.Entity describes, with PurchaseOrderItem and Addition
' tables that always hold the RelationKey column that PurchaseOrder.GetByID relates them on. Lines
' with no ID (or one below 1) get the next PurchaseOrderItemID and ItemInventoryTrackingGuidID; an
' empty RelationKey takes the line's ID and an empty ExcessLineCreated is False. The PurchaseOrderItem_
' members work on the lines of the stored purchase order whose PurchaseOrderID the given one holds.
Namespace Purchasing
    Public Class PurchaseOrder
        Inherits BaseClasses.Entity

        Private Const Line As String = "PurchaseOrderItem", LineId As String = "PurchaseOrderItemID"

        Public Sub New(url As String, userName As String, token As String)
            MyBase.New("PurchaseOrder", url, userName, token)
        End Sub

        Protected Overrides Function Keep(id As Integer, data As DataSet) As DataSet
            Dim copy = MyBase.Keep(id, data)
            If Not copy.Tables.Contains(Line) Then copy.Tables.Add(Line)
            If Not copy.Tables.Contains("Addition") Then copy.Tables.Add("Addition")
            FillLines(copy.Tables(Line))
            If Not copy.Tables("Addition").Columns.Contains("RelationKey") Then copy.Tables("Addition").Columns.Add("RelationKey", copy.Tables(Line).Columns("RelationKey").DataType)
            Return copy
        End Function

        ''' <summary>Gives new lines their IDs and fills the columns PurchaseOrderItem.vb reads back.</summary>
        Private Sub FillLines(table As DataTable)
            For Each column In {LineId, "ItemInventoryTrackingGuidID", "RelationKey"}
                If Not table.Columns.Contains(column) Then table.Columns.Add(column, GetType(Integer))
            Next
            If Not table.Columns.Contains("ExcessLineCreated") Then table.Columns.Add("ExcessLineCreated", GetType(Boolean))
            For Each row As DataRow In table.Rows
                If IsDBNull(row(LineId)) OrElse CInt(row(LineId)) < 1 Then row(LineId) = NextId(Line)
                If IsDBNull(row("ItemInventoryTrackingGuidID")) OrElse CInt(row("ItemInventoryTrackingGuidID")) < 1 Then row("ItemInventoryTrackingGuidID") = NextId("ItemInventoryTracking")
                If IsDBNull(row("RelationKey")) Then row("RelationKey") = row(LineId)
                If IsDBNull(row("ExcessLineCreated")) Then row("ExcessLineCreated") = False
            Next
        End Sub

        Private Function Order(purchaseOrder As DataSet) As DataSet
            Return Stored(CInt(purchaseOrder.Tables("PurchaseOrder").Rows(0)("PurchaseOrderID")))
        End Function

        Private Shared Function Matching(table As DataTable, column As String, value As Object) As List(Of DataRow)
            Return table.Rows.Cast(Of DataRow).Where(Function(r) r(column).ToString() = value.ToString()).ToList()
        End Function

        Public Function PurchaseOrderItem_GetByID(id As Integer, purchaseOrder As DataSet) As DataSet
            SyncLock Gate
                Dim lines = Order(purchaseOrder).Tables(Line)
                Dim rows = Matching(lines, LineId, id)
                If rows.Count = 0 Then Throw New KeyNotFoundException("Web API stand-in: no purchase order line with ID " & id & " at " & Url & ".")
                Dim result As New DataSet()
                result.Tables.Add(lines.Clone())
                rows.ForEach(Sub(r) result.Tables(0).ImportRow(r))
                Return result
            End SyncLock
        End Function

        ''' <summary>Adds the item's lines (and additions) to the stored order; returns the first line's ID.</summary>
        Public Function PurchaseOrderItem_Insert(item As DataSet, purchaseOrder As DataSet) As Integer
            SyncLock Gate
                Dim stored = Order(purchaseOrder)
                Dim lines = item.Tables(Line).Copy()
                If Not lines.Columns.Contains("PurchaseOrderID") Then lines.Columns.Add("PurchaseOrderID", GetType(Integer))
                For Each row As DataRow In lines.Rows
                    row("PurchaseOrderID") = stored.Tables("PurchaseOrder").Rows(0)("PurchaseOrderID")
                Next
                FillLines(lines)
                stored.Tables(Line).Merge(lines, False, MissingSchemaAction.Add)
                If item.Tables.Contains("Addition") Then stored.Tables("Addition").Merge(item.Tables("Addition"), False, MissingSchemaAction.Add)
                Return CInt(lines.Rows(0)(LineId))
            End SyncLock
        End Function

        Public Sub PruchaseOrderItem_Update(item As DataSet, purchaseOrder As DataSet)
            SyncLock Gate
                Dim lines = Order(purchaseOrder).Tables(Line)
                For Each row As DataRow In item.Tables(Line).Rows
                    Dim targets = Matching(lines, LineId, row(LineId))
                    If targets.Count = 0 Then Throw New KeyNotFoundException("Web API stand-in: no purchase order line with ID " & row(LineId).ToString() & " at " & Url & ".")
                    For Each column As DataColumn In row.Table.Columns
                        If Not lines.Columns.Contains(column.ColumnName) Then lines.Columns.Add(column.ColumnName, column.DataType)
                        targets.ForEach(Sub(t) t(column.ColumnName) = row(column))
                    Next
                Next
            End SyncLock
        End Sub

        ''' <summary>Removes the item's lines and the additions related to them.</summary>
        Public Sub PurchaseOrderItem_Delete(item As DataSet, purchaseOrder As DataSet)
            SyncLock Gate
                Dim stored = Order(purchaseOrder)
                For Each row As DataRow In item.Tables(Line).Rows
                    For Each target In Matching(stored.Tables(Line), LineId, row(LineId))
                        For Each addition In Matching(stored.Tables("Addition"), "RelationKey", target("RelationKey"))
                            stored.Tables("Addition").Rows.Remove(addition)
                        Next
                        stored.Tables(Line).Rows.Remove(target)
                    Next
                Next
            End SyncLock
        End Sub
    End Class
End Namespace
