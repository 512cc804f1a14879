Imports VelveTra.Base
Imports VelveTra.Support


Namespace Production
    Public Class ProductionWorkOrder : Inherits BaseBusinessObject

#Region " Public Enums "
        Public Enum WorkOrderType As Integer
            Contract = 1
            ContractMark = 2
            ContractMarkItem = 3
            NonSteelItem = 4
            ServiceNonProductive = 5
        End Enum

#End Region

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As System.String, ByVal tstrConnectString As System.String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "ProductionWorkOrder"
            Me.TableAlias2 = "ProductionWorkOrder_Meta"
            Me.TableAlias3 = "ProductionWorkOrderProcess"
            Me.TableAlias4 = "ProductionWorkOrderProcess_Meta"

            Me.TableAliasSearch = "ProductionWorkOrder"

            Me.StoredProcInsert = "p_obj_ProductionWorkOrder_insert"
            Me.StoredProcUpdate = "p_obj_ProductionWorkOrder_update"
            Me.StoredProcDelete = "p_obj_ProductionWorkOrder_delete"
            Me.StoredProcSearch = "p_obj_ProductionWorkOrder_search"
            Me.StoredProcGetByID = "p_obj_ProductionWorkOrder_getbyid"
            Me.StoredProcExport = ""
            Me.StoredProcImport = ""
            Me.StoredProcDeleteByID = "p_obj_productionworkorder_deletebyid"
        End Sub

#End Region

        Public Function GetContractMarksByContract(ByVal pintContractID As Integer) As DataSet
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_lookup_get_extended", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@lookup_name", "CONTRACTMARKSBYCONTRACT")
            objDatabase.Add("@p1", pintContractID)

            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function

        Public Function GetContractItemsByContract(ByVal pintContractID As Integer) As DataSet
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_lookup_get_extended", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@lookup_name", "CONTRACTITEMSBYCONTRACT")
            objDatabase.Add("@p1", pintContractID)

            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function
        Public Function GetWorkOrderContractMarks(ByVal pintProductionWorkOrderID As Integer, ByVal pintContractMarkID As Integer) As DataSet

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_getcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionWorkOrderID)
            objDatabase.Add("@ContractMarkID", pintContractMarkID)
            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function


        Public Function GetWorkOrderContractMarks(ByVal pintContractMarkID As Integer) As DataSet

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_getcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractMarkID", pintContractMarkID)
            objDatabase.Add("@AddNew", True)
            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function

        Public Sub AddWorkOrderContractMarks(ByVal pintProductionWorkOrderID As Integer, ByRef pobjDataSet As DataSet)
            pobjDataSet.Tables(0).TableName = "ContractMarks"

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_addcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionWorkOrderID)
            objDatabase.Add("@ContractMarks", True)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Function GetWorkOrderContractItems(ByVal pintProductionWorkOrderID As Integer, ByVal pintContractItemID As Integer) As DataSet

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_getcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionWorkOrderID)
            objDatabase.Add("@ContractItemID", pintContractItemID)
            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function


        Public Function GetWorkOrderContractItems(ByVal pintContractItemID As Integer) As DataSet

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_getcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ContractItemID", pintContractItemID)
            objDatabase.Add("@AddNew", True)
            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function

        Public Sub AddWorkOrderContractItems(ByVal pintProductionWorkOrderID As Integer, ByRef pobjDataSet As DataSet)
            pobjDataSet.Tables(0).TableName = "ContractItems"

            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_addcontractmarks", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionWorkOrderID)
            objDatabase.Add("@ContractMarks", False)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Sub DeleteWorkOrderContract(ByVal pintProductionWorkOrderContractID As Integer)
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_deletecontractmark", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintProductionWorkOrderContractID)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Function GetWorkOrdersForContract(ByVal pintContractID As Integer) As DataSet
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_search_bycontract", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ID", pintContractID)

            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Function

        Public Function GetWorkOrdersForContract(ByVal pintContractID As Integer, ByVal pintPhaseID As Integer) As DataSet
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_search_bycontract", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ID", pintContractID)
            objDatabase.Add("@PhaseID", pintPhaseID)

            Return CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        End Function


        Public Sub AddWorkOrderProcessNote(ByVal intProductionWorkOrderProcessID As Integer, ByVal strNotes As String)
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_productionworkorder_add_note", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ID", intProductionWorkOrderProcessID)
            objDatabase.Add("@Note", strNotes)
            objDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub
        Public Function GetWorkOrderItemID(ByVal ProductionWorkOrderID As Integer) As Integer
            Dim objDatabase As New Database("p_obj_productionworkorder_getitemid", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@ID", ProductionWorkOrderID)
            Return CType(objDatabase.Execute(Database.ResultType.Scalar, False, True), Integer) 'Return the found ItemID

        End Function

    End Class

End Namespace
