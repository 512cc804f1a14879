' Configures a purchase-invoice business object and adds calls that link goods receipts and
' additions to an invoice and read them back. Every method builds a VelveTra.Support.Database for
' one named stored procedure, always passes the current UserName, adds its own parameters and
' executes it. Optional filters such as the facility or contract IDs are added only when they
' carry a value, so otherwise the procedure receives no such parameter. Read methods rename the
' returned DataSet or its tables so callers can address them by name.
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PurchaseInvoice
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        'Set up table aliases
        Me.TableAlias1 = "PurchaseInvoice"
        Me.TableAlias2 = "PurchaseInvoice_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAliasSearch = "PurchaseInvoice"

        ' Setup the stored procedures
        Me.StoredProcInsert = "p_obj_purchaseinvoice_insert"
        Me.StoredProcUpdate = "p_obj_purchaseinvoice_update"
        Me.StoredProcDelete = "p_obj_purchaseinvoice_delete"
        Me.StoredProcSearch = "p_obj_purchaseinvoice_search"
        Me.StoredProcGetByID = "p_obj_purchaseinvoice_getbyid"
        Me.StoredProcImport = ""
        Me.StoredProcExport = ""
        Me.StoredProcDeleteByID = "p_obj_purchaseinvoice_deletebyid"

    End Sub

    ''' <summary>
    ''' Sends many receipt lines in one call: the table is placed in a new DataSet and serialized
    ''' with GetXml, so the procedure receives one XML document. A DataTable can belong to only one
    ''' DataSet, so passing a table that already sits in another DataSet makes Tables.Add throw.
    ''' </summary>
    Public Sub AddReceipt(ReceiptLinesToAdd As DataTable)
        Dim objReceiptsDataset As New DataSet
        objReceiptsDataset.Tables.Add(ReceiptLinesToAdd)
        ' Renaming the table makes each row appear as a ReceiptLines element in the XML; the
        ' caller's table is renamed too, because it is the same object.
        objReceiptsDataset.Tables(0).TableName = "ReceiptLines"

        Dim objDatabaseActions As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_add_receipts", ConnectString, True, False, True)
        objDatabaseActions.Add("@username", UserName)
        objDatabaseActions.Add("@xml", objReceiptsDataset.GetXml)
        objReceiptsDataset = objDatabaseActions.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Single-line form of the same procedure: one transaction line ID and quantity are sent as
    ''' parameters instead of XML.
    ''' </summary>
    Public Sub AddReceipt(pTransactionLineID As Integer, pQty As Double, pPurchaseInvoiceID As Integer, ContractIDs As String)

        Dim objDatabaseActions As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_add_receipts", ConnectString, True, False, True)
        objDatabaseActions.Add("@username", UserName)
        objDatabaseActions.Add("@id", pTransactionLineID)
        objDatabaseActions.Add("@qty", pQty)
        objDatabaseActions.Add("@PurchaseInvoiceID", pPurchaseInvoiceID)

        'Allow the contractIDs to be null (just in case)
        If Not String.IsNullOrEmpty(ContractIDs) Then
            objDatabaseActions.Add("@ContractID", ContractIDs)
        End If

        Dim objResults As System.Data.DataSet = objDatabaseActions.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Function GetPurchaseInvoiceItems(ByVal pintPurchaseInvoiceID As Integer) As System.Data.DataSet

        Dim objARM As New VelveTra.Support.Database("p_obj_purchaseinvoice_getitems", ConnectString, True, False, True)
        Dim objResults As DataSet

        'Add the parameters for the stored proc
        objARM.Add("@username", UserName)
        objARM.Add("@PurchaseInvoiceID", pintPurchaseInvoiceID)
        objResults = objARM.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        ' The procedure must return at least two result sets: the first is named
        ' PurchaseInvoiceItem and the second PurchaseInvoiceCredit; with only one, Tables(1)
        ' throws.
        objResults.DataSetName = "PurchaseInvoiceItem"
        objResults.Tables(0).TableName = "PurchaseInvoiceItem"
        objResults.Tables(1).TableName = "PurchaseInvoiceCredit"

        GetPurchaseInvoiceItems = objResults

    End Function

    Public Function GetReceipt(pintSupplierID As Integer, Optional pintFacilityID As Integer = 0) As System.Data.DataSet
        Dim objARM As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_get_receipts", ConnectString, True, False, True)
        Dim objResults As DataSet

        'Add the parameters for the stored proc
        objARM.Add("@username", UserName)
        objARM.Add("@id", pintSupplierID)
        ' The default of 0, or any negative ID, omits @FacilityID, so receipts are not narrowed to
        ' a facility; for example GetReceipt(12) sends only @username and @id.
        If pintFacilityID > 0 Then
            objARM.Add("@FacilityID", pintFacilityID)
        End If

        objResults = objARM.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        objResults.DataSetName = "Receipts"

        GetReceipt = objResults
    End Function

    Public Function GetPurchaseInvoiceAdditions(ByVal pintSupplierID As Integer, ByVal pintFacilityID As Integer) As System.Data.DataSet
        Dim objARM As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_get_additions", ConnectString, True, False, True)
        Dim objResults As DataSet

        'Add the parameters for the stored proc
        objARM.Add("@username", UserName)
        objARM.Add("@id", pintSupplierID)
        If pintFacilityID > 0 Then
            objARM.Add("@FacilityID", pintFacilityID)
        End If
        objResults = objARM.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        objResults.DataSetName = "Addition"

        GetPurchaseInvoiceAdditions = objResults

    End Function

    Public Sub AddAddition(ByVal pAdditionID As Integer, ByVal pPurchaseInvoiceID As Integer, quantity As Double, ContractIDs As String)
        Dim objDatabaseActions As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_add_additions", ConnectString, True, False, True)
        objDatabaseActions.Add("@username", UserName)
        objDatabaseActions.Add("@id", pAdditionID)
        objDatabaseActions.Add("@qty", quantity)
        objDatabaseActions.Add("@PurchaseInvoiceID", pPurchaseInvoiceID)
        'Allow the contractIDs to be null (just in case)
        If Not String.IsNullOrEmpty(ContractIDs) Then
            objDatabaseActions.Add("@ContractID", ContractIDs)
        End If


        Dim objResults As System.Data.DataSet = objDatabaseActions.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
    End Sub


End Class
End Namespace
