Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production

    ''' <summary>
    ''' Business object for production strategies, set up like ProductionItem but with two lookups
    ''' of its own.
    ''' </summary>
    Public Class ProductionStrategy
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' The main alias also serves as the search alias, and TableAlias1 later supplies the
            ' data set name in GetProductionStrategys.
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionStrategy"
            TableAlias2 = "ProductionStrategy_Meta"
            TableAliasSearch = "ProductionStrategy"

            StoredProcInsert = "p_obj_productionstrategy_insert"
            StoredProcUpdate = "p_obj_productionstrategy_update"
            StoredProcDelete = "p_obj_productionstrategy_delete"
            StoredProcSearch = "p_obj_productionstrategy_search"
            StoredProcGetByID = "p_obj_productionstrategy_getbyid"
            StoredProcImport = "p_obj_productionstrategy_import"
            StoredProcExport = "p_obj_productionstrategy_export"
            StoredProcDeleteByID = "p_obj_productionstrategy_deletebyid"
        End Sub

        ''' <summary>
        ''' Looks up strategies by mark item id as strRunAsUser, or as UserName when that argument
        ''' is empty or Nothing, and returns the data set with its tables renamed.
        ''' </summary>
        Public Overloads Function GetProductionStrategys(ByVal tintEntityID As Integer,
                                               Optional ByVal tblnCancelRecentlyUsed As Boolean = False,
                                               Optional ByVal strRunAsUser As String = "") As DataSet

            Dim lstrStoredProcedure As String
            Dim lobjDatabase As Database
            Dim lobjDataSet As DataSet

            lstrStoredProcedure = "p_obj_productionstrategy_getbymarkitemid"

            If strRunAsUser = "" Then
                strRunAsUser = UserName
            End If

            lobjDatabase = New Database(lstrStoredProcedure, ConnectString, True, False, True)
            lobjDatabase.Add("@username", strRunAsUser)
            lobjDatabase.Add("@id", tintEntityID)

            ' @CancelRecentlyUsed is sent as 1 only when requested; otherwise it is left out
            ' rather than sent as 0.
            If tblnCancelRecentlyUsed Then
                lobjDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            ' CType passes a Nothing result through unchanged, and the DataSetName assignment that
            ' follows would then raise NullReferenceException.
            lobjDataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            ' Named TableAlias1 & "Object", for example "ProductionStrategyObject", before
            ' RenameDataTables runs on the tables.
            lobjDataSet.DataSetName = TableAlias1 & "Object"

            ' RenameDataTables is applied to lobjDataSet, and that same instance is then returned.
            RenameDataTables(lobjDataSet)

            Return lobjDataSet
        End Function

        ''' <summary>
        ''' The tables come back with their default names because nothing is renamed here, unlike
        ''' the lookup by mark item.
        ''' </summary>
        Public Function GetProductionStrategiesByRequiredTaskID(ByVal tintEntityID As Integer) As DataSet

            ' This lookup always runs as UserName and has no run-as override.
            Dim lstrStoredProcedure As String = "p_obj_productionstrategy_getbyproductionrequiredtaskid"
            Dim lobjDatabase As Database = New Database(lstrStoredProcedure, ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            ' The id goes out as @ProductionRequiredTaskID rather than as the @id that the mark
            ' item lookup uses.
            lobjDatabase.Add("@ProductionRequiredTaskID", tintEntityID)

            ' Both DataSetName and the table names are left as they come back from Execute.
            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            Return dsReturn

        End Function

    End Class

End Namespace
