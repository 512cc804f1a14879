Imports VelveTra.Support

Namespace Item


    Public Class ItemLocationRuleVoortman
        Inherits Base.BaseBusinessObject

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="tstrUserName">User Name</param>
        ''' <param name="tstrConnectString">StruMIS Database Name</param>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            ' Rules and their parameters take aliases 1 to 4. No search alias or search procedure
            ' is assigned, and the procedures use the p_objVM_ prefix rather than p_obj_.
            MyBase.New(tstrUserName, tstrConnectString, "", "")

            'Objects own alias should be set in TableAlias1
            'When filtering relationship tables user defined data TableAlias1 will be replaced with that of the current relationship table.

            TableAlias1 = "ItemLocationRule"
            TableAlias2 = "ItemLocationRule_Meta"
            TableAlias3 = "ItemLocationRuleParameter"
            TableAlias4 = "ItemLocationRuleParameter_Meta"
            StoredProcInsert = "p_objVM_itemlocationrule_insert"
            StoredProcUpdate = "p_objVM_itemlocationrule_update"
            StoredProcDelete = "p_objVM_itemlocationrule_delete"
            StoredProcGetByID = "p_objVM_itemlocationrule_getbyid"
            StoredProcDeleteByID = "p_objVM_itemlocationrule_deletebyid"

        End Sub


    End Class

End Namespace
