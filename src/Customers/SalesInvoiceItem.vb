' Invoice item lines are saved through the inherited stored-procedure mapping, and an invoice's
' contract marks are written in one call by passing a DataSet as XML.
Option Strict Off

Namespace Customers

    Public Class SalesInvoiceItem
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "SalesInvoiceItem"
            Me.TableAlias2 = "SalesInvoiceItem_Meta"

            Me.TableAliasSearch = "SalesInvoiceItem"

            Me.StoredProcInsert = "p_obj_SalesInvoiceItem_insert"
            Me.StoredProcUpdate = "p_obj_SalesInvoiceItem_update"
            Me.StoredProcDelete = "p_obj_SalesInvoiceItem_delete"
            ' No search procedure is named, only those for saving, deleting and loading by ID.
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_SalesInvoiceItem_getbyid"
            Me.StoredProcDeleteByID = "p_obj_SalesInvoiceItem_deletebyid"
        End Sub

        Public Sub InsertMarks(pXML As DataSet, ByVal pSalesInvoiceID As Integer)

            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_salesinvoice_insertcontractmarks", ConnectString, True, False)

            objDatabase.Add("@UserName", UserName)
            ' The whole DataSet goes as one XML string, and the scalar result is discarded, so the
            ' caller gets no count or ID back.
            objDatabase.Add("@XML", pXML.GetXml)
            objDatabase.Add("@SalesInvoiceID", pSalesInvoiceID)

            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)

        End Sub
    End Class

End Namespace
