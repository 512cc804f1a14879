' Loads production-item data for the given ids with one stored procedure call and returns it as a
' single DataSet. Each result set is renamed by its position so callers can look tables up by
' name. The user name and connection string given to the constructor are read back through
' Me.UserName and Me.ConnectString for every call.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    Public Class ProductionItemSetManager
        Inherits BaseBusinessObject
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
        End Sub

        ''' <summary>
        ''' The ids go to the procedure as one string, and productionItemType is sent as a separate
        ''' Boolean parameter.
        ''' </summary>
        Public Function GetByIds(ByVal ids As String, ByVal productionItemType As Boolean) As DataSet
            Dim objDatabase = New Database("p_obj_productionitemset_getbyids", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ids", ids)
            objDatabase.Add("@productionItemType", productionItemType)

            ' DirectCast throws an InvalidCastException if Execute returns anything other than a
            ' DataSet.
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' ADO.NET uses DataSetName as the root element name when the DataSet is written as
            ' XML.
            objDataSet.DataSetName = "ProductionItemSet"
            ' Names are bound to the order of the result sets: the first becomes ContractMarkItem
            ' and the twenty-seventh, at index 26, becomes ContractLot. If the procedure returns
            ' fewer than 27 sets, an index throws before anything is returned. If it reorders
            ' them, the names silently land on the wrong data.
            objDataSet.Tables(0).TableName = "ContractMarkItem"
            objDataSet.Tables(1).TableName = "ContractMark"
            objDataSet.Tables(2).TableName = "ContractItem"
            objDataSet.Tables(3).TableName = "Item"
            objDataSet.Tables(4).TableName = "SectionType"
            objDataSet.Tables(5).TableName = "ProductionRequiredTaskInstance"
            objDataSet.Tables(6).TableName = "ProductionRequiredTask"
            objDataSet.Tables(7).TableName = "ProductionRequiredTaskInstanceProperty"
            objDataSet.Tables(8).TableName = "ProductionRequiredTaskProperty"
            objDataSet.Tables(9).TableName = "ProductionRuleParameterRequiredTaskProperty"
            objDataSet.Tables(10).TableName = "ProductionRequiredTaskStrategy"
            objDataSet.Tables(11).TableName = "ProductionRequiredTaskStrategyProcess"
            objDataSet.Tables(12).TableName = "ProductionProcess"
            objDataSet.Tables(13).TableName = "ProductionRule"
            objDataSet.Tables(14).TableName = "ProductionRuleParameter"
            objDataSet.Tables(15).TableName = "ItemLocation"
            objDataSet.Tables(16).TableName = "ContractDrawing"
            objDataSet.Tables(17).TableName = "Facility"
            objDataSet.Tables(18).TableName = "ContractListing"
            objDataSet.Tables(19).TableName = "Contract"
            objDataSet.Tables(20).TableName = "ContractType"
            objDataSet.Tables(21).TableName = "ContractItemCAM"
            objDataSet.Tables(22).TableName = "ProductionStage"
            objDataSet.Tables(23).TableName = "ContractMarkInstance"
            objDataSet.Tables(24).TableName = "ContractMarkItemInstance"
            objDataSet.Tables(25).TableName = "ExecutionClass"
            objDataSet.Tables(26).TableName = "ContractLot"

            Return objDataSet

        End Function

    End Class
End Namespace
