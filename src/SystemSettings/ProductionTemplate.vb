Imports VelveTra.Base
Imports VelveTra.Support

Namespace SystemSettings
''' <summary>
''' Access Production Template objects
''' </summary>
Public Class ProductionTemplate
	Inherits BaseBusinessObject
#Region " Constructors "

	''' <summary>
	''' Configures the full set of CRUD, search, export and import procedures for production
	''' template records.
	''' </summary>
	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		' The base constructor runs first, so the aliases and procedure names below are set on the
		' initialised base object.
		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "ProductionTemplate"
		TableAlias2 = "ProductionTemplate_Meta"
		TableAliasSearch = "ProductionTemplate"
		StoredProcInsert = "p_obj_ProductionTemplate_insert"
		StoredProcUpdate = "p_obj_ProductionTemplate_update"
		StoredProcDelete = "p_obj_ProductionTemplate_delete"
		StoredProcSearch = "p_obj_ProductionTemplate_search"
		StoredProcGetByID = "p_obj_ProductionTemplate_getbyid"
		' StoredProcDeleteByID is not assigned here, unlike in CostCode, so it keeps whatever
		' value the base class gives it.
		StoredProcExport = "p_obj_ProductionTemplate_export"
		StoredProcImport = "p_obj_ProductionTemplate_import"
	End Sub

#End Region

    Sub CopyRulesToVM(ByVal CleanCopy As Boolean)
        Try
            Dim lobjDatabase As Database

            ' Only the inherited ConnectString is used; unlike TransactionInterfaceLog.Insert, no
            ' @UserName parameter is sent.
            lobjDatabase = New Database("p_sup_VMCopyTemplateRules", ConnectString, True, False, True)
            lobjDatabase.Add("@CleanCopy", CleanCopy)
            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
        Catch tobjError As Exception
            ' A bare Throw rethrows the original exception with its stack trace intact, so
            ' database errors reach the caller unchanged.
            Throw

        End Try
    End Sub

End Class

End Namespace
