' Configures the base business object for extra groups: four table aliases cover groups, their
' member extras and the metadata for each, and the constructor names the stored procedures the
' base class uses for insert, update, delete, search, get-by-ID, delete-by-ID, import and export.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
Public Class ExtraGroup
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ExtraGroup"
        TableAlias2 = "ExtraGroup_Meta"
        TableAlias3 = "ExtraGroupExtra"
        TableAlias4 = "ExtraGroupExtra_Meta"
        TableAliasSearch = "ExtraGroup"

        'MUST HAVE THIS
        StoredProcInsert = "p_obj_extragroup_insert"
        StoredProcUpdate = "p_obj_extragroup_update"
        StoredProcDelete = "p_obj_extragroup_delete"
        StoredProcSearch = "p_obj_extragroup_search"
        StoredProcGetByID = "p_obj_extragroup_getbyid"
        StoredProcImport = "p_obj_extragroup_import"
        StoredProcExport = "p_obj_extragroup_export"
        StoredProcDeleteByID = "p_obj_extragroup_deletebyid"


    End Sub

End Class
End Namespace
