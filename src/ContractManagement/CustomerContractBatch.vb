Namespace ContractManagement
Public Class CustomerContractBatch
    Inherits Base.BaseBusinessObject

    ''' <summary>
    ''' Of the six procedure names, only update and get-by-id are set. The others are empty strings,
    ''' so the GetByID and Update overloads here are the operations that name a procedure.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = "ContractBatch"
        TableAlias2 = "ContractBatch_Meta"
        TableAlias3 = "Contracts"
        TableAliasSearch = "ContractBatch"
        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_customer_contract_batch_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_customer_contract_batch_getbyid"
        StoredProcDeleteByID = ""

    End Sub

    Public Overloads Function GetByID(ByVal ContractIDs As String, _
                        Optional ByVal strRunAsUser As String = "") As DataSet

        ' An empty or omitted strRunAsUser falls back to the current UserName, so a blank user is
        ' never sent.
        If strRunAsUser = "" Then strRunAsUser = UserName

        ' The procedure comes from StoredProcGetByID as set in the constructor, so changing that
        ' field changes which procedure runs.
        Dim objDatabase As Support.Database = _
            New Support.Database(StoredProcGetByID, ConnectString, True, False, True)
        objDatabase.Add("@username", strRunAsUser)
        objDatabase.Add("@ids", ContractIDs)
        Dim tobjDataSet As DataSet = _
            objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        ' With TableAlias1 set to ContractBatch, the dataset is named ContractBatchObject.
        ' RenameDataTables is then applied to it before it is returned.
        tobjDataSet.DataSetName = TableAlias1 & "Object"
        RenameDataTables(tobjDataSet)
        Return tobjDataSet

    End Function

    Public Overloads Sub Update(ByVal tobjDataSet As DataSet, ByVal ContractIDs As String)

        ' Metadata is stripped before the XML is built. ContractIDs is sent alongside it as @ids.
        StripMetadata(tobjDataSet)
        Dim objDatabase As Support.Database = _
            New Support.Database(StoredProcUpdate, ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@XML", tobjDataSet.GetXml)
        objDatabase.Add("@ids", ContractIDs)
        ' Execute asks for a scalar, but the value is not returned to the caller.
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub


End Class
End Namespace
