Imports VelveTra.Base
Imports VelveTra.Support
Imports System.XML
Namespace Production
    Public Class ProductionWorkStationRule
        Inherits BaseBusinessObject

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As System.String, ByVal tstrConnectString As System.String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            Me.TableAlias1 = "ProductionWorkStationRule"
            Me.TableAlias2 = "ProductionWorkStationRule_Meta"
            Me.TableAlias3 = "ProductionWorkStationRuleItem"
            Me.TableAlias4 = "ProductionWorkStationRuleItem_Meta"

            Me.TableAliasSearch = "ProductionWorkStation"

            Me.StoredProcInsert = "p_obj_productionworkstationrule_insert"
            Me.StoredProcUpdate = "p_obj_productionworkstationrule_update"
            Me.StoredProcDelete = "p_obj_productionworkstationrule_delete"
            Me.StoredProcSearch = "p_obj_productionworkstationrule_search"
            Me.StoredProcGetByID = "p_obj_productionworkstationrule_getbyid"
            Me.StoredProcExport = "p_obj_productionworkstationrule_export"
            Me.StoredProcImport = "p_obj_productionworkstationrule_import"
            Me.StoredProcDeleteByID = "p_obj_productionworkstationrule_deletebyid"
        End Sub

#End Region
        Public Function SearchSectionsandItems(ByVal rows As Integer, ByVal pSearchType As Integer, ByVal pintItemId As Integer, ByVal pintsectiontypeid As Integer, ByVal pstrsectionsize As String) As System.Data.DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productionworkstationrule_SectionsorItems_search", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@rows", rows)
            objDatabase.Add("@id", pintItemId)

            objDatabase.Add("@p1", pSearchType)
            objDatabase.Add("@p2", pintsectiontypeid)
            objDatabase.Add("@p3", pstrsectionsize)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "WorkShopInventory"
            Return objDataSet
        End Function
        Public Function GetRuleParameters(ByVal pintItemId As System.Int32) As System.Data.DataSet
            Dim objDatabase As Database
            objDatabase = New Database("p_obj_productionworkstationruleparameters_getbyproductionworkstationruleid", Me.ConnectString, True, False, True)
            objDatabase.Add("@username", Me.UserName)
            objDatabase.Add("@id", pintItemId)
            Dim objDataSet As DataSet = DirectCast(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            objDataSet.DataSetName = "ProductionWorkStationRuleParameters"
            Return objDataSet
        End Function
        Public Sub CopyRulesToVM(ByVal CleanCopy As Boolean)
            Try
                Dim objDatabase As Database
                objDatabase = New Database("p_sup_VMCopyWorkstationRules", Me.ConnectString, True, False, True)
                objDatabase.Add("@CleanCopy", CleanCopy)
                objDatabase.Execute(Database.ResultType.Scalar, False, True)
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
