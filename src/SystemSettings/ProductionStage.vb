' Configures production stages with their table aliases and their CRUD, export and import
' procedure names.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings

''' <summary>
''' Access Routing Stage objects
''' </summary>
Public Class ProductionStage
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		' The base constructor runs first, and the assignments below then overwrite whatever it
		' set.
		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "ProductionStage"
		TableAlias2 = "ProductionStage_Meta"
		TableAliasSearch = "ProductionStage"
		StoredProcInsert = "p_obj_ProductionStage_insert"
		StoredProcUpdate = "p_obj_ProductionStage_update"
		StoredProcDelete = "p_obj_ProductionStage_delete"
		StoredProcSearch = "p_obj_ProductionStage_search"
		StoredProcGetByID = "p_obj_ProductionStage_getbyid"
		StoredProcExport = "p_obj_ProductionStage_export"
		StoredProcImport = "p_obj_ProductionStage_import"
	End Sub

#End Region

End Class

End Namespace
