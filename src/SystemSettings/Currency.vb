' Binds currency records to their tables and stored procedures, and adds a lookup of currencies by
' name.
#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support

#End Region

Namespace SystemSettings

''' <summary>
''' Access Currency Objects
''' </summary>
Public Class Currency
    Inherits BaseBusinessObject

#Region " Constructors "

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "Currency"
        TableAlias2 = "Currency_Meta"
        TableAliasSearch = "Currency"
        StoredProcInsert = "p_obj_Currency_insert"
        StoredProcUpdate = "p_obj_Currency_update"
        StoredProcDelete = "p_obj_Currency_delete"
        StoredProcSearch = "p_obj_Currency_search"
        StoredProcGetByID = "p_obj_Currency_getbyid"

    End Sub

#End Region

#Region " Methods "

	''' <summary>
	''' Runs p_obj_currency_getbyname with the current user name and the given name, and returns the
	''' DataSet from Execute as it comes, without setting its DataSetName or table names.
	''' </summary>
	Public Function GetbyName(ByVal Name As String) As DataSet
        Dim pobjDatabase As Database

		pobjDatabase = New Database("p_obj_currency_getbyname", ConnectString, True, False, True)
		pobjDatabase.Add("@UserName", UserName)
		pobjDatabase.Add("@Name", Name)
		GetbyName = pobjDatabase.Execute(Database.ResultType.DataSet, False, True)

	End Function
#End Region

End Class

End Namespace
