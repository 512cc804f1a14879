' Configures a business object over the ProductionRequiredTaskExtractorType table and its meta
' table that can only be loaded by ID and updated, because each other procedure name it sets is an
' empty string.
Option Strict Off
Option Explicit On

Imports System
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production
    Public Class ProductionRequiredTaskExtractorType
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionRequiredTaskExtractorType"
            TableAlias2 = "ProductionRequiredTaskExtractorType_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionRequiredTaskExtractorType"

            ' Insert, delete, search and delete-by-ID are blank; export and import are not
            ' assigned at all, so they keep whatever the base object gives them.
            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_productionrequiredtaskextractortype_update"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_productionrequiredtaskextractortype_getbyid"
            StoredProcDeleteByID = ""
        End Sub
    End Class
End Namespace
