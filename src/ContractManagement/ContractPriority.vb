' Configures a contract-priority business object with three table alias names plus update and
' get-by-ID procedure names; no other procedure names are assigned here.
Namespace ContractManagement
Public Class ContractPriority
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
		MyBase.New(tstrUserName, tstrConnectString, "", "")

		TableAlias1 = "ContractPriority"
		TableAlias2 = "NonPrioritised"
		TableAlias3 = "Prioritised"

		StoredProcUpdate = "p_obj_contractpriority_update"
		StoredProcGetByID = "p_obj_contractpriority_getbyid"
	End Sub
End Class
End Namespace
