' Binds the generic base business object to inventory adjustments by naming their header and line
' tables and the stored procedures the base class calls for insert, update, delete, search and
' fetch. The four user-field overrides point TableAlias1 at InventoryTransfer before delegating,
' so user-defined fields are read and written under that alias. The two update overrides then set
' it back to ItemInventoryAdjustment.
Namespace Item
Public Class ItemAdjustment
    Inherits Base.BaseBusinessObject

    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemInventoryAdjustment"
        TableAlias2 = "ItemInventoryAdjustment_Meta"
        TableAlias3 = "ItemInventoryAdjustmentItem"
        TableAlias4 = "ItemInventoryAdjustmentItem_Meta"
        TableAlias5 = ""
        TableAlias6 = ""
        TableAliasSearch = "ItemInventoryAdjustment"

        StoredProcInsert = "p_obj_iteminventoryadjustment_insert"
        StoredProcUpdate = "p_obj_iteminventoryadjustment_update"
        StoredProcDelete = "p_obj_iteminventoryadjustment_delete"
        StoredProcSearch = "p_obj_iteminventoryadjustment_search"
        StoredProcGetByID = "p_obj_iteminventoryadjustment_getbyid"
    End Sub

    Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
        TableAlias1 = "InventoryTransfer"
        GetUserFieldData = MyBase.GetUserFieldData(pIntID)
    End Function

    Public Overrides Function GetUserFields() As System.Data.DataSet
        TableAlias1 = "InventoryTransfer"
        GetUserFields = MyBase.GetUserFields
    End Function
    Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As Data.DataSet)
        TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        ' Puts back the constructor's value of the shared TableAlias1 field once the base call has
        ' finished using the InventoryTransfer alias.
        TableAlias1 = "ItemInventoryAdjustment"
    End Sub

    Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
        TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFields(objDataSet)
        TableAlias1 = "ItemInventoryAdjustment"
    End Sub
End Class
End Namespace
