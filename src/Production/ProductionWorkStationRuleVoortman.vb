' Configures a business object over workstation rules and their parameter table, backed by the
' p_objVM_ procedures for insert, update, delete, load by ID and delete by ID.
Option Strict Off
Option Explicit On

Imports System
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production

    Public Class ProductionWorkStationRuleVoortman
        Inherits BaseBusinessObject

        ''' <summary>
        ''' No search procedure, TableAliasSearch, export or import name is set, so those inherited
        ''' members keep their base values.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionWorkStationRule"
            TableAlias2 = "ProductionWorkStationRule_Meta"
            TableAlias3 = "ProductionWorkStationRuleParameter"
            TableAlias4 = "ProductionWorkStationRuleParameter_Meta"

            StoredProcInsert = "p_objVM_productionworkstationrule_insert"
            StoredProcUpdate = "p_objVM_productionworkstationrule_update"
            StoredProcDelete = "p_objVM_productionworkstationrule_delete"
            StoredProcGetByID = "p_objVM_productionworkstationrule_getbyid"
            StoredProcDeleteByID = "p_objVM_productionworkstationrule_deletebyid"

        End Sub


    End Class


End Namespace
