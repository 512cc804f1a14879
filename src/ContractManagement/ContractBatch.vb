Namespace ContractManagement
Public Class ContractBatch
    Inherits Base.BaseBusinessObject

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Only the update and get-by-id procedures are set up, so inserts, deletes and searches have
    ''' no procedure.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        '/ In this section you can provide the basic information relating to
        '/ the table used to store this business objects properties.
        TableAlias1 = "ContractBatch"
        TableAlias2 = "ContractBatch_Meta"
        TableAlias3 = "Contracts"
        TableAliasSearch = "ContractBatch"
        StoredProcInsert = ""
        StoredProcUpdate = "p_obj_contract_batch_update"
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = "p_obj_contract_batch_getbyid"
        StoredProcDeleteByID = ""
    End Sub
#End Region 'Constructors/Destructors

#Region "Methods"
    ''' <summary>
    ''' Retrieves contract batch data from the database
    ''' </summary>
    ''' <param name="ContractIDs">The ids of the contracts to retrieve</param>
    ''' <param name="strRunAsUser">Used to run this as another user rather than as the current user</param>
    ''' <returns>Returns a dataset with all contract batch data in it</returns>
    Public Overloads Function GetByID(ByVal ContractIDs As String, Optional ByVal strRunAsUser As String = "") As DataSet

        Dim objPrimary As System.Data.DataSet

        ' If Run As User not passed in then use UserName
        If strRunAsUser = "" Then strRunAsUser = UserName

        '-- Create database object, which will use Stored Procedures
        Dim objDb As New VelveTra.Support.Database(StoredProcGetByID, ConnectString)

        '-- Add parameters to database command
        objDb.Add("@username", strRunAsUser)
        ' All contract ids go to the procedure in one string.
        objDb.Add("@ids", ContractIDs)

        '-- Return results
        objPrimary = CType(objDb.Execute(VelveTra.Support.Database.ResultType.DataSet), DataSet)
        ' With TableAlias1 set in the constructor, this name is "ContractBatchObject".
        objPrimary.DataSetName = TableAlias1 & "Object"

        '-- Set the Table alias in each DataTable in the Dataset
        RenameDataTables(objPrimary)

        '-- Return the dataset
        GetByID = objPrimary

    End Function

    ''' <summary>
    ''' StripMetadata runs on the caller's dataset before it is serialised. The scalar result of the
    ''' update is discarded.
    ''' </summary>
    Public Overloads Sub Update(ByVal tobjDataSet As DataSet, ByVal ContractIDs As String)
        Dim objDb As Support.Database
        ' Remove Non-relevant data
        StripMetadata(tobjDataSet)
        objDb = New Support.Database(StoredProcUpdate, ConnectString)

        objDb.Add("@UserName", UserName)
        objDb.Add("@XML", tobjDataSet.GetXml)
        objDb.Add("@ids", ContractIDs)
        objDb.Execute(Support.Database.ResultType.Scalar)

    End Sub
#End Region 'Methods


End Class
End Namespace
