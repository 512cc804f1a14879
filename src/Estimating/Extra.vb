Imports VelveTra.Base
Imports VelveTra.Support

Namespace Estimating
''' <summary>
''' Extra object. Besides the standard procedures it has search, import and export procedures set.
''' </summary>
Public Class Extra
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "Extra"
        TableAlias2 = "Extra_Meta"
        ' Search results use the same alias as the main table.
        TableAliasSearch = "Extra"

        'MUST HAVE THIS
        StoredProcInsert = "p_obj_Extra_insert"
        StoredProcUpdate = "p_obj_Extra_update"
        StoredProcDelete = "p_obj_Extra_delete"
        StoredProcSearch = "p_obj_Extra_search"
        StoredProcGetByID = "p_obj_Extra_getbyid"
        StoredProcImport = "p_obj_Extra_import"
        StoredProcExport = "p_obj_Extra_export"
        StoredProcDeleteByID = "p_obj_extra_deletebyid"

    End Sub

    ''' <summary>
    ''' Returns the extratypes that this user has access to based on the Supplier Expiry Date.
    ''' If the Expiry Date has passed, the User only has access to gross/trimmed.
    ''' i.e p_obj_extra_getextratypes_search
    ''' Retrieving the Metadata for just the ExtraTypes.
    ''' </summary>
    ''' <returns>Dataset containing ExtraTypes</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	2009-05-21	Created
    ''' </history>
    Public Function GetExtraTypesEx() As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet
        objData = New Database("p_obj_extra_getextratypes_search", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        ' Renames only when the procedure returns a table. Otherwise the empty DataSet comes back
        ' as is.
        If objDataSet.Tables.Count <> 0 Then
            objDataSet.Tables(0).TableName = "ExtraTypes"

        End If
        Return objDataSet

    End Function

    ''' <summary>
    ''' Returns a dataset containing a list of CALCULATIONTYPE
    ''' for search/import/export results
    ''' Retrieving the Metadata for just the Calculation Type
    ''' </summary>
    ''' <returns>Dataset containing ExtraTypes</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	2011-04-21	Created
    ''' </history>
    Public Function GetCalculationTypesEx() As DataSet
        Dim objData As Database
        Dim objDataSet As DataSet
        objData = New Database("p_obj_extra_getcalculationtypes_search", ConnectString, True, False, True)
        objData.Add("@username", UserName)
        objDataSet = objData.Execute(Database.ResultType.DataSet, False, True)
        ' As in GetExtraTypesEx, the rename happens only when a table is returned.
        If objDataSet.Tables.Count <> 0 Then
            objDataSet.Tables(0).TableName = "CALCULATIONTYPE"

        End If
        Return objDataSet

    End Function

End Class
End Namespace
