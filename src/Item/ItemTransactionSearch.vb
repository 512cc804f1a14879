' Configures a search-and-fetch view of inventory transactions: it sets search, fetch and
' delete-by-ID procedures but no insert, update or delete procedures, and searches under its own
' alias.
Namespace Item
Public Class ItemTransactionSearch
    Inherits Base.BaseBusinessObject

    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "InventoryTransaction"
        TableAlias2 = "InventoryTransaction_Meta"
        TableAliasSearch = "InventoryTransactionSearch"
        StoredProcDeleteByID = "p_obj_iteminventorytransaction_deletebyid"

        StoredProcSearch = "p_obj_iteminventorytrans_search"

        StoredProcGetByID = "p_obj_Item_getbyid"

    End Sub

End Class
End Namespace
