' Sales orders are read through stored procedures for their lines and e-mail details, and a
' contract is checked for unprofitable bars. Each method builds a new Database command, adds the
' user name first and runs it. For data sets, tables are named by position so callers can address
' them as EMailDetails, SalesOrderItem and so on.
Option Strict Off

Namespace Customers

    Public Class SalesOrder
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "SalesOrder"
            Me.TableAlias2 = "SalesOrder_Meta"
            Me.TableAlias3 = "SalesOrderItem"
            Me.TableAlias4 = "SalesOrderItem_Meta"
            Me.TableAlias5 = "Inventory"

            Me.TableAliasSearch = "SalesOrder"

            Me.StoredProcInsert = "p_obj_SalesOrder_insert"
            Me.StoredProcUpdate = "p_obj_SalesOrder_update"
            Me.StoredProcDelete = "p_obj_SalesOrder_delete"
            Me.StoredProcSearch = "p_obj_SalesOrder_search"
            Me.StoredProcGetByID = "p_obj_SalesOrder_getbyid"
            Me.StoredProcDeleteByID = "p_obj_Salesorder_deletebyid"

        End Sub

        Public Function GetEMailDetails(intOrderId As Integer) As DataSet

            ' The procedure is named for purchasing yet takes the sales order ID; only its first
            ' result table is renamed.
            Dim pobjDTree As New VelveTra.Support.Database("p_obj_Purchasing_GetEMailDetails", ConnectString, True, False)
            Dim objDS As DataSet

            pobjDTree.Add("@UserName", UserName)
            pobjDTree.Add("@SalesOrderID", intOrderId)

            objDS = pobjDTree.Execute(VelveTra.Support.Database.ResultType.DataSet)
            objDS.Tables(0).TableName = "EMailDetails"

            Return objDS

        End Function

        Public Function CheckUnprofitableBars(intContractID As Integer) As Integer
            Dim objDatabase As VelveTra.Support.Database

            objDatabase = New VelveTra.Support.Database("p_obj_sales_order_check_unprofitable_bars", ConnectString, True, False)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@ContractID", intContractID)
            ' Execute's scalar is converted to Integer at run time under Option Strict Off, so a
            ' non-numeric result raises a cast error.
            Return objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar)
        End Function

        Public Function GetSalesOrderLines(ByVal pSalesOrderID As Integer) As DataSet

            Dim objDatabase As VelveTra.Support.Database
            Dim objDataSet As DataSet

            objDatabase = New VelveTra.Support.Database("p_obj_salesorder_getlines", Me.ConnectString, True, False)
            objDatabase.Add("@UserName", Me.UserName)
            objDatabase.Add("@SalesOrderID", pSalesOrderID)
            objDataSet = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)

            ' Both renames need at least two result tables; unlike the delivery version of this
            ' call, no @UndeliveredOnly flag is sent, so the procedure's default applies.
            objDataSet.Tables(0).TableName = "SalesOrderItem"
            objDataSet.Tables(1).TableName = "SalesOrderItem_Meta"

            Return objDataSet

        End Function

    End Class

End Namespace
