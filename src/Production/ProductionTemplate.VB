Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    Public Class ProductionTemplate
        Inherits BaseBusinessObject


#Region " Constructors "

        Public Sub New(ByVal tstrUserName As System.String, ByVal tstrConnectString As System.String, Optional ByVal VoortmanMode As Boolean = False)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "ProductionTemplate"
            Me.TableAlias2 = "ProductionTemplate_Meta"
            Me.TableAlias3 = "ProductionTemplateProcess"
            Me.TableAlias4 = "ProductionTemplateProcess_Meta"
            Me.TableAlias5 = "ProductionTemplateProcessTiming"
            Me.TableAlias6 = "ProductionTemplateProcessTiming_Meta"

            Me.TableAliasSearch = "ProductionTemplate"

            Me.StoredProcInsert = "p_obj_productiontemplate_insert"
            Me.StoredProcUpdate = "p_obj_productiontemplate_update"
            Me.StoredProcDelete = "p_obj_productiontemplate_delete"
            Me.StoredProcSearch = "p_obj_productiontemplate_search"

            If Not VoortmanMode Then
                Me.StoredProcGetByID = "p_obj_productiontemplate_getbyid"
                Me.StoredProcUpdate = "p_obj_productiontemplate_update"
            Else
                Me.StoredProcGetByID = "p_objVM_productiontemplate_getbyid"
                Me.StoredProcUpdate = "p_objVM_productiontemplate_update"
            End If

            Me.StoredProcExport = ""
            Me.StoredProcImport = ""
            Me.StoredProcDeleteByID = "p_obj_productiontemplate_deletebyid"
        End Sub

#End Region

        Public Function Getrules(ByVal pintProductionTemplateID As System.Int32) As System.Data.DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productiontemplate_getrules", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionTemplateID)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionTemplateCapability"
            objDataSet.Tables(0).TableName = "ProductionTemplateCapability"
            Return objDataSet
        End Function
        Public Function GetrulesVM(ByVal pintProductionTemplateID As System.Int32) As System.Data.DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productiontemplate_getrules", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionTemplateID)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionTemplateRule"
            objDataSet.Tables(0).TableName = "ProductionTemplateRule"
            objDataSet.Tables(1).TableName = "ProductionTemplateRuleParameter"
            Return objDataSet
        End Function
        Public Sub UpdateSortOrder(ByVal RuleData As DataSet)
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productiontemplaterule_updatesortorder", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@xml", RuleData.GetXml)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub
        Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productiontemplate_save_as_new", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
        End Function
        Public Function SaveAsNewVM(ByVal pobjDataSet As System.Data.DataSet) As Integer
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productiontemplate_save_as_new", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
        End Function
        Public Function GetAll(ByVal pintFacilityId As Integer, ByVal pintWorkshopAreaId As Integer) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productiontemplate_getallbyid", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@facilityId", pintFacilityId)
            objDatabase.Add("@workshopAreaId", pintWorkshopAreaId)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionTemplates"
            objDataSet.Tables(0).TableName = "ProductionTemplate"
            objDataSet.Tables(1).TableName = "ProductionTemplateProcess"
            objDataSet.Tables(2).TableName = "ProductionTemplateRule"
            objDataSet.Tables(3).TableName = "ProductionTemplateRuleParameter"
            objDataSet.Tables(4).TableName = "ProductionTemplateProcessTiming"
            objDataSet.Tables(5).TableName = "ProductionWorkstation"
            objDataSet.Tables(6).TableName = "ProductionWorkstationCanDo"
            objDataSet.Tables(7).TableName = "ProductionWorkstationRule"
            objDataSet.Tables(8).TableName = "ProductionWorkstationRuleParameter"
            objDataSet.Tables(9).TableName = "ProductionRule"
            objDataSet.Tables(10).TableName = "ProductionRuleParameter"
            objDataSet.Tables(11).TableName = "ProductionProcess"
            objDataSet.Tables(12).TableName = "ProductionRequiredTaskProperty"
            objDataSet.Tables(13).TableName = "ItemLocation"
            objDataSet.Tables(14).TableName = "ProductionStage"
            objDataSet.Tables(15).TableName = "Facility"
            objDataSet.Tables(16).TableName = "ItemLocationRule"
            objDataSet.Tables(17).TableName = "ItemLocationRuleParameter"
            Return objDataSet
        End Function
    End Class

End Namespace
