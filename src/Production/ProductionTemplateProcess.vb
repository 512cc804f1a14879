' Wraps production template storage. The constructor maps a template, its processes and their
' timings to six table aliases with standard procedures. Three extra methods read a template's
' rules, save a template through the save-as-new procedure, and list its processes. Each extra
' method sends the user name, together with either an ID or the DataSet's XML, to one procedure
' and, for reads, renames the result.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production

    Public Class ProductionTemplateProcess
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Instantiate a new ProductionTemplateProcess object
        ''' </summary>
        ''' <param name="tstrUserName">the current username</param>
        ''' <param name="tstrConnectString">the database connect string</param>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            ' Although the class is named for processes, the primary table and the search alias
            ' are the template itself.
            TableAlias1 = "ProductionTemplate"
            TableAlias2 = "ProductionTemplate_Meta"
            TableAlias3 = "ProductionTemplateProcess"
            TableAlias4 = "ProductionTemplateProcess_Meta"
            TableAlias5 = "ProductionTemplateProcessTiming"
            TableAlias6 = "ProductionTemplateProcessTiming_Meta"
            TableAliasSearch = "ProductionTemplate"

            StoredProcInsert = "p_obj_productiontemplate_insert"
            StoredProcUpdate = "p_obj_productiontemplate_update"
            StoredProcDelete = "p_obj_productiontemplate_delete"
            StoredProcSearch = "p_obj_productiontemplate_search"
            StoredProcGetByID = "p_obj_productiontemplate_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = "p_obj_productiontemplate_deletebyid"
        End Sub

        ''' <summary>
        ''' Returns the capability rules for one template ID, naming both the DataSet and its first
        ''' table ProductionTemplateCapability; the DataSet name also becomes the root element if
        ''' the result is later written with GetXml.
        ''' </summary>
        Public Function Getrules(pintProductionTemplateID As Integer) As DataSet

            Dim lobjDatabase As Database = New Database("p_obj_productiontemplate_getrules", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintProductionTemplateID)

            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            dsReturn.DataSetName = "ProductionTemplateCapability"
            dsReturn.Tables(0).TableName = "ProductionTemplateCapability"
            Return dsReturn

        End Function

        ''' <summary>
        ''' Sends the template as XML and returns the procedure's scalar; with Option Strict Off it
        ''' converts to Integer implicitly, and a value that cannot convert throws
        ''' InvalidCastException.
        ''' </summary>
        Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer
            Dim lobjDatabase = New Database("p_obj_productiontemplate_save_as_new", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", pobjDataSet.GetXml())

            Return lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Same shape as Getrules but for the template's processes, naming the DataSet and its
        ''' first table ProductionTemplateProcess.
        ''' </summary>
        Public Function GetByProductionTemplateID(ByVal pintProductionTemplateID As Integer) As DataSet

            Dim lobjDatabase As Database = New Database("p_obj_productiontemplateprocess_getbyproductiontemplateid", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", pintProductionTemplateID)

            Dim dsReturn As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
            dsReturn.DataSetName = "ProductionTemplateProcess"
            dsReturn.Tables(0).TableName = "ProductionTemplateProcess"

            Return dsReturn
        End Function

    End Class

End Namespace
