' Wraps workstation storage. The constructor maps sixteen table aliases for the workstation and
' its setting and parameter tables, and the class adds rule reads, sort-order updates,
' save-as-new, nesting details and feedback processing. Insert, Update and both SaveAsNew variants
' send the DataSet's XML together with the FeedbackScript value from the first row of the first
' table. Every DataSet passed to them must therefore carry that column and at least one row.
' Methods with a VM suffix call p_objVM_ procedures instead of p_obj_ ones, and GetrulesVM returns
' two tables where Getrules returns one.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production


    Public Class ProductionWorkStationVoortmanBase
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Instantiate a new ProductionWorkStationVoortmanBase object
        ''' </summary>
        ''' <param name="tstrUserName">the current username</param>
        ''' <param name="tstrConnectString">the database connect string</param>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionWorkStation"
            TableAlias2 = "ProductionWorkStation_Meta"
            TableAlias3 = "FenicePlusSetting"
            TableAlias4 = "ApplicableSinceVersion"
            TableAlias5 = "BespokeParameter"
            TableAlias6 = "BespokeParameterValue"
            TableAlias7 = "BespokeParameterOptions"
            TableAlias8 = "Context"
            TableAlias9 = "Parameter"
            TableAlias10 = "ParameterValue"
            TableAlias11 = "Process"
            TableAlias12 = "PropertyConditionValue"
            TableAlias13 = "UnitTypeFunction"
            TableAlias14 = "ParameterOptions"
            TableAlias15 = "ProductionWorkStationBespokeParameter"
            TableAlias16 = "ProductionWorkStationIds"
            TableAliasSearch = "ProductionWorkStation"

            StoredProcInsert = "p_obj_ProductionWorkStation_insert"
            StoredProcUpdate = "p_obj_ProductionWorkStation_update"
            StoredProcDelete = "p_obj_ProductionWorkStation_delete"
            StoredProcSearch = "p_obj_ProductionWorkStation_search"
            StoredProcGetByID = "p_obj_ProductionWorkStation_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_ProductionWorkStation_deletebyid"
        End Sub

        ''' <summary>
        ''' Reads the capability rules for one workstation, naming both the DataSet and its first
        ''' table ProductionWorkStationCapability.
        ''' </summary>
        Public Function Getrules(pWorkstationID As Integer) As DataSet

            Dim lobjDatabase As Database = New Database("p_obj_productionworkstation_getrules", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pWorkstationID)

            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            dsReturn.DataSetName = "ProductionWorkStationCapability"
            dsReturn.Tables(0).TableName = "ProductionWorkStationCapability"
            Return dsReturn

        End Function
        ''' <summary>
        ''' Reads rules from the p_objVM_ procedure instead and expects two result sets, rules and
        ''' their parameters, renamed by position; a single-table result makes the second rename
        ''' throw.
        ''' </summary>
        Public Function GetrulesVM(pWorkstationID As Integer) As DataSet

            Dim lobjDatabase As Database = New Database("p_objVM_productionworkstation_getrules", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pWorkstationID)

            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            dsReturn.DataSetName = "ProductionWorkStationRule"
            dsReturn.Tables(0).TableName = "ProductionWorkStationRule"
            dsReturn.Tables(1).TableName = "ProductionWorkStationRuleParameter"
            Return dsReturn

        End Function

        ''' <summary>
        ''' Sends the rule DataSet as XML to the sort-order procedure; no result is returned.
        ''' </summary>
        Public Sub UpdateSortOrder(ByVal RuleData As DataSet)
            Dim lobjDatabase As Database = New Database("p_objVM_productionworkstationrule_updatesortorder", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@xml", RuleData.GetXml)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Overrides Sub Update(ByVal tobjDataSet As Object)
            If StoredProcUpdate <> "" Then
                Dim lobjDatabase = New Database(StoredProcUpdate, ConnectString, True, False, True)
                lobjDatabase.Add("@UserName", UserName)
                lobjDatabase.Add("@XML", tobjDataSet.GetXml())
                lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
                lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
            End If
        End Sub


        ''' <summary>
        ''' Works like Update for inserts and returns the procedure's scalar as an Integer; if
        ''' StoredProcInsert is blank, the If is skipped and the function returns 0, the Integer
        ''' default.
        ''' </summary>
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer
            If StoredProcInsert <> "" Then
                Dim lobjDatabase = New Database(StoredProcInsert, ConnectString, True, False, True)
                lobjDatabase.Add("@UserName", UserName)
                lobjDatabase.Add("@XML", tobjDataSet.GetXml())
                lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
                Return lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

            End If
        End Function

        ''' <summary>
        ''' Calls the p_obj_ save-as-new procedure, sending the script the same way Insert does; the
        ''' scalar converts to Integer implicitly.
        ''' </summary>
        Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
            Dim lobjDatabase = New Database("p_obj_productionworkstation_save_as_new", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", pobjDataSet.GetXml())
            lobjDatabase.Add("@Script", pobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
            Return lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Identical to SaveAsNew except that it calls the p_objVM_ procedure.
        ''' </summary>
        Public Function SaveAsNewVM(ByVal pobjDataSet As DataSet) As Integer
            Dim lobjDatabase = New Database("p_objVM_productionworkstation_save_as_new", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", pobjDataSet.GetXml())
            lobjDatabase.Add("@Script", pobjDataSet.Tables(0).Rows(0).Item("FeedbackScript"))
            Return lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Loads the default nesting details for one workstation ID, naming both the DataSet and
        ''' its first table ProductionWorkstationNestingDetails.
        ''' </summary>
        Public Function GetNestingDetails(ByVal ID As Integer) As DataSet

            Dim lobjDatabase As Database = New Database("p_obj_productionworkstation_getdefaultnestingdetails", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", ID)
            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            dsReturn.DataSetName = "ProductionWorkstationNestingDetails"
            dsReturn.Tables(0).TableName = "ProductionWorkstationNestingDetails"
            Return dsReturn
        End Function

        ''' <summary>
        ''' Sends the feedback rows for one workstation as XML to the parse procedure and converts
        ''' its scalar with CType, which throws InvalidCastException if the value cannot become a
        ''' Boolean, DBNull included.
        ''' </summary>
        Public Function ParseFeedbackItems(ByVal WorkstationID As Integer, ByVal FeedbackXML As DataSet) As Boolean
            Dim lobjDatabase = New Database(
                "p_obj_production_workstation_feedback_parse", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ProductionWorkstationID", WorkstationID)
            lobjDatabase.Add("@xml", FeedbackXML.GetXml())

            Return CType(lobjDatabase.Execute(Database.ResultType.Scalar, False, True), Boolean)
        End Function

        ''' <summary>
        ''' Takes the same inputs and does the same Boolean conversion as ParseFeedbackItems, but
        ''' calls the feedback procedure rather than the parse one.
        ''' </summary>
        Public Function FeedbackItems(ByVal WorkstationID As Integer, ByVal FeedbackXML As DataSet) As Boolean
            Dim lobjDatabase = New Database(
                "p_obj_production_workstation_feedback", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ProductionWorkstationID", WorkstationID)
            lobjDatabase.Add("@xml", FeedbackXML.GetXml())

            Return CType(lobjDatabase.Execute(Database.ResultType.Scalar, False, True), Boolean)
        End Function

    End Class
End Namespace
