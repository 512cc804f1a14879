' Exposes system data ports for searching, with no extra tables and no write procedures.
#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support

#End Region

#Region " SystemDataPort "

Namespace SystemSettings

''' <summary>
''' Access System Data Port objects
''' </summary>
Public Class SystemDataPort
    Inherits BaseBusinessObject

#Region " Constructors "

    Public Sub New(tstrUserName As String, tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "SystemDataPort"
		' Blanks are set explicitly; elsewhere in this namespace an empty procedure name marks an
		' operation as unsupported.
		TableAlias2 = ""
		TableAlias3 = ""
		TableAliasSearch = "SystemDataPort"
		StoredProcInsert = ""
		StoredProcUpdate = ""
		StoredProcDelete = ""
		StoredProcSearch = "p_obj_systemdataport_search"
		StoredProcGetByID = ""
		StoredProcImport = ""
    End Sub

#End Region

End Class

End Namespace

#End Region
