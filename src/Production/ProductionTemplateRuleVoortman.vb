' Configures a business object over template rules and their parameter table, backed by the
' p_objVM_ procedures for insert, update, delete, load by ID and delete by ID.
Option Strict Off
Option Explicit On

Imports System
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production

    Public Class ProductionTemplateRuleVoortman

        Inherits BaseBusinessObject

        ''' <summary>
        ''' No search procedure, TableAliasSearch, export or import name is set, so those inherited
        ''' members keep their base values.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionTemplateRule"
            TableAlias2 = "ProductionTemplateRule_Meta"
            TableAlias3 = "ProductionTemplateRuleParameter"
            TableAlias4 = "ProductionTemplateRuleParameter_Meta"

            StoredProcInsert = "p_objVM_productiontemplaterule_insert"
            StoredProcUpdate = "p_objVM_productiontemplaterule_update"
            StoredProcDelete = "p_objVM_productiontemplaterule_delete"
            StoredProcGetByID = "p_objVM_productiontemplaterule_getbyid"
            StoredProcDeleteByID = "p_objVM_productiontemplaterule_deletebyid"

        End Sub


    End Class


End Namespace
