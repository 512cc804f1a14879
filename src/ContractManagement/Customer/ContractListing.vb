Namespace ContractManagement.Customer
''' <summary>
''' The table aliases use ContractListing, but user fields, restrictions and the business object
''' name all use CustomerListing.
''' </summary>
Public Class ContractListing
		Inherits Base.BaseBusinessObject

		Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

			MyBase.New(tstrUserName, tstrConnectString, "", "")

			' TableAlias1 is the alias that the user-field and restriction overrides below switch
			' to CustomerListing for the length of a base call.
			TableAlias1 = "ContractListing"
			TableAlias2 = "ContractListing_Meta"
			TableAlias3 = ""
			TableAlias4 = ""
			TableAlias5 = ""
			TableAlias6 = ""
			' TableAliasSearch is the same ContractListing alias as TableAlias1.
			TableAliasSearch = "ContractListing"
			' StoredProcInsert names p_obj_customer_listing_insert, but the Insert method below
			' runs p_obj_customer_listing_insert_alt directly and does not read this field.
			StoredProcInsert = "p_obj_customer_listing_insert"
			StoredProcUpdate = "p_obj_customer_listing_update"
			StoredProcDelete = "p_obj_customer_listing_delete"
			StoredProcSearch = "p_obj_customer_listing_search"
			StoredProcGetByID = "p_obj_customer_listing_getbyid"
			StoredProcDeleteByID = "p_obj_customer_listing_delete_byid"

		End Sub


		''' <summary>
		''' The dataset is named ContractListings; its tables keep the names the procedure gives
		''' them.
		''' </summary>
		Public Overridable Overloads Function GetListings(ByVal tintContractListingID As Integer, SplitPartQuoted As Boolean) As DataSet

			Dim objDatabase As Support.Database
			Dim tobjDataSet As DataSet

			' Each method builds its own Support.Database object for one named procedure, adds the
			' parameters in turn and then runs Execute once.
			objDatabase = New Support.Database("p_obj_customer_listing_get_listings", ConnectString, True, False, True)

			objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractListingID)
            objDatabase.Add("@SplitPartQuoted", SplitPartQuoted)

			tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
			' DataSet.GetXml uses the dataset name as the root element, so XML built from this
			' result is rooted at ContractListings.
			tobjDataSet.DataSetName = "ContractListings"

			Return tobjDataSet

        End Function


		''' <summary>
		'''  Used when global listing for a contract is required
		''' </summary>
		Public Overridable Overloads Function GetBatchListings(ByVal tintContractID As Integer) As DataSet

            Dim objDatabase As Support.Database
            Dim tobjDataSet As DataSet

            ' The @ids parameter has the same name as the one CustomerContractBatch fills from its
            ' ContractIDs string, but here it always carries exactly one contract.
            objDatabase = New Support.Database("p_obj_customer_listing_get_batch_listing", ConnectString, True, False, True)

            objDatabase.Add("@username", UserName)
            ' The single contract ID is sent as text because @ids takes a string.
            objDatabase.Add("@ids", tintContractID.ToString)

            tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
            ' Only the dataset is named here, so XML taken from it is rooted at
            ' ContractBatchListing while the tables keep the names the procedure gives them.
            tobjDataSet.DataSetName = "ContractBatchListing"

            Return tobjDataSet

        End Function

        ''' <summary>
        ''' User-field reads run with TableAlias1 set to CustomerListing, which matches
        ''' GetBusinessObjectName. Finally then writes the fixed name ContractListing, not the
        ''' earlier value, whether the base call returns or throws.
        ''' </summary>
        Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet

            TableAlias1 = "CustomerListing"
            Try
                ' Return inside Try still passes through Finally, so the base result reaches the
                ' caller only after the alias has been reset.
                Return MyBase.GetUserFieldData(pIntID)
            Finally
                TableAlias1 = "ContractListing"
            End Try

        End Function

        ''' <summary>
        ''' Follows the same swap as GetUserFieldData. Even if a caller had changed TableAlias1
        ''' beforehand, it reads ContractListing once this call is over.
        ''' </summary>
        Public Overrides Function GetUserFields() As System.Data.DataSet

            TableAlias1 = "CustomerListing"
            Try
                Return MyBase.GetUserFields
            Finally
                TableAlias1 = "ContractListing"
            End Try

        End Function

        Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)

            ' TableAlias1 is set back to ContractListing, not to its earlier value, and only when
            ' the base call returns normally.
            TableAlias1 = "CustomerListing"
            MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
            TableAlias1 = "ContractListing"

        End Sub

        ''' <summary>
        ''' Like UpdateUserFieldData, this has no Try block, so an exception from the base call
        ''' leaves TableAlias1 at CustomerListing for any later calls on this object.
        ''' </summary>
        Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)

            TableAlias1 = "CustomerListing"
            MyBase.UpdateUserFields(objDataSet)
            TableAlias1 = "ContractListing"

        End Sub

        Public Overrides ReadOnly Property GetBusinessObjectName As String
            Get
                ' Matches the CustomerListing alias used for user fields and restrictions.
                Return "CustomerListing"
            End Get
        End Property

        Public Function Insert(ByVal tintContractID As Integer) As Integer
			Dim objDatabase As Support.Database
			objDatabase = New Support.Database("p_obj_customer_listing_insert_alt", ConnectString, True, False, True)
			objDatabase.Add("@UserName", UserName)
			objDatabase.Add("@ID", tintContractID)
			' The scalar is converted implicitly to Integer on return.
			Return objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
        End Function

        ''' <summary>
        ''' Sends the customer ID and the EDI file ID and returns the procedure's scalar by
        ''' assigning it to the function name. That value is converted to Integer in the same way as
        ''' in Insert.
        ''' </summary>
        Public Function ContractInsert(ByVal intCustomerID As Integer,
        ByVal intEDIFileID As Integer) As Integer

            Dim objDatabase As Support.Database
            objDatabase = New Support.Database("p_obj_customer_listing_contract_insert", ConnectString, True, False, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@CustomerID", intCustomerID)
            objDatabase.Add("@EDIFileID", intEDIFileID)
            ContractInsert = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Function

        ''' <summary>
        ''' SessionGUID is passed to every CAD listing procedure in this class except the plate
        ''' logic call. The dataset the procedure returns is discarded.
        ''' </summary>
        Public Sub CADListingParse(ByVal tobjDataSet As DataSet, ByVal tnContractID As Integer, ByVal tnCadInterfaceID As Integer, ByVal SessionGUID As String)

            Dim objDatabase As Support.Database
            Dim dsRetuned As DataSet

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_parse", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            ' The whole dataset goes to the procedure as a single XML string, so the dataset and
            ' table names, which GetXml uses as element names, must match what the procedure
            ' reads.
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@ContractID", tnContractID)
            objDatabase.Add("@cadinterfaceid", tnCadInterfaceID)
            objDatabase.Add("@SessionGUID", SessionGUID)

            dsRetuned = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        End Sub

        Function CADListingGet(ByVal tnContractID As Integer, ByVal SessionGUID As String) As DataSet

            Dim objDatabase As Support.Database
            Dim tobjDataSet As DataSet

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_get", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ID", tnContractID)
            objDatabase.Add("@SessionGUID", SessionGUID)

            tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
            ' Expects three result sets in this order; fewer and the index lookups fail.
            tobjDataSet.Tables(0).TableName = "ContractPrelimCADListing"
            tobjDataSet.Tables(1).TableName = "ContractPrelimCADListing_Meta"
            tobjDataSet.Tables(2).TableName = "RecordTypeCounts"

            Return tobjDataSet

        End Function

        Function CADListingGet(ByVal tnContractID As Integer, ByVal pblnCountOnly As Boolean, ByVal SessionGUID As String) As Integer

            Dim objDatabase As Support.Database

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_get", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ID", tnContractID)
            objDatabase.Add("@CountOnly", pblnCountOnly)
            objDatabase.Add("@SessionGUID", SessionGUID)

            Return objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Function

        Public Sub CADListingDelete(ByVal tnContractListingID As Integer, ByVal SessionGUID As String, Optional tblnNewRecord As Boolean = False, Optional pintContractID As Integer = 0)

            Dim objDatabase As Support.Database
            Dim tobjDataSet As DataSet

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_delete", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ID", tnContractListingID)
            objDatabase.Add("@New", tblnNewRecord)
            objDatabase.Add("@ContractID", pintContractID)
            objDatabase.Add("@SessionGUID", SessionGUID)
            tobjDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' pobjDataSet is only read here and is never reassigned, despite being passed ByRef.
        ''' </summary>
        Public Sub CADListingRevalidateMarks(ByVal pintContractID As Integer, ByRef pobjDataSet As DataSet, ByVal pblnUserRevalidate As Boolean, ByVal SessionGUID As String)

            Dim objDatabase As Support.Database

            ' The dataset's XML, the contract ID and the user-revalidate flag are the only inputs.
            ' No result is read back into the dataset.
            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_revalidatemark", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@XML", pobjDataSet.GetXml)
            objDatabase.Add("@contractid", pintContractID)
            objDatabase.Add("@UserRevalidate", pblnUserRevalidate)
            objDatabase.Add("@SessionGUID", SessionGUID)
            objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        End Sub


        ''' <summary>
        ''' This call takes no SessionGUID, unlike the other CAD listing calls.
        ''' </summary>
        Public Sub CADListingPerformPlateLogic(ByVal tnContractID As Integer)

            Dim objDatabase As Support.Database

            ' This procedure name starts with p_obj_contract_prelimlisting, unlike the
            ' p_obj_customer_listing prefix of the other CAD listing procedures.
            objDatabase = New Support.Database("p_obj_contract_prelimlisting_cadlisting_plate_logic", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ID", tnContractID)
            objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        End Sub


        ''' <summary>
        ''' tobjDataSet is only serialised here and is never reassigned. tnInvalidMarksOnly is an
        ''' integer flag that defaults to 0.
        ''' </summary>
        Public Sub CADListingAutoMark(ByRef tobjDataSet As DataSet, ByVal tnAutoMarkingID As Integer, ByVal SessionGUID As String, Optional tnInvalidMarksOnly As Integer = 0)

            Dim objDatabase As Support.Database

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_automark", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@XML", tobjDataSet.GetXml)
            objDatabase.Add("@AutoMarking", tnAutoMarkingID)
            ' @InvalidMarksOnly is sent as the integer given and goes as 0 when the argument is
            ' omitted.
            objDatabase.Add("@InvalidMarksOnly", tnInvalidMarksOnly)
            objDatabase.Add("@SessionGUID", SessionGUID)

            objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        End Sub

        ''' <summary>
        ''' With only the first three arguments, the procedure gets PersistCrossReferences 1,
        ''' IgnoreInvalidMarks 0 and EDIFileID 0.
        ''' </summary>
        Public Function CADListingLoad(ByVal pintContractID As Integer, ByRef pobjDataSet As DataSet, ByVal SessionGUID As String, Optional ByVal pintPersistCrossReferences As Integer = 1, Optional ByVal pintIgnoreInvalidMarks As Integer = 0, Optional pintEDIFileID As Integer = 0) As Integer

            Dim objDatabase As Support.Database

            objDatabase = New Support.Database("p_obj_customer_listing_cadlisting_load", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@ContractID", pintContractID)
            objDatabase.Add("@PersistCrossReferences", pintPersistCrossReferences)
            objDatabase.Add("@IgnoreInvalidMarks", pintIgnoreInvalidMarks)
            objDatabase.Add("@EDIFileID", pintEDIFileID)
            objDatabase.Add("@SessionGUID", SessionGUID)


            ' The scalar from the load procedure becomes the Integer return value through
            ' assignment to the function name.
            CADListingLoad = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Function

        ''' <summary>
        ''' Runs the calculate procedure for a single listing ID. Execute asks for a scalar, but the
        ''' value is not kept.
        ''' </summary>
        Public Sub Calculate(ByVal tintContractListingID As Integer)

            Dim objDatabase As Support.Database
            objDatabase = New Support.Database("p_obj_customer_listing_calculate", ConnectString, True, False, True)
            objDatabase.Add("@UserName", UserName)
            objDatabase.Add("@ID", tintContractListingID)
            objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' The previous alias is saved and restored in Finally, so it comes back even when the base
        ''' call throws. Catch simply rethrows the exception unchanged.
        ''' </summary>
        Public Overrides Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)

            Dim tstrTableAlias1 As String = TableAlias1
            Try
                TableAlias1 = "CustomerListing"
                MyBase.UpdateUserRestrictionData(tintEntityID, objDataSet)
            Catch
                Throw
            Finally
                ' Because the saved value is restored rather than a fixed name, a caller that had
                ' set TableAlias1 to something other than ContractListing gets its own value back.
                TableAlias1 = tstrTableAlias1
            End Try
        End Sub

        Public Overrides Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet

            ' Same save-and-restore of TableAlias1 as in UpdateUserRestrictionData.
            Dim tstrTableAlias1 As String = TableAlias1
            Try
                TableAlias1 = "CustomerListing"
                ' The base result is computed with the CustomerListing alias, and Finally restores
                ' the saved alias before the value is handed to the caller.
                Return MyBase.GetUserRestrictionData(PIntID, FacilityID)
            Catch
                Throw
            Finally
                TableAlias1 = tstrTableAlias1
            End Try
        End Function

        Public Overrides Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)

            ' Same save-and-restore of TableAlias1 as in UpdateUserRestrictionData.
            Dim tstrTableAlias1 As String = TableAlias1
            Try
                TableAlias1 = "CustomerListing"
                ' A delete that throws still gets its alias restored by Finally before the
                ' exception leaves this method.
                MyBase.DeleteUserRestrictionData(tintEntityID)
            Catch
                Throw
            Finally
                TableAlias1 = tstrTableAlias1
            End Try
        End Sub

    End Class
End Namespace
