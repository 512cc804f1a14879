' Configures system object notes so they can be fetched by id and updated.
#Region " Imports "

Imports VelveTra.Base

#End Region

Namespace SystemSettings

Public Class SystemObjectNote
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "SystemObjectNote"
		TableAlias2 = "SystemObjectNote_Meta"
		TableAliasSearch = "SystemObjectNote"

		' Insert, delete and search are left unnamed; only update and get-by-id have procedures.
		StoredProcInsert = ""
		StoredProcUpdate = "p_obj_systemobjectnote_update"
		StoredProcDelete = ""
		StoredProcSearch = ""
		StoredProcGetByID = "p_obj_systemobjectnote_getbyid"

	End Sub

#End Region


End Class
End Namespace
