' Sets up fittings on the base business object by naming four tables, for fittings, their
' processes and the metadata of each, and the stored procedures for insert, update, delete,
' search, get-by-ID, delete-by-ID, import and export.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
Public Class Fitting
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "Fitting"
        TableAlias2 = "Fitting_Meta"
        TableAlias3 = "FittingProcess"
        TableAlias4 = "FittingProcess_Meta"
        TableAliasSearch = "Fitting"

        'MUST HAVE THIS
        StoredProcInsert = "p_obj_Fitting_insert"
        StoredProcUpdate = "p_obj_Fitting_update"
        StoredProcDelete = "p_obj_Fitting_delete"
        StoredProcSearch = "p_obj_Fitting_search"
        StoredProcGetByID = "p_obj_Fitting_getbyid"
        StoredProcDeleteByID = "p_obj_fitting_deletebyid"
        StoredProcExport = "p_obj_fitting_export"
        StoredProcImport = "p_obj_fitting_import"

    End Sub

End Class
End Namespace
