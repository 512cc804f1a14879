' Handles customer listing marks and their sequences. The constructor sets four aliases plus
' insert, update, delete, get-by-ID and delete-by-ID procedure names. `GetByIDEx` reads
' `StoredProcGetByID` and `TableAlias1` from that setup, so it depends on the constructor's
' values. The remaining methods call their own status procedures directly with the user name and
' an ID.
Namespace ContractManagement.Customer
Public Class ContractCustomerMark
		Inherits Base.BaseBusinessObject

		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

			MyBase.New(tstrUserName, tstrConnectString, "", "")

			TableAlias1 = "ContractPrelimMark"
			TableAlias2 = "ContractPrelimMark_Meta"
			TableAlias3 = "ContractPrelimMarkSequence"
			TableAlias4 = "ContractPrelimMarkSequence_Meta"
			TableAlias5 = ""
			TableAlias6 = ""
			TableAliasSearch = "ContractPrelimMark"
			StoredProcInsert = "p_obj_customer_listing_mark_insert"
			StoredProcUpdate = "p_obj_customer_listing_mark_update"
			StoredProcDelete = "p_obj_customer_listing_mark_delete"
			StoredProcSearch = ""
			StoredProcGetByID = "p_obj_customer_listing_mark_getbyid"
			StoredProcDeleteByID = "p_obj_customer_listing_mark_deletebyid"

		End Sub

		''' <summary>
		''' Returns `Nothing` when no get-by-ID procedure is configured. Otherwise it sends both the
		''' item ID and the listing ID, and names the result `ContractPrelimMarkObject`
		''' (`TableAlias1` plus `"Object"`) before the inherited `RenameDataTables` runs.
		''' </summary>
		Public Overridable Overloads Function GetByIDEx(ByVal tintContractListingItemID As Integer, _
												ByVal tintContractListingID As Integer) As DataSet

			Dim objDatabase As Support.Database
			Dim tobjDataSet As DataSet

			If StoredProcGetByID = "" Then Return Nothing

			objDatabase = New Support.Database(StoredProcGetByID, ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@id", tintContractListingItemID)
			objDatabase.Add("@contractlistingid", tintContractListingID)

			tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			tobjDataSet.DataSetName = TableAlias1 & "Object"

			RenameDataTables(tobjDataSet)

			Return tobjDataSet

		End Function

		Public Sub UpdateItemStatus(ByVal tintSequenceID As Integer, ByVal tintStatus As Integer)
			Dim objDatabase As Support.Database

			objDatabase = New Support.Database("p_obj_customer_listing_mark_updatestatus", ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
			objDatabase.Add("@id", tintSequenceID)
			objDatabase.Add("@statusid", tintStatus)

			objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

		End Sub

        ''' <summary>
        ''' Expects two result tables, a mark table and a mark-sequence table, which are renamed by
        ''' position.
        ''' </summary>
        Public Function GetMarkStatus(ByVal tintMarkID As Integer) As DataSet

            Dim objDatabase As Support.Database
            Dim tobjDataSet As DataSet

            objDatabase = New Support.Database("p_obj_customer_listing_mark_status", ConnectString, True, False, True)

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintMarkID)

            tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

            tobjDataSet.Tables(0).TableName = "Mark"
            tobjDataSet.Tables(1).TableName = "MarkSequence"

            ' Links each mark to its sequences by `ContractPrelimMarkID`. No constraints are
            ' created, so sequence rows without a matching mark are still accepted.
            tobjDataSet.Relations.
                Add("MarkSequence", _
                    tobjDataSet.Tables(0).Columns("ContractPrelimMarkID"), _
                    tobjDataSet.Tables(1).Columns("ContractPrelimMarkID"), False)

            Return tobjDataSet

        End Function

End Class
End Namespace
