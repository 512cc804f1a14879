' Represents a roll reference with its items and lines, configured for the inherited helpers
' through the constructor's alias and procedure names. Two extra queries search a supplier's items
' and fetch roll references for nesting. Each names its first table only when the procedure
' returns at least one table.
Namespace Suppliers

	Public Class RollReference
		Inherits Base.BaseBusinessObject

#Region " Constructor "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "RollReference"
            TableAlias2 = "RollReference_Meta"
            TableAlias3 = "RollReferenceItem"
            TableAlias4 = "RollReferenceItem_Meta"
            TableAlias5 = "RollReferenceLine"
            TableAlias6 = "RollReferenceLine_Meta"
            TableAliasSearch = "RollReferenceSearch"
            StoredProcInsert = "p_obj_rollreference_insert"
            StoredProcUpdate = "p_obj_rollreference_update"
            StoredProcDelete = "p_obj_rollreference_delete"
            StoredProcSearch = "p_obj_rollreference_search"
            StoredProcGetByID = "p_obj_rollreference_getbyid"
            StoredProcDeleteByID = "p_obj_rollreference_deletebyid"
        End Sub
#End Region

#Region " Properties "
#End Region

#Region " Public Functions "

		Public Function GetSupplierItems(ByVal rows As Integer _
																		, ByVal SupplierID As Integer _
																		, ByVal ItemName As String _
																		, ByVal sectiontype As Integer _
																		, ByVal SectionSize As String _
																		, ByVal itemid As Integer) As DataSet


			Dim tobjDatabase As New Support.Database("p_obj_ItemSupplier_Search", ConnectString, True, False, True)
			Dim tobjDataSet As DataSet

			tobjDatabase.Add("@username", UserName)
			tobjDatabase.Add("@rows", rows)
			tobjDatabase.Add("@id", SupplierID)
			tobjDatabase.Add("@name", ItemName)
			tobjDatabase.Add("@P1", sectiontype)
			tobjDatabase.Add("@P2", SectionSize)
			tobjDatabase.Add("@P3", itemid)


			tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			' An empty result comes back as a DataSet with no tables, instead of failing on
			' Tables(0).
			If tobjDataSet.Tables.Count <> 0 Then
				tobjDataSet.Tables(0).TableName = "SUPPLIERITEMS"
			End If
			Return tobjDataSet
		End Function

    Public Function GetForNesting(ByVal RollReferences As DataSet, Optional GetRollRef As Byte = 0) As DataSet
      Dim tobjDatabase As New Support.Database("p_obj_rollreference_get_for_nesting", ConnectString, True, False, True)
      Dim tobjDataSet As DataSet

      tobjDatabase.Add("@username", UserName)
      tobjDatabase.Add("@xml", RollReferences.GetXml)
      If GetRollRef > 0 Then
        tobjDatabase.Add("@GetRollRef", CInt(GetRollRef))
      End If
      tobjDataSet = tobjDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      If tobjDataSet.Tables.Count <> 0 Then
        tobjDataSet.Tables(0).TableName = "RollingReferences"
      End If
      Return tobjDataSet
    End Function

#End Region

#Region " Private Functions "
#End Region
  End Class
End Namespace
