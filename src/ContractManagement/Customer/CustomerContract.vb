' Maps the customer contract business object onto its contract and contract-phase tables and their
' meta tables. It also names the insert, update, delete, search, get-by-id and delete-by-id
' procedures; the class declares no other members.
Imports VelveTra.Base


Namespace ContractManagement.Customer


    Public Class CustomerContract
        Inherits VelveTra.Base.BaseBusinessObject

        ''' <summary>
        ''' Aliases 5 and 6 are cleared, so only the four contract and phase tables are named.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "Contract"
            TableAlias2 = "Contract_Meta"
            TableAlias3 = "ContractPhase"
            TableAlias4 = "ContractPhase_Meta"
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = "Contract"
            StoredProcInsert = "p_obj_customer_contract_insert"
            StoredProcUpdate = "p_obj_customer_contract_update"
            StoredProcDelete = "p_obj_customer_contract_delete"
            StoredProcSearch = "p_obj_customer_contract_search"
            StoredProcGetByID = "p_obj_customer_contract_getbyid"
            StoredProcDeleteByID = "p_obj_customer_contract_deletebyid"
        End Sub

    End Class

End Namespace
