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
    ''' Beyond the lookup by mark item below, the class only sets inherited aliases and procedure
    ''' names in its constructor.
    ''' </summary>
    Public Class ProductionItem
        Inherits BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' Both arguments pass straight to the base constructor, and its two remaining string
            ' parameters are given empty strings.
            MyBase.New(tstrUserName, tstrConnectString, "", "")
            ' The main alias also serves as the search alias, and the meta alias is the main name
            ' with "_Meta" appended.
            TableAlias1 = "ProductionItem"
            TableAlias2 = "ProductionItem_Meta"
            TableAliasSearch = "ProductionItem"

            ' All eight procedure names follow the pattern p_obj_productionitem_ followed by the
            ' operation.
            StoredProcInsert = "p_obj_productionitem_insert"
            StoredProcUpdate = "p_obj_productionitem_update"
            StoredProcDelete = "p_obj_productionitem_delete"
            StoredProcSearch = "p_obj_productionitem_search"
            StoredProcGetByID = "p_obj_productionitem_getbyid"
            StoredProcImport = "p_obj_productionitem_import"
            StoredProcExport = "p_obj_productionitem_export"
            StoredProcDeleteByID = "p_obj_productionitem_deletebyid"
        End Sub


        ''' <summary>
        ''' Looks up items by mark item id. An empty strRunAsUser means the current user. Unlike the
        ''' strategy version, the data set and its tables keep the names the procedure result gives
        ''' them.
        ''' </summary>
        Public Overloads Function GetProductionItems(ByVal tintEntityID As Integer,
                                              Optional ByVal tblnCancelRecentlyUsed As Boolean = False,
                                              Optional ByVal strRunAsUser As String = "") As DataSet

            Dim lstrStoredProcedure As String
            Dim lobjDatabase As Database

            lstrStoredProcedure = "p_obj_productionitem_getbymarkitemid"

            ' Under Visual Basic string comparison Nothing equals "", so a Nothing argument also
            ' falls back to UserName.
            If strRunAsUser = "" Then
                strRunAsUser = UserName
            End If

            ' A new Database is built on each call, so no parameters carry over from one lookup to
            ' the next.
            lobjDatabase = New Database(lstrStoredProcedure, ConnectString, True, False, True)
            lobjDatabase.Add("@username", strRunAsUser)
            lobjDatabase.Add("@id", tintEntityID)


            ' CType lets a Nothing result pass through unchanged, while any other result that is
            ' not a DataSet raises InvalidCastException.
            Return CType(lobjDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        End Function


    End Class

End Namespace
