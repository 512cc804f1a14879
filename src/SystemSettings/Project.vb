' Configures projects with their table aliases and stored-procedure names.
#Region " Imports "

Imports VelveTra.Base

#End Region


Namespace SystemSettings
''' <summary>
''' Access Project Objects
''' </summary>
Public Class Project
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "Project"
		TableAlias2 = "Project_Meta"
		TableAliasSearch = "Project"
		StoredProcInsert = "p_obj_Project_insert"
		StoredProcUpdate = "p_obj_Project_update"
		StoredProcDelete = "p_obj_Project_delete"
		StoredProcSearch = "p_obj_Project_search"
		StoredProcGetByID = "p_obj_Project_getbyid"
		' A delete-by-id procedure is named here, but no export or import procedure is named.
		StoredProcDeleteByID = "p_obj_Project_deletebyid"
	End Sub

#End Region

End Class

End Namespace
