' Holds production rules and their parameters. It registers two table pairs and the standard
' procedures with the base class and adds two readers for rule parameters. Both readers rename the
' DataSet and its first table to ProductionRuleParameter, so parameters read for one rule and for
' all rules have the same shape and the same GetXml element names.
Imports System.Data.SqlClient
Imports VelveTra.Support
Imports VelveTra.Base

Namespace Production

    Public Class ProductionRule
        Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ProductionRule"
            TableAlias2 = "ProductionRule_Meta"
            TableAlias3 = "ProductionRuleParameter"
            TableAlias4 = "ProductionRuleParameter_Meta"
            TableAliasSearch = "ProductionRule"
            StoredProcInsert = "p_obj_productionrule_insert"
            StoredProcUpdate = "p_obj_productionrule_update"
            StoredProcDelete = "p_obj_productionrule_delete"
            StoredProcSearch = "p_obj_productionrule_search"
            StoredProcGetByID = "p_obj_productionrule_getbyid"
            StoredProcDeleteByID = "p_obj_productionrule_deletebyid"
        End Sub

#End Region

#Region "Methods"

        Public Function GetProductionRuleParametersByProductionRuleID(ByVal pWorkstationID As Integer) As DataSet

            Dim objDatabase As New Database("p_obj_productionruleparameters_getbyproductionruleid", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@username", UserName)
            ' The argument named pWorkstationID is what goes to the procedure as
            ' @productionruleid.
            objDatabase.Add("@productionruleid", pWorkstationID)
            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)
            ' GetXml uses DataSetName for the root element and TableName for each row element, so
            ' these names set the XML shape callers see; only the first table is renamed.
            objDataSet.DataSetName = "ProductionRuleParameter"
            objDataSet.Tables(0).TableName = "ProductionRuleParameter"

            Return objDataSet

        End Function

        Public Function GetProductionRuleParameters() As DataSet

            Dim objDatabase As New Database("p_obj_productionruleparameters_getall", ConnectString)
            Dim objDataSet As DataSet

            objDatabase.Add("@username", UserName)
            objDataSet = objDatabase.Execute(Database.ResultType.DataSet)
            objDataSet.DataSetName = "ProductionRuleParameter"
            objDataSet.Tables(0).TableName = "ProductionRuleParameter"

            Return objDataSet

        End Function

#End Region

    End Class

End Namespace
