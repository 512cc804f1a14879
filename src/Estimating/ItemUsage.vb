' Wraps the item-usage stored procedures on the shared business-object base. The constructor fills
' the inherited table aliases and procedure names. Each other method builds its own
' Support.Database call, adds the user name first and then its own parameters, and executes it.
' The copy and create batch calls run as scalar calls and drop the result. The two lookups return
' data sets, and the code renames the set and its first table so they can be found by alias.
Imports System.Data.SqlClient
Imports System.Data
Namespace Estimating
Public Class ItemUsage
    Inherits Base.BaseBusinessObject
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, Optional Chk_ticked As Boolean = False)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "ItemUsage"
        TableAlias2 = "ItemUsage_Meta"
        TableAlias3 = "ItemUsageItem"
        TableAlias4 = "ItemUsageItem_Meta"
        TableAlias5 = "ItemUsageProcess"
        TableAlias6 = "ItemUsageProcess_Meta"
        TableAlias7 = "ItemUsageFitting"
        TableAlias8 = "ItemUsageFitting_Meta"
        TableAlias9 = "ItemUsageFittingPercentage"
        TableAlias10 = "ItemUsageFittingPercentage_Meta"
        TableAliasSearch = "Estimate"

        ' Stored Proceudure Names
        StoredProcInsert = "p_obj_itemusage_insert"
        StoredProcUpdate = "p_obj_itemusage_update"
        StoredProcDelete = "p_obj_itemusage_delete"
        ' The flag picks the search procedure once, at construction. Unticked, which is the
        ' default, uses the grouped search. Ticked uses the plain one. Afterwards only a new
        ' assignment to StoredProcSearch changes the choice.
        If Chk_ticked = False Then
            StoredProcSearch = "p_obj_itemusage_search_Grouped"
        Else
            StoredProcSearch = "p_obj_itemusage_search"
        End If

        StoredProcGetByID = "p_obj_itemusage_getbyid"
        StoredProcDeleteByID = "p_obj_itemusage_deletebyid"
        StoredProcExport = "p_obj_itemusage_export"
        StoredProcImport = "p_obj_itemusage_import"
    End Sub
    Public Sub BatchUpdate_CopyUsage(ByVal tnTargetItemUsageID As Integer, ByVal tnSourceItemUsageID As Integer, ByVal pCopyLabour As Boolean, ByVal pCopyFittings As Boolean, ByVal pCopyFittingsPercentages As Boolean)
        Dim aDatabase As Support.Database
        ' Copying a usage onto itself is skipped silently: no procedure runs and the caller gets
        ' no signal.
        If tnTargetItemUsageID <> tnSourceItemUsageID Then
            aDatabase = New Support.Database("p_obj_itemusage_batchupdate_copyusage", ConnectString, True, False, True)
            aDatabase.Add("@username", UserName)
            aDatabase.Add("@TargetItemUsageID", tnTargetItemUsageID)
            aDatabase.Add("@SourceItemUsageID", tnSourceItemUsageID)
            aDatabase.Add("@CopyLabour", pCopyLabour)
            aDatabase.Add("@CopyFittings", pCopyFittings)
            aDatabase.Add("@CopyFittingsPercentages", pCopyFittingsPercentages)
            ' Runs only for its effect in the database; the scalar it returns is discarded.
            aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
        End If
    End Sub
    ''' <summary>
    ''' Has no same-ID guard like the copy, because the target here is an item and not a usage. The
    ''' name and the three flags are passed to the procedure unchanged.
    ''' </summary>
    Public Sub BatchUpdate_CreateUsage(ByVal tnTargetItemID As Integer, ByVal tnSourceItemUsageID As Integer, ByVal pUsageName As String, ByVal pCreateLabour As Boolean, ByVal pCreateFittings As Boolean, ByVal pCreateFittingsPercentages As Boolean)
        Dim aDatabase As Support.Database
        aDatabase = New Support.Database("p_obj_itemusage_batchupdate_createusage", ConnectString, True, False, True)
        aDatabase.Add("@username", UserName)
        aDatabase.Add("@TargetItemID", tnTargetItemID)
        aDatabase.Add("@SourceItemUsageID", tnSourceItemUsageID)
        aDatabase.Add("@UsageName", pUsageName)
        aDatabase.Add("@CreateLabour", pCreateLabour)
        aDatabase.Add("@CreateFittings", pCreateFittings)
        aDatabase.Add("@CreateFittingsPercentages", pCreateFittingsPercentages)
        aDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    Public Overridable Function GetByItemID(ByVal tintID As Integer) As DataSet
        'This function returns default and costed usages for a catalog item
        Dim aDatabase As Support.Database
        Dim aDataSet As DataSet
        Dim stringDatasetName As String

        aDatabase = New Support.Database("p_obj_itemusage_getby_itemid", ConnectString, True, False, True)
        aDatabase.Add("@username", UserName)
        aDatabase.Add("@id", tintID)
        aDataSet = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' Names the set after the first alias, giving "ItemUsageObject". Nesting names its sets
        ' with the same pattern.
        stringDatasetName = TableAlias1 & "Object"
        aDataSet.DataSetName = stringDatasetName
        Return aDataSet
    End Function
    ''' <summary>
    ''' Reads four slots in order: rows, id, name, facility. A DBNull slot leaves that parameter out
    ''' of the call. An array with fewer than four elements raises an index error.
    ''' </summary>
    Public Function Search_Ex(ByVal tarrParameters() As Object) As DataSet
        Dim aDatabase As Support.Database
        Dim aDataSet As DataSet
        Dim strName As Object

        aDatabase = New Support.Database("p_obj_itemusage_search_ex", ConnectString, True, False, True)
        aDatabase.Add("@username", UserName)

        If Not IsDBNull(tarrParameters(0)) Then aDatabase.Add("@rows", tarrParameters(0))
        If Not IsDBNull(tarrParameters(1)) Then aDatabase.Add("@id", tarrParameters(1))
        If Not IsDBNull(tarrParameters(2)) Then
            strName = tarrParameters(2)
            ' An empty name is sent as "*". So DBNull sends no name at all, while "" sends "*".
            ' Len of Nothing is 0, so Nothing is also sent as "*".
            If Len(strName) = 0 Then strName = "*"
            aDatabase.Add("@name", strName)
        End If

        If Not IsDBNull(tarrParameters(3)) Then
            ' The facility is sent only when it is positive. For example, 0 is dropped just like
            ' DBNull, while 7 is sent. CInt throws if the slot holds a non-numeric value.
            If CInt(tarrParameters(3)) > 0 Then
                aDatabase.Add("@FacilityID", tarrParameters(3))
            End If
        End If

        aDataSet = aDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' Unlike GetByItemID, this set takes the bare alias "ItemUsage" without the "Object"
        ' suffix.
        aDataSet.DataSetName = TableAlias1

        ' The first table is renamed to the search alias "Estimate" only when at least one table
        ' came back and a search alias is set.
        If aDataSet.Tables.Count >= 1 And TableAliasSearch <> "" Then
            aDataSet.Tables(0).TableName = TableAliasSearch
        End If

        Return aDataSet
    End Function
End Class

End Namespace
