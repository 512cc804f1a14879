' Configures item classifications by naming their tables and stored procedures, including export
' and import, and adds no behaviour of its own.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings
''' <summary>
''' Access ItemClassification Objects
''' </summary>
Public Class ItemClassification
	Inherits BaseBusinessObject
#Region " Constructors "

	''' <summary>
	''' The names are assigned after the base constructor has run, so they replace any values it
	''' set.
	''' </summary>
	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "ItemClassification"
		TableAlias2 = "ItemClassification_Meta"
		TableAliasSearch = "ItemClassification"
		StoredProcInsert = "p_obj_ItemClassification_insert"
		StoredProcUpdate = "p_obj_ItemClassification_update"
		StoredProcDelete = "p_obj_ItemClassification_delete"
		StoredProcSearch = "p_obj_ItemClassification_search"
		StoredProcGetByID = "p_obj_ItemClassification_getbyid"
		StoredProcExport = "p_obj_ItemClassification_export"
		StoredProcImport = "p_obj_ItemClassification_import"
	End Sub

#End Region


End Class
End Namespace
