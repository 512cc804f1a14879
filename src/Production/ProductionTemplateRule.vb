' Configures the base class for production template rules and their items with two table pairs
' that have _Meta aliases, plus the insert, update, delete, search, get-by-ID and delete-by-ID
' procedures. The class adds no methods of its own.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Production

    Public Class ProductionTemplateRule
        Inherits BaseBusinessObject

#Region " Constructors "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Default constructor for ProductionTemplateRule
        ''' </summary>
        ''' <param name="tstrUserName"></param>
        ''' <param name="tstrConnectString"></param>
        ''' -----------------------------------------------------------------------------
        Public Sub New(ByVal tstrUserName As String, tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ProductionTemplateRule"
            TableAlias2 = "ProductionTemplateRule_Meta"
            TableAlias3 = "ProductionTemplateRuleItem"
            TableAlias4 = "ProductionTemplateRuleItem_Meta"
            ' The search alias is ProductionTemplate, which differs from the TableAlias1 name
            ' ProductionTemplateRule.
            TableAliasSearch = "ProductionTemplate"

            StoredProcInsert = "p_obj_productiontemplaterule_insert"
            StoredProcUpdate = "p_obj_productiontemplaterule_update"
            StoredProcDelete = "p_obj_productiontemplaterule_delete"
            StoredProcSearch = "p_obj_productiontemplaterule_search"
            StoredProcGetByID = "p_obj_productiontemplaterule_getbyid"
            ' Export and import get no procedure name, unlike the six procedures set above.
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productiontemplaterule_deletebyid"

        End Sub

#End Region

    End Class

End Namespace
