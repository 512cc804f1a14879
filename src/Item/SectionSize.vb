' Configures the base business object for section sizes with a main table, a meta table and stored
' procedures for insert, update, delete, search and fetch by ID.
Namespace Item
Public Class SectionSize
    Inherits Base.BaseBusinessObject


    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "SectionSize"
        TableAlias2 = "SectionSize_Meta"
        TableAliasSearch = "SectionSize"
        StoredProcInsert = "p_obj_SectionSize_insert"
        StoredProcUpdate = "p_obj_SectionSize_update"
        StoredProcDelete = "p_obj_SectionSize_delete"
        StoredProcSearch = "p_obj_SectionSize_search"
        StoredProcGetByID = "p_obj_SectionSize_getbyid"
    End Sub

End Class
End Namespace
