Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    Public Class ProductionWorkStation
        Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "ProductionWorkStation"
            Me.TableAlias2 = "ProductionWorkStation_Meta"
            Me.TableAlias3 = "FenicePlusSetting"
            Me.TableAlias4 = ""

            Me.TableAliasSearch = "ProductionWorkStation"

            Me.StoredProcInsert = "p_obj_ProductionWorkStation_insert"
            Me.StoredProcUpdate = "p_obj_ProductionWorkStation_update"
            Me.StoredProcDelete = "p_obj_ProductionWorkStation_delete"
            Me.StoredProcSearch = "p_obj_ProductionWorkStation_search"
            Me.StoredProcGetByID = "p_obj_ProductionWorkStation_getbyid"
            Me.StoredProcExport = ""
            Me.StoredProcImport = ""
            Me.StoredProcDeleteByID = "p_obj_ProductionWorkStation_deletebyid"
        End Sub

#End Region
        Public Function Getrules(ByVal pWorkstationID As Integer) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productionworkstation_getrules", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pWorkstationID)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionWorkStationCapability"
            objDataSet.Tables(0).TableName = "ProductionWorkStationCapability"
            Return objDataSet
        End Function
        Public Function GetrulesVM(ByVal pWorkstationID As Integer) As DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productionworkstation_getrules", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pWorkstationID)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionWorkStationRule"
            objDataSet.Tables(0).TableName = "ProductionWorkStationRule"
            objDataSet.Tables(1).TableName = "ProductionWorkStationRuleParameter"
            Return objDataSet
        End Function
        Public Sub UpdateSortOrder(ByVal RuleData As DataSet)
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productionworkstationrule_updatesortorder", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@xml", RuleData.GetXml)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub
        Public Overrides Sub Update(ByVal tobjDataSet As Object)
            If Me.StoredProcUpdate <> "" Then
                Dim objDatabase As Database
                objDatabase = New Database(Me.StoredProcUpdate, Me.ConnectString, True, False, True)
                objDatabase.Add("@UserName", Me.UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml)
                objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
                objDatabase.Execute(Database.ResultType.Scalar, False, True)
            End If
        End Sub
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If Me.StoredProcInsert <> "" Then
                Dim objDatabase As New Database(Me.StoredProcInsert, Me.ConnectString, True, False, True)
                objDatabase.Add("@UserName", Me.UserName)
                objDatabase.Add("@XML", tobjDataSet.GetXml)
                objDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
                Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
            End If
        End Function
        Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productionworkstation_save_as_new", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Add("@Script", pobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
            Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
        End Function
        Public Function SaveAsNewVM(ByVal pobjDataSet As System.Data.DataSet) As Integer
            Dim objDatabase As Database
            objDatabase = New Database("p_objVM_productionworkstation_save_as_new", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Add("@Script", pobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
            Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer)
        End Function

        Public Function GetNestingDetails(ByVal ID As Integer) As DataSet
            Dim objDatabase As Database
            Dim objDataSet As DataSet

            objDatabase = New Database("p_obj_productionworkstation_getdefaultnestingdetails", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ID", ID)
            objDataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionWorkstationNestingDetails"
            objDataSet.Tables(0).TableName = "ProductionWorkstationNestingDetails"
            Return objDataSet
        End Function

        Public Function ParseFeedbackItems(ByVal WorkstationID As Integer, ByVal FeedbackXML As DataSet) As Boolean
            Dim objDatabase As Database
            Dim blnReturn As Boolean

            objDatabase = New Database("p_obj_production_workstation_feedback_parse", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ProductionWorkstationID", WorkstationID)
            objDatabase.Add("@xml", FeedbackXML.GetXml)
            blnReturn = CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Boolean)
            Return blnReturn
        End Function
        Public Function FeedbackItems(ByVal WorkstationID As Integer, ByVal FeedbackXML As DataSet) As Boolean
            Dim objDatabase As Database
            Dim blnReturn As Boolean

            objDatabase = New Database("p_obj_production_workstation_feedback", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ProductionWorkstationID", WorkstationID)
            objDatabase.Add("@xml", FeedbackXML.GetXml)
            blnReturn = CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Boolean)
            Return blnReturn
        End Function

    End Class
End Namespace
