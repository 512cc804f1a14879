Imports VelveTra.Base
Imports VelveTra.Support

Namespace ContractManagement
Public Class ContractManualCutting
    Inherits BaseBusinessObject
    Public Enum enuNestSourceType
        EstimateListing = 1
        PrelimListing
        DetailListing
    End Enum

    ''' <summary>
    ''' The inherited alias and stored-procedure name properties are all set to empty strings. The
    ''' methods below name their procedures directly, so they do not read these properties.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        TableAlias1 = ""
        TableAlias2 = ""
        TableAlias3 = ""
        TableAlias4 = ""
        TableAliasSearch = ""

        StoredProcInsert = ""
        StoredProcUpdate = ""
        StoredProcDelete = ""
        StoredProcSearch = ""
        StoredProcGetByID = ""
    End Sub

    Public Overloads Function GetByID(ByVal pSource As enuNestSourceType, ByVal pID As Integer, pItemID As Integer, ByVal pDataset As DataSet, ByVal pMode As Integer, Optional ByVal pSessionID As String = Nothing) As DataSet
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_getbyid", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@id", pID)
        objDatabase.Add("@ItemID", pItemID)
        If pSessionID IsNot Nothing Then
            objDatabase.Add("@SessionID", pSessionID)
        End If
        objDatabase.Add("@XML", pDataset.GetXml)
        ' IIf evaluates both branches and returns Object. For example, PrelimListing gives 0 and
        ' DetailListing gives 1.
        objDatabase.Add("@IsDetailed", IIf(pSource = enuNestSourceType.DetailListing, 1, 0))
        objDatabase.Add("@Mode", pMode)
        ' Execute returns Object, so the result is cast to DataSet before its tables are renamed.
        GetByID = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        ' The tables are renamed by position, so callers can use names such as
        ' Tables("Allocation"). The procedure must return at least five result sets, or indexing
        ' Tables(4) throws.
        With GetByID
            .Tables(0).TableName = "SessionID"
            .Tables(1).TableName = "UnCutMarks"
            .Tables(2).TableName = "ItemLengths"
            .Tables(3).TableName = "Allocation"
            .Tables(4).TableName = "ItemListing"
        End With
    End Function

    ''' <summary>
    ''' -1 marks an optional ID as not given, so a real ID of -1 can never be sent. 0 is sent like
    ''' any other value.
    ''' </summary>
    Public Sub Delete(ByVal pSessionID As String, ByVal pIgnoreChecks As Boolean, ByVal pMode As Integer, Optional ByVal pNestingResultAllocationID As Integer = -1, Optional ByVal pStockID As Integer = -1, Optional ByVal pNestingResultItemListingID As Integer = -1)
        ' If all three optional IDs stay at -1, only the user, session, flag and mode are sent.
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_deletebyid", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@SessionID", pSessionID)
        If pNestingResultAllocationID <> -1 Then
            objDatabase.Add("@NestingResultAllocationID", pNestingResultAllocationID)
        End If
        If pStockID <> -1 Then
            objDatabase.Add("@StockID", pStockID)
        End If
        If pNestingResultItemListingID <> -1 Then
            objDatabase.Add("@NestingResultItemListingID", pNestingResultItemListingID)
        End If
        ' pIgnoreChecks is sent as a Boolean here, while Insert converts the same flag to 0 or 1.
        objDatabase.Add("@IgnoreChecks", pIgnoreChecks)
        objDatabase.Add("@Mode", pMode)
        ' The scalar result is not read, so nothing from the delete reaches the caller unless
        ' Execute raises an error.
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub Insert(ByVal pSessionID As String, pItemID As Integer, pNestResultID As Integer, pDataset As DataSet, ByVal pIgnoreChecks As Boolean, ByVal pMode As Integer, Optional ByVal pNewLinkID As Integer = -1, Optional ByVal pSequenceID As Integer = -1, Optional ByVal pExistingLinkID As Integer = -1, Optional ByVal pExistingStockID As Integer = -1)
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_insert", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@SessionID", pSessionID)
        objDatabase.Add("@NestResultID", pNestResultID)
        ' The complete dataset is serialized with GetXml, including every table and row it holds,
        ' not only changed rows.
        objDatabase.Add("@XML", pDataset.GetXml)
        ' CInt(True) is -1 in Visual Basic, so Math.Abs turns True into 1 and False into 0.
        objDatabase.Add("@IgnoreChecks", Math.Abs(CInt(pIgnoreChecks)))
        objDatabase.Add("@ItemID", pItemID)
        ' pSequenceID is sent under the name @ReqSequenceID.
        If pSequenceID <> -1 Then
            objDatabase.Add("@ReqSequenceID", pSequenceID)
        End If
        If pNewLinkID <> -1 Then
            objDatabase.Add("@NewLinkID", pNewLinkID)
        End If
        If pExistingLinkID <> -1 Then
            objDatabase.Add("@ExistingLinkID", pExistingLinkID)
        End If
        If pExistingStockID <> -1 Then
            objDatabase.Add("@ExistingStockID", pExistingStockID)
        End If
        objDatabase.Add("@Mode", pMode)
        ' As in Delete, the scalar result is discarded.
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Always sends both session and item IDs. pCancel becomes 0 or 1 the same way as the ignore
    ''' flag in Insert, so True sends 1.
    ''' </summary>
    Public Sub Update(ByVal pSource As enuNestSourceType, ByVal pSessionID As String, pItemID As Integer, pNestResultID As Integer, ByVal pCancel As Boolean, ByVal pMode As Integer)
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_update", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@SessionID", pSessionID)
        objDatabase.Add("@NestResultID", pNestResultID)
        objDatabase.Add("@ItemID", pItemID)
        objDatabase.Add("@Cancel", Math.Abs(CInt(pCancel)))
        objDatabase.Add("@IsDetailed", IIf(pSource = enuNestSourceType.DetailListing, 1, 0))
        objDatabase.Add("@Mode", pMode)
        objDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Two calls that must run in this order. The first returns the uncut results for the session,
    ''' and that whole dataset, serialized with GetXml, is the input to the second. No transaction
    ''' spans the two calls here, so a failure in the second leaves whatever the first did in place.
    ''' pMode reaches only the first call.
    ''' </summary>
    Public Sub UpdateUncut(ByVal pSource As enuNestSourceType, pDataset As DataSet, pItemID As Integer, ByVal pSessionID As String, ByVal pMode As Integer)
        ' The caller's dataset is only input here. The procedure's result, not pDataset, is what
        ' the second call receives.
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_getuncutresults", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@SessionID", pSessionID)
        objDatabase.Add("@IsDetailed", IIf(pSource = enuNestSourceType.DetailListing, 1, 0))
        objDatabase.Add("@ItemID", pItemID)
        objDatabase.Add("@XML", pDataset.GetXml)
        objDatabase.Add("@Mode", pMode)
        ' ds is passed on unchanged. Its table names are left as Execute returned them, so its XML
        ' uses those default names.
        Dim ds As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)

        ' objDatabase is reused for a new instance, so the second call starts with no parameters
        ' from the first.
        objDatabase = New Support.Database("p_obj_contractnesting_uncut", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        ' Only the user name and the XML are sent. Session, item, detail flag and mode reach this
        ' procedure only through the content of ds.
        objDatabase.Add("@XML", ds.GetXml)
        objDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Expects four tables back, in the order named below.
    ''' </summary>
    Public Function GetUncut(ByVal pSource As enuNestSourceType, ByVal pDataset As DataSet, ByVal pMode As Integer) As DataSet
        ' Unlike GetByID, no session ID or item ID is sent. Only the user, the dataset XML, the
        ' detail flag and the mode are passed.
        Dim objDatabase As New Support.Database("p_obj_contractnesting_manualcut_getuncut", ConnectString, True, False, True)
        objDatabase.Add("@UserName", UserName)
        objDatabase.Add("@XML", pDataset.GetXml)
        objDatabase.Add("@IsDetailed", IIf(pSource = enuNestSourceType.DetailListing, 1, 0))
        objDatabase.Add("@Mode", pMode)
        ' The result is cast from Object as in GetByID. The renaming below fails if fewer than
        ' four tables are returned.
        GetUncut = CType(objDatabase.Execute(Database.ResultType.DataSet, False, True), DataSet)
        With GetUncut
            .Tables(0).TableName = "SessionID"
            .Tables(1).TableName = "ItemID"
            .Tables(2).TableName = "MarkItems"
            .Tables(3).TableName = "Items"
        End With
    End Function

End Class
End Namespace
