' Sales order lines are saved through the inherited stored-procedure mapping, and extra procedures
' handle pricing lookups and contract milestones. GetItemCustomer sends an item ID, customer ID
' and exchange rate and names the result. GetContractMilestones lists a contract's milestones as
' returned. InsertContractMilestoneSchedule links an order to a milestone schedule with a value
' and returns the procedure's scalar.
Option Strict Off

Imports System.Data


Namespace Customers

    Public Class SalesOrderItem
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "SalesOrderItem"
            Me.TableAlias2 = "SalesOrderItem_Meta"
            ' Aliases three to ten and the search alias are cleared, so only the line table and
            ' its metadata are named.
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""
            Me.TableAlias5 = ""
            Me.TableAlias6 = ""
            Me.TableAlias7 = ""
            Me.TableAlias8 = ""
            Me.TableAlias9 = ""
            Me.TableAlias10 = ""

            Me.TableAliasSearch = ""

            Me.StoredProcInsert = "p_obj_salesorderitem_insert"
            Me.StoredProcUpdate = "p_obj_salesorderitem_update"
            Me.StoredProcDelete = "p_obj_salesorderitem_delete"
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_salesorderitem_getbyid"
            Me.StoredProcDeleteByID = "p_obj_salesorderitem_deletebyid"
        End Sub

        ''' <summary>
        ''' Overridable, so a subclass can replace the lookup; the exchange rate is passed through
        ''' unchanged as a Double.
        ''' </summary>
        Public Overridable Function GetItemCustomer(ByVal tintItemID As Integer, ByVal tintCustomerID As Integer, ByVal pExchangeRate As Double) As System.Data.DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As System.Data.DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesorder_getitemcustomer", Me.ConnectString, True, False)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", tintItemID)
            objDatabase.Add("@CustomerID", tintCustomerID)
            objDatabase.Add("@ExchangeRate", pExchangeRate)

            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)
            ' DataSetName and the first table's name are fixed, so callers, and any XML written
            ' with GetXml (which uses DataSetName as its root element), see ItemCustomerObject and
            ' ItemCustomer instead of the defaults Execute leaves.
            objDataSet.DataSetName = "ItemCustomerObject"
            objDataSet.Tables(0).TableName = "ItemCustomer"

            Return objDataSet

        End Function

        Public Function GetContractMilestones(pContractID As Integer) As DataSet
            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As System.Data.DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_contract_select_milestone", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@ContractID", pContractID)
            ' Tables are returned as Execute named them; nothing is renamed.
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            Return objDataSet
        End Function

        Public Function InsertContractMilestoneSchedule(pSalesOrderID As Integer, pContractInvoiceScheduleID As Integer, pActualUnitPrice As Double) As Integer
            Dim objDatabase As VelveTra.Support.Database
            Dim intID As Integer

            objDatabase = New VelveTra.Support.Database("p_obj_sales_order_item_contract_invoice_schedule", ConnectString, True, False)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@SalesOrderID", pSalesOrderID)
            objDatabase.Add("@ContractInvoiceScheduleID", pContractInvoiceScheduleID)
            ' The price argument goes to the procedure under the name @ActualInvoiceValue.
            objDatabase.Add("@ActualInvoiceValue", pActualUnitPrice)

            ' Converted to Integer at run time under Option Strict Off and returned; a non-numeric
            ' result raises a cast error.
            intID = objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)

            Return intID

        End Function

    End Class

End Namespace
