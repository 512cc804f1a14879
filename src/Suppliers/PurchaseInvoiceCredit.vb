' Configures a purchase-invoice-credit business object over credit and credit-item tables and adds
' two lookups for picking what can be credited. SearchCreditableInvoices finds invoices for a
' supplier and facility, and SearchCreditableInvoicesItems finds invoice items for a credit, with
' optional filters. No search procedure is registered, so these two methods carry their own
' procedure names.
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PurchaseInvoiceCredit
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        'Set up table aliases
        Me.TableAlias1 = "PurchaseInvoiceCredit"
        Me.TableAlias2 = "PurchaseInvoiceCredit_Meta"
        Me.TableAlias3 = "PurchaseInvoiceCreditItem"
        Me.TableAlias4 = "PurchaseInvoiceCreditItem_Meta"
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAliasSearch = "PurchaseInvoiceCredit"

        ' Setup the stored procedures
        Me.StoredProcInsert = "p_obj_purchaseinvoicecredit_insert"
        Me.StoredProcUpdate = "p_obj_purchaseinvoicecredit_update"
        Me.StoredProcDelete = "p_obj_purchaseinvoicecredit_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_purchaseinvoicecredit_getbyid"
        Me.StoredProcImport = ""
        Me.StoredProcExport = ""
        Me.StoredProcDeleteByID = "p_obj_purchaseinvoicecredit_deletebyid"

    End Sub

    ''' <summary>
    ''' Supplier and facility are always sent, even when zero; only the first returned table is
    ''' renamed, to PurchaseInvoice.
    ''' </summary>
    Public Function SearchCreditableInvoices(ByVal iSupplierID As Integer, ByVal iFacilityID As Integer) As System.Data.DataSet

        Dim objOnzeDatabase As VelveTra.Support.Database
        Dim objResultsDataset As DataSet

        objOnzeDatabase = New VelveTra.Support.Database("p_obj_purchaseinvoicecredit_getinvoices", ConnectString, True, False, True)

        objOnzeDatabase.Add("@username", UserName)
        objOnzeDatabase.Add("@SupplierID", iSupplierID)
        objOnzeDatabase.Add("@FacilityID", iFacilityID)

        objResultsDataset = objOnzeDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        objResultsDataset.Tables(0).TableName = "PurchaseInvoice"

        SearchCreditableInvoices = objResultsDataset

    End Function

    Public Function SearchCreditableInvoicesItems(ByVal iRows As Integer, ByVal iCreditID As Integer, ByVal iSupplierID As Integer, ByVal iFacilityID As Integer,
    ByVal iContractID As Integer, ByVal iInvoiceID As Integer, ByVal iItemID As Integer, ByVal iSectionTypeID As Integer,
    ByVal sSectionSize As String, ByVal sItemName As String) As System.Data.DataSet

        Dim objOnzeDatabase As VelveTra.Support.Database
        Dim objResultsDataset As DataSet

        objOnzeDatabase = New VelveTra.Support.Database("p_obj_purchaseinvoicecredit_invoiceitem_search", ConnectString, True, False, True)

        objOnzeDatabase.Add("@username", UserName)
        objOnzeDatabase.Add("@rows", iRows)
        objOnzeDatabase.Add("@SupplierID", iSupplierID)
        objOnzeDatabase.Add("@FacilityID", iFacilityID)
        objOnzeDatabase.Add("@PurchaseInvoiceCreditID", iCreditID)

        ' A numeric filter counts as set only when above zero, so 0 or a negative ID means no
        ' filter.
        If iContractID > 0 Then objOnzeDatabase.Add("@p1", iContractID)
        If iInvoiceID > 0 Then objOnzeDatabase.Add("@p2", iInvoiceID)
        If iItemID > 0 Then objOnzeDatabase.Add("@p3", iItemID)
        If iSectionTypeID > 0 Then objOnzeDatabase.Add("@p4", iSectionTypeID)
        ' Text filters are skipped when null, empty or only whitespace, but a kept value is sent
        ' untrimmed: "   " is dropped, while " 10x5 " goes out with its spaces.
        If Not String.IsNullOrEmpty(sSectionSize) AndAlso Not String.IsNullOrEmpty(sSectionSize.Trim) Then objOnzeDatabase.Add("@p5", sSectionSize)
        If Not String.IsNullOrEmpty(sItemName) AndAlso Not String.IsNullOrEmpty(sItemName.Trim) Then objOnzeDatabase.Add("@p6", sItemName)

        objResultsDataset = objOnzeDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
        objResultsDataset.Tables(0).TableName = "PurchaseInvoiceItem"

        SearchCreditableInvoicesItems = objResultsDataset

    End Function

End Class
End Namespace
