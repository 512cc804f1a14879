' Configures the generic base business object for item classifications with a main table, its meta
' table, and the stored procedures for insert, update, delete, search, fetch by ID and delete by
' ID.
Namespace Item
Public Class ItemClassification
    Inherits Base.BaseBusinessObject

    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemClassification"
        TableAlias2 = "ItemClassification_Meta"
        TableAliasSearch = "ItemClassification"
        StoredProcInsert = "p_obj_itemclassification_insert"
        StoredProcUpdate = "p_obj_itemclassification_update"
        StoredProcDelete = "p_obj_itemclassification_delete"
        StoredProcSearch = "p_obj_itemclassification_search"
        StoredProcGetByID = "p_obj_itemclassification_getbyid"
        StoredProcDeleteByID = "p_obj_itemclassification_deletebyid"
    End Sub


End Class
End Namespace
