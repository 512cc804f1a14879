' Configures a business object for strategy processes over a main table and its meta table, naming
' the full set of procedures, including import and export.
Option Strict Off
Option Explicit On

Imports System
Imports VelveTra.Base
Imports VelveTra.Support
Imports ACECommon.Constants
Imports ACECommon.Constants.SearchOperator

Namespace Production

    Public Class ProductionStrategyProcess
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Instantiate a new ProductionStrategyProcess object
        ''' </summary>
        ''' <param name="tstrUserName">the current username</param>
        ''' <param name="tstrConnectString">the database connect string</param>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' Only the first two table aliases are assigned; TableAlias3 and above are left
            ' untouched, unlike the container and template classes, which name child tables.
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            TableAlias1 = "ProductionStrategyProcess"
            TableAlias2 = "ProductionStrategyProcess_Meta"

            TableAliasSearch = "ProductionStrategyProcess"

            StoredProcInsert = "p_obj_productionstrategyprocess_insert"
            StoredProcUpdate = "p_obj_productionstrategyprocess_update"
            StoredProcDelete = "p_obj_productionstrategyprocess_delete"
            StoredProcSearch = "p_obj_productionstrategyprocess_search"
            StoredProcGetByID = "p_obj_productionstrategyprocess_getbyid"
            ' Import and export procedures are named here, whereas every other class in this
            ' namespace either blanks or omits them.
            StoredProcImport = "p_obj_productionstrategyprocess_import"
            StoredProcExport = "p_obj_productionstrategyprocess_export"
            StoredProcDeleteByID = "p_obj_productionstrategyprocess_deletebyid"
        End Sub


    End Class

End Namespace
