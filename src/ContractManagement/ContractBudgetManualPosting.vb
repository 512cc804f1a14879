Imports VelveTra.Support


Namespace ContractManagement
''' <summary>
''' Manual budget postings, set up by aliases and procedure names only. No search procedure is
''' assigned, although TableAliasSearch is set.
''' </summary>
Public Class ContractBudgetManualPosting
    Inherits VelveTra.Base.BaseBusinessObject
#Region "New"
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ContractBudgetTransactions" 'aka alias 1
        TableAlias2 = "ContractBudgetTransactions_Meta" 'aka alias 2  
        TableAliasSearch = "ContractBudgetTransactions"
        StoredProcInsert = "p_obj_contractbudget_manualposting_insert" ' Sub = insert
        StoredProcUpdate = "p_obj_contractbudget_manualposting_update" ' Sub = update / if this is empty then insert statement is if no update
        StoredProcDelete = "p_obj_contractbudget_manualposting_delete" ' Sub = delete
        StoredProcGetByID = "p_obj_contractbudget_manualposting_getbyid" ' Function = select by ID
        StoredProcDeleteByID = "p_obj_contractbudget_manualposting_deletebyid"
    End Sub
#End Region
End Class
End Namespace
