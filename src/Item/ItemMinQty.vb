Imports VelveTra.Support
Imports Library.Interface
Imports Library.Utility
Imports System.Data.OleDb
Imports StruMISWebClient.WebClient
Imports StruMIS

Namespace Item

    Public Class ItemMinQty
        Inherits Base.BaseBusinessObject

        ''' <summary>
        ''' Unlike the other classes, TableAlias2 here is Item and the object's own meta table is
        ''' TableAlias3.
        ''' </summary>
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            'Objects own alias should be set in TableAlias1
            'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

            TableAlias1 = "MinimumQuantity"
            TableAlias2 = "Item"
            TableAlias3 = "MinimumQuantity_Meta"
            TableAliasSearch = "MinimumQuantity"
            StoredProcInsert = "p_obj_MinQuantity_insert"
            StoredProcUpdate = "p_obj_MinQuantity_update"
            StoredProcDelete = "p_obj_MinQuantity_delete"
            StoredProcSearch = "p_obj_MinQuantity_search"
            StoredProcGetByID = "p_obj_MinQuantity_getbyid"
            StoredProcDeleteByID = "p_obj_MinQuantity_deletebyid"

        End Sub

    End Class

End Namespace
