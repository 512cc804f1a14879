' Configures inventory transfers and their lines on the base business object and adds a lookup of
' a contract's site location. The four user-field overrides point TableAlias1 at InventoryTransfer
' for the base call and then restore ItemInventoryTransfer, so the swap is visible only while the
' base method runs.
Namespace Item
Public Class ItemTransfer
    Inherits Base.BaseBusinessObject


    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemInventoryTransfer"
        TableAlias2 = "ItemInventoryTransfer_Meta"
        TableAlias3 = "ItemInventoryTransferLine"
        TableAlias4 = "ItemInventoryTransferLine_Meta"
        TableAlias5 = ""
        TableAlias6 = ""
        TableAliasSearch = "ItemInventoryTransfer"

        StoredProcInsert = "p_obj_iteminventorytransfer_insert"
        StoredProcUpdate = "p_obj_iteminventorytransfer_update"
        StoredProcDelete = "p_obj_iteminventorytransfer_delete"
        StoredProcSearch = "p_obj_iteminventorytransfer_search"
        StoredProcGetByID = "p_obj_iteminventorytransfer_getbyid"
        StoredProcDeleteByID = "p_obj_iteminventorytransfer_deletebyid"
    End Sub

    ''' <summary>
    ''' Passes the three IDs unchanged, without the user name, and converts the procedure's scalar
    ''' result to Integer.
    ''' </summary>
    Public Function GetContractLocation(ByVal pintContractMarkPhaseLotID As Integer, pintContractMarkPhaseLotItemID As Integer, pintItemReservationID As Integer) As Integer
        Dim mdbDatabase As New Support.Database("p_obj_contract_getsitelocation", MyBase.ConnectString, True)
        mdbDatabase.Add("@ContractMarkPhaseLotID", pintContractMarkPhaseLotID)
        mdbDatabase.Add("@ContractMarkPhaseLotItemID", pintContractMarkPhaseLotItemID)
        mdbDatabase.Add("@ItemReservationID", pintItemReservationID)

        GetContractLocation = mdbDatabase.Execute(Support.Database.ResultType.Scalar)
    End Function

    Public Overrides Function GetUserFieldData(pIntID As Integer) As DataSet
        TableAlias1 = "InventoryTransfer"
        ' Assigning to the function name does not return, so the next line still runs and restores
        ' the alias before the function ends.
        GetUserFieldData = MyBase.GetUserFieldData(pIntID)
        TableAlias1 = "ItemInventoryTransfer"
    End Function

    Public Overrides Function GetUserFields() As System.Data.DataSet
        TableAlias1 = "InventoryTransfer"
        GetUserFields = MyBase.GetUserFields
        TableAlias1 = "ItemInventoryTransfer"
    End Function
    Public Overrides Sub UpdateUserFieldData(tintEntityID As Integer, objDataSet As Data.DataSet)
        TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        TableAlias1 = "ItemInventoryTransfer"
    End Sub

    Public Overrides Sub UpdateUserFields(objDataSet As DataSet)
        ' Same swap-and-restore as the other user-field members; TableAlias1 is one shared field,
        ' so the restore must follow the base call.
        TableAlias1 = "InventoryTransfer"
        MyBase.UpdateUserFields(objDataSet)
        TableAlias1 = "ItemInventoryTransfer"
    End Sub
End Class
End Namespace
