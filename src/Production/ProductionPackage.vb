Option Strict Off
Option Explicit On

Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    ''' <summary>
    ''' The ProductionPackage business object class
    ''' </summary>
    Public Class ProductionPackage
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Instantiate a new ProductionPackage object
        ''' </summary>
        ''' <param name="tstrUserName">the current username</param>
        ''' <param name="tstrConnectString">the database connect string</param>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' Unlike the item and strategy objects, four aliases are set here, covering the
            ' package, the package item and the meta table of each.
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionPackage"
            TableAlias2 = "ProductionPackage_Meta"
            TableAlias3 = "ProductionPackageItem"
            TableAlias4 = "ProductionPackageItem_Meta"
            TableAliasSearch = "ProductionPackage"

            StoredProcInsert = "p_obj_productionpackage_insert"
            StoredProcUpdate = "p_obj_productionpackage_update"
            StoredProcDelete = "p_obj_productionpackage_delete"
            StoredProcSearch = "p_obj_productionpackage_search"
            StoredProcGetByID = "p_obj_productionpackage_getbyid"
            ' The import and export procedures are set to empty strings rather than to procedure
            ' names.
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productionpackage_deletebyid"
        End Sub

        ''' <summary>
        ''' Sends the given work orders as XML and returns four result sets, renamed so that callers
        ''' can reach each one by name.
        ''' </summary>
        Public Function GetProcessesToAdd(ByVal WorkOrders As DataSet) As DataSet
            Dim lobjDatabase = New Database(
                    "p_obj_productionpackage_getprocesses_toadd", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            ' GetXml serializes the data without its schema, and a Nothing WorkOrders raises
            ' NullReferenceException before the procedure is called.
            lobjDatabase.Add("@xml", WorkOrders.GetXml())
            ' @DisplayInstances is added only when the inherited DisplayInstance flag is set, so
            ' when the flag is off the parameter is left out entirely rather than sent as False.
            If DisplayInstance Then
                lobjDatabase.Add("@DisplayInstances", True)
            End If

            ' With Option Strict Off, the Execute result is converted to DataSet implicitly.
            Dim dsProcess As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            ' Tables are renamed by position, so the order of the procedure's result sets matters;
            ' a result with only three tables fails at Tables(3) with IndexOutOfRangeException.
            dsProcess.Tables(0).TableName = "ProductionPackageItem"
            dsProcess.Tables(1).TableName = "ProductionPackages"
            dsProcess.Tables(2).TableName = "ProductionWorkOrderProcesses"
            dsProcess.Tables(3).TableName = "ProductionWorkOrderProcessesOnPackages"

            Return dsProcess
        End Function

        ''' <summary>
        ''' The items are passed only as the XML of the data set, and nothing is returned.
        ''' </summary>
        Public Sub AddPackageItems(ByVal WorkOrders As DataSet)
            Dim lobjDatabase = New Database("p_obj_productionpackage_items_add", ConnectString, True, False, True)

            ' The payload is the same as in GetProcessesToAdd: the current user name and the XML
            ' of the data set.
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", WorkOrders.GetXml())

            Dim dsItems As DataSet = lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' DisplayInstances is sent on every call, false included.
        ''' </summary>
        Public Function GetPackageItems(ByVal pobjDataSet As DataSet, ByVal DisplayInstances As Boolean) As DataSet
            Dim lobjDatabase = New Database("p_obj_productionpackage_items_get", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())
            lobjDatabase.Add("@DisplayInstances", DisplayInstances)

            Dim dsReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
            ' Only the first table is renamed, and any further tables keep the names they came
            ' back with.
            dsReturn.Tables(0).TableName = "ProductionPackageItem"

            Return dsReturn
        End Function

        Public Sub DeletePackageItems(ByVal pobjDataSet As DataSet, ByVal RemovePackages As Boolean)
            Dim lobjDatabase = New Database("p_obj_productionpackage_delete_items", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", pobjDataSet.GetXml())
            lobjDatabase.Add("@Remove", RemovePackages)

            ' The scalar result is discarded, so nothing the procedure returns reaches the caller.
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub
    End Class
End Namespace
