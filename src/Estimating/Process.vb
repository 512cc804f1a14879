' Configures the process business object entirely through settings. The constructor sets two table
' aliases and eight stored procedure names. Every operation the class offers is inherited from the
' base class.
Namespace Estimating
Public Class Process
    Inherits Base.BaseBusinessObject
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Table alias
        TableAlias1 = "Process"
        TableAlias2 = "Process_Meta"
        ' The search result table keeps the same name as the main alias.
        TableAliasSearch = "Process"

        ' Stored Proceudure Names
        StoredProcInsert = "p_obj_Process_insert"
        StoredProcUpdate = "p_obj_Process_update"
        StoredProcDelete = "p_obj_Process_delete"
        StoredProcSearch = "p_obj_Process_search"
        StoredProcGetByID = "p_obj_Process_getbyid"
        StoredProcImport = "p_obj_process_import"
        StoredProcExport = "p_obj_process_export"
        StoredProcDeleteByID = "p_obj_process_deletebyid"
    End Sub
End Class
End Namespace
