' Configures item locations by naming their tables and their CRUD, export and import procedures,
' with no methods of its own.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings

''' <summary>
''' Access Item Location objects
''' </summary>
Public Class ItemLocation
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "ItemLocation"
		TableAlias2 = "ItemLocation_Meta"
		' The search alias is the same as the main table alias.
		TableAliasSearch = "ItemLocation"
		StoredProcInsert = "p_obj_ItemLocation_insert"
		StoredProcUpdate = "p_obj_ItemLocation_update"
		StoredProcDelete = "p_obj_ItemLocation_delete"
		StoredProcSearch = "p_obj_ItemLocation_search"
		StoredProcGetByID = "p_obj_ItemLocation_getbyid"
		StoredProcExport = "p_obj_ItemLocation_export"
		StoredProcImport = "p_obj_ItemLocation_import"
	End Sub

#End Region

End Class

End Namespace
