' Configures the base business object for regions with main and meta tables, the standard stored
' procedures, and import, export and delete-by-ID procedures. No region-specific behaviour is
' added.
Namespace Item
Public Class Region
    Inherits Base.BaseBusinessObject


    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "Region"
        TableAlias2 = "Region_Meta"
        TableAliasSearch = "Region"
        StoredProcInsert = "p_obj_Region_insert"
        StoredProcUpdate = "p_obj_Region_update"
        StoredProcDelete = "p_obj_Region_delete"
        StoredProcSearch = "p_obj_Region_search"
        StoredProcGetByID = "p_obj_Region_getbyid"
        StoredProcImport = "p_obj_Region_import"
        StoredProcExport = "p_obj_Region_export"
        StoredProcDeleteByID = "p_obj_region_deletebyid"
    End Sub

End Class
End Namespace
