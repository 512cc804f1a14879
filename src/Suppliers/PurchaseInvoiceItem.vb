' Configures a purchase-invoice-item business object and adds two delete calls: one removes a
' single item by its ID, the other removes the items described by a DataSet, sent as XML with the
' current user name.
Imports System.Data.SqlClient

Namespace Suppliers
Public Class PurchaseInvoiceItem
    Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        'Set up table aliases
        Me.TableAlias1 = "PurchaseInvoiceItem"
        Me.TableAlias2 = "PurchaseInvoiceItem_Meta"
        Me.TableAlias3 = ""
        Me.TableAlias4 = ""
        Me.TableAlias5 = ""
        Me.TableAlias6 = ""
        Me.TableAliasSearch = "PurchaseInvoiceItem"

        ' Setup the stored procedures
        Me.StoredProcInsert = "p_obj_purchaseinvoiceitem_insert"
        Me.StoredProcUpdate = "p_obj_purchaseinvoiceitem_update"
        Me.StoredProcDelete = "p_obj_purchaseinvoiceitem_delete"
        Me.StoredProcSearch = ""
        Me.StoredProcGetByID = "p_obj_purchaseinvoiceitem_getbyid"
        Me.StoredProcImport = ""
        Me.StoredProcExport = ""
        Me.StoredProcDeleteByID = "p_obj_purchaseinvoiceitem_deletebyid"

    End Sub

    ''' <summary>
    ''' Calls the same procedure registered as StoredProcDeleteByID, passing the user name and item
    ''' ID; the returned value is not used.
    ''' </summary>
    Public Sub DeletePurchaseInvoiceItemByID(ByVal pintPurchaseInvoiceItemID As Integer)

        Dim objResults As System.Data.DataSet

        Dim objDatabaseActions As New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_deletebyid", ConnectString, True, False, True)
        objDatabaseActions.Add("@username", UserName)
        objDatabaseActions.Add("@id", pintPurchaseInvoiceItemID)
        objResults = objDatabaseActions.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Calls the procedure registered as StoredProcDelete with the whole DataSet serialized by
    ''' GetXml, so the procedure works from the DataSet's XML rather than from an ID.
    ''' </summary>
    Public Sub DeletePurchaseInvoiceItem(ByVal pobjDataset As System.Data.DataSet)

        Dim objStruMISDatabase As VelveTra.Support.Database

        objStruMISDatabase = New VelveTra.Support.Database("p_obj_purchaseinvoiceitem_delete", ConnectString, True, False, True)
        objStruMISDatabase.Add("@username", UserName)
        objStruMISDatabase.Add("@XML", pobjDataset.GetXml)
        objStruMISDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

    End Sub

End Class
End Namespace
