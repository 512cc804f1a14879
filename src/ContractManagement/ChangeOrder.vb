' Wraps the change-order stored procedures for the signed-in user. The constructor records ten
' table alias names and six standard procedure names on the inherited business object. Every other
' method builds its own `Support.Database` call to a dedicated procedure, adds `UserName` as the
' first parameter, and runs it. `BatchUpdate` and `refreshCorrespondanceGrid` send tabular data as
' one XML string produced by `DataSet.GetXml`, so the table and column names become the element
' names the procedure reads. No state is kept between calls apart from the inherited `UserName`
' and `ConnectString`.
Namespace ContractManagement
Public Class ChangeOrder
    Inherits Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ChangeOrder"
        TableAlias2 = "ChangeOrder_Meta"
        TableAlias3 = "Revision_History"
        TableAlias4 = "Impact"
        TableAlias5 = "Impact_Meta"
        TableAlias6 = "KeyRequirements"
        TableAlias7 = "ChangeOrderValuation"
        TableAlias8 = "ChangeOrderValuation_Meta"
        TableAlias9 = "ChildChangeOrder"
        TableAlias10 = "Correspondance"
        TableAliasSearch = "ChangeOrder"
        StoredProcInsert = "p_obj_contract_changeorder_insert"
        StoredProcUpdate = "p_obj_contract_changeorder_update"
        StoredProcSearch = "p_obj_contract_changeorder_search"
        StoredProcGetByID = "p_obj_contract_changeorder_getbyid"
        StoredProcDeleteByID = "p_obj_contract_changeorder_deletebyid"
        StoredProcDelete = "p_obj_contract_changeorder_delete"

    End Sub

    ''' <summary>
    ''' The whole `DataSet` goes over as a single XML parameter, so renaming a table or column in
    ''' `ds` changes what the procedure receives. The scalar result is discarded.
    ''' </summary>
    Public Sub BatchUpdate(ByVal ds As DataSet)

        Dim objDatabase As Support.Database = _
            New VelveTra.Support.Database _
            ("p_obj_contract_changeorder_batchupdate", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", ds.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Returns the procedure's result set unchanged, with no table renaming, so callers index
    ''' tables by position.
    ''' </summary>
    Public Function AddEstimate(ByVal ChangeOrderID As Integer, ByVal EstimateID As Integer) As DataSet
        Dim objDatabase As Support.Database = _
            New VelveTra.Support.Database _
            ("p_obj_contract_changeorder_addestimate", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ChangeOrderID", ChangeOrderID)
        objDatabase.Add("@EstimateID", EstimateID)
        Return objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
    End Function


    ''' <summary>
    ''' Runs for its side effect only; the scalar result is ignored.
    ''' </summary>
    Public Sub PublishToBudgets(ByVal ChangeOrderID As Integer)
        Dim objDatabase As Support.Database = _
            New VelveTra.Support.Database _
            ("p_obj_contract_changeorder_publishtobudgets", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@ChangeOrderID", ChangeOrderID)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub


    ''' <summary>
    ''' There is no `As` clause, so the return type is `Object` and holds whatever scalar the
    ''' procedure returns. `Trim` runs before sending, so a `Nothing` code raises
    ''' `NullReferenceException` here rather than reaching the database.
    ''' </summary>
    Public Function GetNewRevision(ByVal strCurrentCode As String)

        Dim objDatabase As Support.Database = _
            New VelveTra.Support.Database _
            ("p_obj_contract_changeorder_new_revision", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@CurrentRevisionCode", strCurrentCode.Trim)
        Return objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Function

    Public Function refreshCorrespondanceGrid(ByVal ChangeOrderID As Integer, _
                                                  ByVal CurrentGrid As DataTable) As DataSet
        'pass the current grid to the datasset
        Dim dsCurrenState As New DataSet
        ' A `DataTable` can belong to only one `DataSet`, so a copy is added. Adding a grid
        ' already owned by another `DataSet` would throw, and the copy also leaves the caller's
        ' grid untouched.
        dsCurrenState.Tables.Add(CurrentGrid.Copy)

        Dim objDatabase As Support.Database = _
            New VelveTra.Support.Database("p_obj_contract_changeorder_refreshcorrespondance", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", ChangeOrderID)
        objDatabase.Add("@xml", dsCurrenState.GetXml)
        Return objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

    End Function

End Class
End Namespace
