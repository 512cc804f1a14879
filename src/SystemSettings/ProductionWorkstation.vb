' Configures production workstations by naming their tables and stored procedures, export and
' import included, with no further members.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings

''' <summary>
''' Access Production Workstation objects
''' </summary>
Public Class ProductionWorkstation
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		' The search alias matches the main table alias, and the meta table follows the same
		' naming pattern.
		TableAlias1 = "ProductionWorkstation"
		TableAlias2 = "ProductionWorkstation_Meta"
		TableAliasSearch = "ProductionWorkstation"
		StoredProcInsert = "p_obj_ProductionWorkstation_insert"
		StoredProcUpdate = "p_obj_ProductionWorkstation_update"
		StoredProcDelete = "p_obj_ProductionWorkstation_delete"
		StoredProcSearch = "p_obj_ProductionWorkstation_search"
		StoredProcGetByID = "p_obj_ProductionWorkstation_getbyid"
		StoredProcExport = "p_obj_ProductionWorkstation_export"
		StoredProcImport = "p_obj_ProductionWorkstation_import"
	End Sub

#End Region

End Class

End Namespace
