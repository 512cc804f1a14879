' Configures the grade business object. Its constructor names the Grade and GradeCrossReference
' tables with their _Meta tables, and names procedures for insert, update, delete, search,
' get-by-id, delete-by-id, import and export, so every other member is inherited from
' BaseBusinessObject.
Imports BrivoRix.ClientServices
Imports VelveTra.Support
Imports VelveTra.Base
Imports System.Web

Namespace Items
    Public Class Grade
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "Grade"
            TableAlias2 = "Grade_Meta"
            TableAlias3 = "GradeCrossReference"
            TableAlias4 = "GradeCrossReference_Meta"
            TableAliasSearch = "Grade"
            StoredProcInsert = "p_obj_Grade_insert"
            StoredProcUpdate = "p_obj_Grade_update"
            StoredProcDelete = "p_obj_Grade_delete"
            StoredProcSearch = "p_obj_Grade_search"
            StoredProcGetByID = "p_obj_Grade_getbyid"
            StoredProcDeleteByID = "p_obj_grade_deletebyid"
            StoredProcImport = "p_obj_grade_import"
            StoredProcExport = "p_obj_grade_export"
        End Sub

    End Class

End Namespace
