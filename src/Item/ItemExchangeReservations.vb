' Sets up the inventory exchange business object for the base class and redirects its user-field
' calls. The constructor assigns the exchange and exchange-item aliases and their stored
' procedures. Each user-field override sets TableAlias1 to InventoryTransfer before handing over
' to the base implementation.
Imports VelveTra.Support
Imports System.Data
Imports System.Data.OleDb

Namespace Item

    Public Class ItemExchangeReservations
        Inherits Base.BaseBusinessObject

        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            'Objects own alias should be set in TableAlias1
            'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

            TableAlias1 = "ItemInventoryExchange"
            TableAlias2 = "ItemInventoryExchange_Meta"
            TableAlias3 = "ItemInventoryExchangeItem"
            TableAlias4 = "ItemInventoryExchangeItem_Meta"
            TableAlias5 = ""
            TableAlias6 = ""
            ' Unlike TableAlias1, the search alias points at the exchange item table.
            TableAliasSearch = "ItemInventoryExchangeItem"
            StoredProcInsert = "p_obj_ItemInventoryExchange_insert"
            StoredProcUpdate = "p_obj_ItemInventoryExchange_update"
            StoredProcDelete = "p_obj_ItemInventoryExchange_delete"
            StoredProcSearch = "p_obj_ItemInventoryExchange_search"
            StoredProcGetByID = "p_obj_ItemInventoryExchange_getbyid"
        End Sub

        ''' <summary>
        ''' The base lookup runs with InventoryTransfer as TableAlias1.
        ''' </summary>
        Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
            Me.TableAlias1 = "InventoryTransfer"
            Return MyBase.GetUserFieldData(pIntID)
        End Function

        Public Overrides Function GetUserFields() As DataSet
            Me.TableAlias1 = "InventoryTransfer"
            Return MyBase.GetUserFields()
        End Function

        ''' <summary>
        ''' The update overrides put ItemInventoryExchange back once the base call returns.
        ''' </summary>
        Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As DataSet)
            Me.TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            Me.TableAlias1 = "ItemInventoryExchange"
        End Sub

        Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
            Me.TableAlias1 = "InventoryTransfer"
            MyBase.UpdateUserFields(objDataSet)
            Me.TableAlias1 = "ItemInventoryExchange"
        End Sub
    End Class

End Namespace
