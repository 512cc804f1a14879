Imports VelveTra.Support.Database
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production
    ''' <summary>
    ''' Business object for lotting and releasing contract marks. Only search and get-by-id are
    ''' configured for the base. Lot, unlot, release and unrelease each call their own procedure.
    ''' </summary>
    Public Class Lotting
        Inherits BaseBusinessObject

        ''' <summary>
        ''' The aliases and procedure names are assigned after MyBase.New returns, so any logic in
        ''' the base constructor sees the base's own values rather than these. Blank procedure names
        ''' mark operations that this object does not configure.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, String.Empty, String.Empty)
            TableAlias1 = "ProductionLotting"
            TableAlias2 = "ProductionLotting_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAliasSearch = "ProductionLotting"
            StoredProcInsert = ""
            StoredProcUpdate = ""
            StoredProcDelete = ""
            StoredProcSearch = "p_obj_production_lotting_search"
            StoredProcGetByID = "p_obj_production_lotting_getbyid"
            StoredProcExport = ""
            StoredProcImport = ""
            StoredProcDeleteByID = ""
        End Sub

#Region "Lot Methods"
        ''' <summary>
        ''' Builds one procedure call from the user name, the listing ID and the instance flag. It
        ''' runs the call as a DataSet and returns that set under the name ContractListing.
        ''' </summary>
        Public Overridable Function GetUnlottedMarks(ByVal tintContractListingID As Integer, Optional ByVal displayInstances As Boolean = False) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_lotting_get_unlotted_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractListingID)
            objDatabase.Add("@DisplayInstances", displayInstances)

            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            ' DataSetName becomes the root element of the set's XML. All three mark getters set
            ' the same name, so callers can read unlotted, lotted and released results the same
            ' way.
            objDataReturn.DataSetName = "ContractListing"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Unlike the unlotted query, this call also filters by status.
        ''' </summary>
        Public Overridable Function GetLottedMarks(ByVal tintContractListingID As Integer, Optional ByVal pintStatusID As Integer = 0, Optional ByVal displayInstances As Boolean = False) As DataSet
            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_lotting_get_lotted_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractListingID)
            ' @StatusID is always sent, even at its default of 0. Optional values in LotMarks are
            ' different: they are left out when unset, and these are not.
            objDatabase.Add("@StatusID", pintStatusID)
            objDatabase.Add("@DisplayInstances", displayInstances)

            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.DataSetName = "ContractListing"
            Return objDataReturn
        End Function

        ''' <summary>
        ''' Takes no status or instance options. Only the user name and the listing ID reach the
        ''' procedure.
        ''' </summary>
        Public Overridable Function GetReleasedMarks(ByVal tintContractListingID As Integer) As DataSet

            Dim objDatabase As Database
            Dim objDataReturn As DataSet

            objDatabase = New Database("p_obj_production_lotting_get_released_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractListingID)

            objDataReturn = objDatabase.Execute(ResultType.DataSet, False, True)
            objDataReturn.DataSetName = "ContractListing"
            Return objDataReturn

        End Function

        ''' <summary>
        ''' Lots a quantity of one contract mark phase into a lot. Nothing is returned, even though
        ''' the call runs as a scalar.
        ''' </summary>
        Public Overridable Sub LotMarks(ByVal tintContractMarkID As Integer, ByVal tintContractMarkPhaseID As Integer, ByVal tdblQuantityToLot As Double, ByVal pintLotID As Integer, phaseID As Integer, ByVal markGuid As Guid, Optional ByVal pblnAutoRelease As Boolean = False)
            ' @id here carries the contract mark ID, not a listing ID as in the getters. The
            ' quantity is a Double, so a value such as 2.5 is passed as it stands. Example:
            ' LotMarks(10, 20, 2.5, 7, 3, Guid.Empty) sends no @MarkGUID and no @AutoRelease. The
            ' same call with True at the end adds @AutoRelease = 1.
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_production_lotting_lot_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractMarkID)
            objDatabase.Add("@ContractMarkPhaseID", tintContractMarkPhaseID)
            objDatabase.Add("@QuantityToLot", tdblQuantityToLot)
            objDatabase.Add("@lotid", pintLotID)
            objDatabase.Add("@PhaseID", phaseID)
            ' Nothing for a Guid is Guid.Empty, so an empty markGuid leaves @MarkGUID out.
            If markGuid <> Nothing Then objDatabase.Add("@MarkGUID", markGuid)
            ' @AutoRelease is only sent, as 1, when requested. False leaves the parameter out
            ' rather than sending 0.
            If pblnAutoRelease = True Then
                objDatabase.Add("@AutoRelease", 1)
            End If
            ' The value returned by Execute is discarded. The caller gets no lot or transaction ID
            ' back from this method.
            objDatabase.Execute(ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' The transaction ID is taken as a string and passed through unparsed.
        ''' </summary>
        Public Sub UnLotMarks(ByVal pstrTransactionID As String)
            ' Unlike LotMarks and the getters, this method is not Overridable, so a subclass
            ' cannot replace it.
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_production_lotting_unlot_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@TransactionID", pstrTransactionID)

            ' The call runs as a DataSet, but the result is dropped. Only the procedure's own
            ' effect on the data matters.
            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Same shape as UnLotMarks. Only the procedure name differs, so the two calls act on the
        ''' same kind of transaction ID.
        ''' </summary>
        Public Sub ReleaseMarks(ByVal pstrTransactionID As String)
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_production_lotting_release_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@TransactionID", pstrTransactionID)

            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' Releases by contract listing in one call, rather than by transaction like ReleaseMarks.
        ''' </summary>
        Public Sub ReleaseAllMarks(ByVal tintContractListingID As Integer)
            Dim objDatabase As Database

            ' @id is the contract listing ID, the same value the three getters take.
            objDatabase = New Database("p_obj_production_lotting_release_all_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", tintContractListingID)

            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

        ''' <summary>
        ''' The counterpart of ReleaseMarks. It takes the same transaction ID parameter and also
        ''' discards the result of Execute.
        ''' </summary>
        Public Sub UnReleaseMarks(ByVal pstrTransactionID As String)
            Dim objDatabase As Database

            objDatabase = New Database("p_obj_production_lotting_unrelease_marks", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@TransactionID", pstrTransactionID)

            objDatabase.Execute(ResultType.DataSet, False, True)
        End Sub

#End Region

    End Class
End Namespace
