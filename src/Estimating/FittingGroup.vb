' Sets up fitting groups on the base business object with four table aliases, for groups, the
' items in them and metadata for each, plus the insert, update, delete, search, get-by-ID,
' delete-by-ID, import and export procedures; all other behavior comes from the base class.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
Public Class FittingGroup
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "FittingGroup"
        TableAlias2 = "FittingGroup_Meta"
        TableAlias3 = "FittingGroupItem"
        TableAlias4 = "FittingGroupItem_Meta"
        TableAliasSearch = "FittingGroup"

        'MUST HAVE THIS
        StoredProcInsert = "p_obj_FittingGroup_insert"
        StoredProcUpdate = "p_obj_FittingGroup_update"
        StoredProcDelete = "p_obj_FittingGroup_delete"
        StoredProcSearch = "p_obj_FittingGroup_search"
        StoredProcGetByID = "p_obj_FittingGroup_getbyid"
        StoredProcDeleteByID = "p_obj_fittinggroup_deletebyid"
        StoredProcExport = "p_obj_fittinggroup_export"
        StoredProcImport = "p_obj_fittinggroup_import"

    End Sub

End Class
End Namespace
