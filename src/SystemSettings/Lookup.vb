' Reads dropdown lookups and their values: an extended lookup with its values, the key of one
' value found by names, and lookups matched by name. The constructor names four tables: the
' lookup, its values and a meta table for each. Each method here builds its own Database object
' and sends the current user name.
#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support

#End Region

#Region " Lookup "
Namespace SystemSettings

''' <summary>
''' Access Dropdown Lookup Objects
''' </summary>
Public Class Lookup
	Inherits BaseBusinessObject

#Region " Constructors "

	Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

		MyBase.New(tstrUserName, tstrConnectString)

		TableAlias1 = "Lookup"
		TableAlias2 = "Lookup_Meta"
		TableAlias3 = "LookupValue"
		TableAlias4 = "LookupValue_Meta"
		TableAliasSearch = "Lookup"
		StoredProcInsert = "p_obj_Lookup_insert"
		StoredProcUpdate = "p_obj_Lookup_update"
		StoredProcDelete = "p_obj_Lookup_delete"
		StoredProcSearch = "p_obj_Lookup_search"
		StoredProcGetByID = "p_obj_Lookup_GetByID"
		StoredProcImport = "p_obj_lookup_import"
		StoredProcExport = "p_obj_lookup_export"

	End Sub

#End Region

#Region " Methods "

	''' <summary>
	''' Get a Lookup including any extended properties.  For example a Dependant, Hidden, Other Text or Default Value.
	''' </summary>
    ''' <param name="pintDependantID">Filter by an extra level of detail</param>
    Public Function GetExtendedLookup(ByVal tstrLookupName As String, Optional ByVal pintDependantID As Integer = 0) As DataSet
        Dim pobjDatabase As Database
        Dim pdsData As DataSet

        'New SP to return both Lookup and LookupValues
        pobjDatabase = New Database("p_obj_lookup_get_extended", ConnectString, True, False, True)

        pobjDatabase.Add("@username", UserName)
        pobjDatabase.Add("@lookup_name", tstrLookupName)
        ' The default 0 is still sent as @p1, so no dependant filter is expressed as zero rather
        ' than as a missing parameter.
        pobjDatabase.Add("@p1", pintDependantID)
        pdsData = pobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        ' The result is named Root even when it is empty; only the first table is renamed to
        ' Lookup, and any others keep the names Execute gave them.
        pdsData.DataSetName = "Root"
        If pdsData.Tables.Count <> 0 Then
            pdsData.Tables(0).TableName = "Lookup"
        End If

        Return pdsData

    End Function

    Public Function GetLookupValueKey(ByVal tstrLookupName As String, ByVal tstrLookupValueName As String) As Integer
        Dim pobjDatabase As Database

        pobjDatabase = New Database("p_obj_lookup_get_lookupvaluekey", ConnectString, True, False, True)
		pobjDatabase.Add("@username", UserName)
        pobjDatabase.Add("@lookupname", tstrLookupName)
        pobjDatabase.Add("@lookupvaluename", tstrLookupValueName)
        ' Takes the first column of the first row and converts it with CInt; when the procedure
        ' returns no rows, Rows(0) throws instead of giving a default key.
        GetLookupValueKey = CInt(pobjDatabase.Execute(Database.ResultType.DataSet, False, True).Tables(0).Rows(0)(0))

    End Function

    Public Function GetLookupsByName(ByVal tstrLookupName As String) As DataSet
        Dim pobjDatabase As Database

        pobjDatabase = New Database("p_obj_lookup_search_lookup", ConnectString, True, False, True)
        pobjDatabase.Add("@username", UserName)
        ' Rows and id are fixed at 0, so only the name changes between calls.
        pobjDatabase.Add("@rows", 0)
        pobjDatabase.Add("@id", 0)
		pobjDatabase.Add("@name", tstrLookupName)
		Return pobjDatabase.Execute(Database.ResultType.DataSet, False, True)

    End Function

#End Region
End Class

End Namespace

#End Region
