Imports VelveTra.Support
Namespace ContractManagement
''' <summary>
''' Change order statuses, set up by aliases and procedure names only. Both delete and delete-by-ID
''' procedures are assigned, with delete set last.
''' </summary>
Public Class ChangeOrderStatus
    Inherits VelveTra.Base.BaseBusinessObject

#Region "New"
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ChangeOrderStatus" 'aka alias 1
        TableAlias2 = "ChangeOrderStatus_Meta" 'aka alias 2  
        TableAliasSearch = "ChangeOrderStatus"
        StoredProcInsert = "p_obj_contract_changeorderstatus_insert" ' Sub = insert
        StoredProcUpdate = "p_obj_contract_changeorderstatus_update" ' Sub = update / if this is empty then insert statement is if no update
        StoredProcSearch = "p_obj_contract_changeorderstatus_search" ' Sub = Search
        StoredProcGetByID = "p_obj_contract_changeorderstatus_getbyid" ' Function = select by ID
        StoredProcDeleteByID = "p_obj_contract_changeorderstatus_deletebyid"
        StoredProcDelete = "p_obj_contract_changeorderstatus_delete"
    End Sub

#End Region

End Class
End Namespace
