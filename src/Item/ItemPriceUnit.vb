' Configures the base business object for item price units, naming the main and meta tables and
' the stored procedures for the standard operations plus export and import.
Namespace Item
Public Class ItemPriceUnit
    Inherits Base.BaseBusinessObject

    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemPriceUnit"
        TableAlias2 = "ItemPriceUnit_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAliasSearch = "ItemPriceUnit"
        StoredProcInsert = "p_obj_ItemPriceUnit_insert"
        StoredProcUpdate = "p_obj_ItemPriceUnit_update"
        StoredProcDelete = "p_obj_ItemPriceUnit_delete"
        StoredProcSearch = "p_obj_itempriceunit_search"
        StoredProcGetByID = "p_obj_ItemPriceUnit_getbyid"
        StoredProcDeleteByID = "p_obj_ItemPriceUnit_deletebyid"
        ' Unlike most of the classes alongside it, this one also sets export and import procedure
        ' names.
        StoredProcExport = "p_obj_ItemPriceUnit_Export"
        StoredProcImport = "p_obj_ItemPriceUnit_Import"
    End Sub

End Class
End Namespace
