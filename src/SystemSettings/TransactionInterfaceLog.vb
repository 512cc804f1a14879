#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support

#End Region

Namespace SystemSettings
''' <summary>
''' Access Transaction Interface Log Objects
''' </summary>
Public Class TransactionInterfaceLog
	Inherits BaseBusinessObject

#Region " Constructors "

	''' <summary>
	''' Log entries can only be inserted and read; the update, delete, import, export and
	''' delete-by-id procedure names are left empty.
	''' </summary>
	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		' The base constructor receives the user name that Insert later reads back through the
		' inherited UserName property.
		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "TransactionInterfaceLog"
		TableAlias2 = "TransactionInterfaceLog_Meta"
		TableAliasSearch = "TransactionInterfaceLog"
		StoredProcInsert = "p_obj_TransactionInterfaceLog_insert"
		StoredProcUpdate = ""
		StoredProcDelete = ""
		StoredProcSearch = "p_obj_TransactionInterfaceLog_search"
		StoredProcGetByID = "p_obj_TransactionInterfaceLog_getbyid"
		StoredProcImport = ""
		StoredProcExport = ""
		StoredProcDeleteByID = ""
	End Sub

#End Region

#Region " Database Updates "

	''' <summary>
	''' Builds a call to the procedure in StoredProcInsert, adds the caller's user name and the five
	''' arguments, and returns the procedure's scalar result.
	''' </summary>
	Public Function Insert(ByVal pTransactionID As Integer, ByVal pTransactionInterfaceID As Integer, ByVal pLogTypeID As Integer, ByVal pLogEntry As String, ByVal pName As String) As String

		Dim lobjDatabase As Database

		' Depends on the constructor having set StoredProcInsert; the flag arguments match the
		' ones CopyRulesToVM passes.
		lobjDatabase = New Database(StoredProcInsert, ConnectString, True, False, True)
		' Callers never pass the user name; the inherited UserName value is always sent.
		lobjDatabase.Add("@UserName", UserName)
		lobjDatabase.Add("@TransactionID", pTransactionID)
		lobjDatabase.Add("@TransactionInterfaceID", pTransactionInterfaceID)
		lobjDatabase.Add("@LogTypeID", pLogTypeID)
		' pLogEntry maps to @LogDetails, not to a parameter with its own name, so rename the two
		' together.
		lobjDatabase.Add("@LogDetails", pLogEntry)
		lobjDatabase.Add("@Name", pName)
		' Assigning to the function name sets the return value; with no Try block here, any
		' exception from Execute goes straight to the caller.
		Insert = lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

	End Function

#End Region

End Class


End Namespace
