' Configures a contract-bundle business object with two table aliases and only update and
' get-by-ID procedure names; every other alias and procedure name is set to an empty string.
Namespace ContractManagement
Public Class ContractBundle
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ContractBundle"
        TableAlias2 = "ContractBundle_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAliasSearch = "ContractBundle"
        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_contract_bundle_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_contract_bundle_getbyid"
        StoredProcDeleteByID = ""

    End Sub

End Class
End Namespace
