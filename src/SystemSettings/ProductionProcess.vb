' Configures production processes by naming their tables and stored procedures, including export
' and import, and adds nothing else.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings
''' <summary>
''' Access Routing Process objects
''' </summary>
Public Class ProductionProcess
	Inherits BaseBusinessObject

#Region " Constructors "

	''' <summary>
	''' The names are assigned after MyBase.New, so they replace any defaults set there.
	''' </summary>
	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "ProductionProcess"
		TableAlias2 = "ProductionProcess_Meta"
		TableAliasSearch = "ProductionProcess"
		StoredProcInsert = "p_obj_ProductionProcess_insert"
		StoredProcUpdate = "p_obj_ProductionProcess_update"
		StoredProcDelete = "p_obj_ProductionProcess_delete"
		StoredProcSearch = "p_obj_ProductionProcess_search"
		StoredProcGetByID = "p_obj_ProductionProcess_getbyid"
		StoredProcExport = "p_obj_ProductionProcess_export"
		StoredProcImport = "p_obj_ProductionProcess_import"
	End Sub

#End Region

End Class

End Namespace
