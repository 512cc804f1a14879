' Represents a single receipt line, configured with only its own table and metadata aliases and a
' blank search procedure. Its GetByID overload builds a receipt line from an order line rather
' than loading a saved receipt item. The two searches list receivable order lines for a supplier.
' They return Nothing without touching the database when the supplier ID is 0.
Imports System.Data.SqlClient

Namespace Suppliers

  Public Class PurchaseOrderReceiptItem
    Inherits Base.BaseBusinessObject

#Region " Constructor "

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString)

      TableAlias1 = "PurchaseOrderReceiptItem"
      TableAlias2 = "PurchaseOrderReceiptItem_Meta"
      TableAlias3 = ""
      TableAlias4 = ""
      TableAlias5 = ""
      TableAlias6 = ""
      TableAlias7 = ""
      TableAlias8 = ""
      TableAlias9 = ""
      TableAlias10 = ""
      TableAliasSearch = ""
      StoredProcInsert = "p_obj_purchaseorderreceiptitem_insert"
      StoredProcUpdate = "p_obj_purchaseorderreceiptitem_update"
      StoredProcDelete = "p_obj_purchaseorderreceiptitem_delete"
      StoredProcSearch = ""
      StoredProcGetByID = "p_obj_purchaseorderreceiptitem_getbyid"
    End Sub

#End Region

#Region " Public Funtions "

    ''' <summary>
    ''' Prefills a receipt line from order line tintOrderLineID and names the result
    ''' PurchaseOrderReceiptItemObject before RenameDataTables.
    ''' </summary>
    Public Overloads Function GetByID(ByVal tintOrderLineID As Integer _
                            , dummy As Integer, Optional tblnCancelRecentlyUsed As Boolean = False) As DataSet

      Dim tobjDatabase As New Support.Database("p_obj_purchaseorderreceipt_prefillfromorder", ConnectString, True, False, True)
      Dim tobjDataSet As DataSet

      tobjDatabase.Add("@username", UserName)
      tobjDatabase.Add("@PurchaseOrderItemID", tintOrderLineID)
      tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

      tobjDataSet.DataSetName = TableAlias1 & "Object"

      RenameDataTables(tobjDataSet)

      Return tobjDataSet
    End Function

    Public Function SearchReceiptitems(ByVal rows As Integer _
                                                   , ByVal supplierID As Integer _
                                                   , ByVal Ordername As String _
                                                   , ByVal OrderID As Integer _
                                                   , ByVal itemID As Integer _
                                                   , ByVal OrderDesc As String _
                                                   , ByVal Supplierref As String _
                                                   , ByVal fromdate As Date _
                                                   , ByVal todate As Date _
                                                   , ByVal orderitemname As String _
                                                   , ByVal OrderItemDesc As String _
                                                   , ByVal SectionType As Integer _
                                                   , ByVal SectionSize As String _
                                                   , Optional FacilityID As Integer = 0 _
                                                   , Optional ReceiptDate As Object = Nothing _
                                                   ) As DataSet
      If rows = 0 Then rows = 1000
      ' A supplier ID of 0 returns Nothing before any database work, so callers must handle a null
      ' result.
      If supplierID = 0 Then Return Nothing

      Dim tobjDatabase As New Support.Database("p_obj_purchaseorderitem_receiving_search", ConnectString, True, False, True)
      Dim tobjDataSet As DataSet

      tobjDatabase.Add("@username", UserName)
      ' The filters go positionally as @p1 to @p10 and are always sent, so empty strings and zero
      ' IDs reach the procedure as given.
      tobjDatabase.Add("@id", supplierID)
      tobjDatabase.Add("@name", Ordername)
      tobjDatabase.Add("@p1", OrderID)
      tobjDatabase.Add("@p2", itemID)
      tobjDatabase.Add("@p3", OrderDesc)
      tobjDatabase.Add("@p4", Supplierref)
      tobjDatabase.Add("@p5", fromdate)
      tobjDatabase.Add("@p6", todate)
      tobjDatabase.Add("@p7", orderitemname)
      tobjDatabase.Add("@p8", OrderItemDesc)
      tobjDatabase.Add("@p9", SectionType)
      tobjDatabase.Add("@p10", SectionSize)
      ' Facility is sent only when positive.
      If FacilityID > 0 Then tobjDatabase.Add("@p11", FacilityID)
      ' ReceiptDate is an Object, so it is sent only when it holds a boxed Date. Nothing, or a
      ' value of any other type such as a string, leaves @p12 out.
      If ReceiptDate IsNot Nothing AndAlso ReceiptDate.GetType = GetType(Date) Then tobjDatabase.Add("@p12", ReceiptDate)
      tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

      tobjDataSet.DataSetName = "PurchaseordersItems"

      Return tobjDataSet
    End Function
    ''' <summary>
    ''' Runs the same procedure as PurchaseOrderReceipt.GetSupplierPOList, but adds a facility
    ''' filter whenever facilityID is nonzero and names the result PurchaseordersItems.
    ''' </summary>
    Public Function SearchReceivabletitems(ByVal supplierID As Integer, _
                                           Optional facilityID As Integer = 0) As DataSet

      If supplierID = 0 Then Return Nothing
      Dim tobjDatabase As New Support.Database("p_obj_purchaseorder_getpobysupplier", ConnectString, True, False, True)
      Dim tobjDataSet As DataSet

      tobjDatabase.Add("@username", UserName)
      tobjDatabase.Add("@SupplierID", supplierID)
      If facilityID <> 0 Then
        tobjDatabase.Add("@FacilityID", facilityID)
      End If
      tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

      tobjDataSet.DataSetName = "PurchaseordersItems"

      Return tobjDataSet
    End Function

#End Region

#Region " Private Functions "

#End Region
  End Class
End Namespace
