' Configures roles across five tables: the role, its meta table, role objects, their actions and
' role reports. After a load by id it links role objects to their actions.
#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support

#End Region

#Region " Role "
Namespace SystemSettings


''' <summary>
''' Access Role objects
''' </summary>
Public Class Role
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "Role"
		TableAlias2 = "Role_Meta"
		TableAlias3 = "RoleObject"
		TableAlias4 = "RoleObjectAction"
		TableAlias5 = "RoleReport"
        TableAliasSearch = "Role"
        StoredProcInsert = "p_obj_role_insert"
        StoredProcUpdate = "p_obj_role_update"
        StoredProcDelete = "p_obj_role_delete"
        StoredProcSearch = "p_obj_role_search"
        StoredProcGetByID = "p_obj_role_getbyid"
        StoredProcImport = "p_obj_role_import"
		StoredProcExport = "p_obj_role_Export"
		StoredProcDeleteByID = "p_obj_role_deletebyid"

	End Sub

#End Region

#Region " Overrides "

	Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
        Dim tdstData As DataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)
		' With at least four tables, a relation named RoleObjectAction joins RoleObject to
		' RoleObjectAction on SystemObjectID. The tables are looked up by name, and because Add
		' creates constraints by default, parent ids must be unique and each child id must exist
		' in the parent, or Add throws.
		If tdstData.Tables.Count >= 4 Then
			tdstData.Relations.Add("RoleObjectAction", tdstData.Tables("RoleObject").Columns("SystemObjectID"), _
			 tdstData.Tables("RoleObjectAction").Columns("SystemObjectID"))
		End If
		Return tdstData
	End Function

#End Region

End Class

End Namespace

#End Region
