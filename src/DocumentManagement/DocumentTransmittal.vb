Namespace DocumentManagement

  ''' <summary>
  ''' Business object for a transmittal. The constructor names six tables, so a loaded dataset holds
  ''' the transmittal, its recipients and its documents, each with a meta table.
  ''' </summary>
  Public Class DocumentTransmittal
    Inherits VelveTra.Base.BaseBusinessObject

    'METHODS
    Public Function GetPendingTransmittal(pOption As Integer, pContactID As Integer, pDocumentID As Integer) As DataSet
      ' pOption is sent as @bytype. The contact and document ids are always sent as well, whatever
      ' the option is.
      Dim objDatabase As New Support.Database("p_obj_document_pending_transmittal_wizard", Me.ConnectString, True, False, True)
      ' Each method builds its own Support.Database for a single procedure call. The calls share
      ' nothing except the UserName and ConnectString of the base object.
      Dim objReturnDataSet As DataSet

      ' Every procedure in this class receives the caller's user name first, as @username, and
      ' then its own parameters.
      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@bytype", pOption)
      objDatabase.Add("@contactID", pContactID)
      objDatabase.Add("@documentID", pDocumentID)
      ' The set is renamed only after Execute returns, which relies on Execute handing back a
      ' DataSet object; a Nothing result would fail on the next line.
      objReturnDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      ' DataSet.GetXml writes DataSetName as the root element. This name is therefore what heads
      ' the XML if the set is later serialized, as CreateTransmittalFromWizard and
      ' SetTransmittalAsSent do with the sets they receive.
      objReturnDataSet.DataSetName = "PendingWizard"

      Return objReturnDataSet

    End Function
    Public Function GetDocumentTransmittalDocuments(ByVal pintTransmittalID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_getdocument", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      ' Here @id carries the transmittal id. The package, copy and distribution-list methods below
      ' send the other entity's id as @id and the transmittal as @transmittalID instead.
      objDatabase.Add("@id", pintTransmittalID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      ' The set name matches TableAlias5 in the constructor, the alias for transmittal documents.
      dtsEntities.DataSetName = "DocumentTransmittalDocument"

      Return dtsEntities
    End Function

    ''' <summary>
    ''' Links documents by revision id, whereas the package methods use the document id.
    ''' </summary>
    Public Sub AddDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_adddocument", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintTransmittalID)
      ' The key sent is a revision id. DeleteDocumentTransmittalDocument must be called with this
      ' same revision id to undo the link.
      objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)
      ' The Sub returns nothing, so a caller cannot learn from this method whether anything was
      ' added.
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub AddDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_addrecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintTransmittalID)
      ' The contact id is the recipient key. DeleteDocumentTransmittalRecipient and
      ' SetRecipientTeamLeader take the same transmittal and contact pair.
      objDatabase.Add("@ContactID", intContactID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Function GetDocumentTransmittalRecipients(ByVal pintTransmittalID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_getrecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintTransmittalID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      ' The set name matches TableAlias3 in the constructor, the alias for transmittal recipients.
      dtsEntities.DataSetName = "DocumentTransmittalRecipient"

      Return dtsEntities
    End Function

    Public Sub AddDocumentTransmittalPackageRecipient(ByVal pintTransmittalID As Integer, ByVal intDocumentPakckageID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_addpackage_recipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      ' Unlike the document and recipient methods, @id carries the package id here, not the
      ' transmittal id.
      objDatabase.Add("@id", intDocumentPakckageID)
      objDatabase.Add("@transmittalID", pintTransmittalID)

      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    ''' <summary>
    ''' This method takes the same arguments as AddDocumentTransmittalPackageRecipient and sends
    ''' them under the same parameter names; only the procedure differs.
    ''' </summary>
    Public Sub AddDocumentTransmittalPackage(ByVal pintTransmittalID As Integer, ByVal intDocumentPakckageID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_addpackage", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", intDocumentPakckageID)
      objDatabase.Add("@transmittalID", pintTransmittalID)

      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    Public Sub AddDocumentTransmittalCopy(ByVal pintTransmittalID As Integer, ByVal intDocumentTransmittalID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_addtransmittal", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", intDocumentTransmittalID)
      objDatabase.Add("@transmittalID", pintTransmittalID)

      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub AddDocumentTransmittalCopyRecipient(ByVal pintTransmittalID As Integer, ByVal intDocumentPakckageID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_addtransmittal_recipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", intDocumentPakckageID)
      objDatabase.Add("@transmittalID", pintTransmittalID)

      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Removes by revision id, matching the key used by AddDocumentTransmittalDocument.
    ''' </summary>
    Public Sub DeleteDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_deletedocument", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintTransmittalID)
      ' The value must be the revision id that was passed to AddDocumentTransmittalDocument. A
      ' document id, or another revision of the same document, is a different key.
      objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub DeleteDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_deleterecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintTransmittalID)
      ' This uses the same @id and @ContactID pair as AddDocumentTransmittalRecipient, so both
      ' calls address the same transmittal and contact.
      objDatabase.Add("@ContactID", intContactID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub SetRecipientTeamLeader(pintTransmittalID As Integer, intContactID As Integer, intIsLeader As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_set_teamleader", ConnectString, True, False, True)
      Dim rts As DataSet

      objDatabase.Add("@username", UserName)
      objDatabase.Add("@id", pintTransmittalID)
      objDatabase.Add("@ContactID", intContactID)
      ' intIsLeader is sent as an Integer, unchanged. No conversion to a Boolean happens here, so
      ' the procedure sees whatever value the caller passes.
      objDatabase.Add("@IsLeader", intIsLeader)
      rts = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Note the argument order: pintID comes first and the transmittal second, the reverse of every
    ''' other add method in this class.
    ''' </summary>
    Public Sub AddDocumentDistributionListRecipient(ByVal pintID As Integer, ByVal pintTransmittalID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_add_distribution_recipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintID)
      objDatabase.Add("@transmittalID", pintTransmittalID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Function GetTransmittalResponses(pintTransmittalID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_getresponses", ConnectString, True, False, True)
      Dim dstReturn As DataSet

      objDatabase.Add("@username", UserName)
      ' This getter sends the transmittal as @TransmittalID, not as the @id used by
      ' GetDocumentTransmittalDocuments and GetDocumentTransmittalRecipients.
      objDatabase.Add("@TransmittalID", pintTransmittalID)
      dstReturn = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dstReturn.DataSetName = "DocumentTransmittalResponses"
      Return dstReturn

    End Function
    ''' <summary>
    ''' All three ids are always sent; none of them is optional here.
    ''' </summary>
    Public Sub RemoveOldPending(pintTransmittalID As Integer, pintDocumentRevisionID As Integer, pRecipientID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_pending_done", ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", UserName)
      ' The parameter names here differ from those in the add methods: @DocumentTransmittalID and
      ' @RecipientID instead of @id and @ContactID.
      objDatabase.Add("@DocumentTransmittalID", pintTransmittalID)
      objDatabase.Add("@DocumentRevisionID", pintDocumentRevisionID)
      objDatabase.Add("@RecipientID", pRecipientID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub
    ''' <summary>
    ''' Sends the wizard selection as the dataset's XML along with the transmittal settings.
    ''' pResponseDate and pNotes are typed Object, and Database.Add picks its overload for them at
    ''' run time: each must hold a value (a Date, a String); DBNull.Value or Nothing makes it throw.
    ''' </summary>
    Public Function CreateTransmittalFromWizard(ByVal objDataSet As DataSet, ByVal pName As String, pSentBy As Integer, pReason As Integer,
                                                pAcknowledge As Integer, pResponse As Integer, pResponseDate As Object, pNotes As Object,
                                                pMulti As Integer, pFinal As Integer, pResponseMessageID As Integer, pCopies As Integer,
                                                pContractID As Integer, Optional pFacilityID As Integer = 0) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_wizard", ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", UserName)
      ' The whole selection travels as one XML string. Its root element is objDataSet.DataSetName
      ' and each table row becomes a child element, so the table and column names in the set must
      ' be the ones the procedure reads.
      objDatabase.Add("@xml", objDataSet.GetXml)
      objDatabase.Add("@name", pName)
      objDatabase.Add("@sentbyID", pSentBy)
      objDatabase.Add("@reasonID", pReason)
      objDatabase.Add("@Acknowledge", pAcknowledge)
      objDatabase.Add("@Response", pResponse)
      objDatabase.Add("@ResponseDate", pResponseDate)
      objDatabase.Add("@Notes", pNotes)
      objDatabase.Add("@Multi", pMulti)
      objDatabase.Add("@Final", pFinal)
      objDatabase.Add("@ResponseMessageID", pResponseMessageID)
      objDatabase.Add("@Copies", pCopies)
      ' Every parameter up to this point is always sent; only the facility is conditional. For
      ' example, a pFacilityID of -5 is also left out.
      objDatabase.Add("@ContractID", pContractID)
      ' The facility is sent only when it is positive. With the default of 0, the parameter is
      ' left out entirely rather than sent as 0.
      If pFacilityID > 0 Then
        objDatabase.Add("@FacilityID", pFacilityID)
      End If
      ' Unlike the getters above, the returned set keeps whatever name Execute gives it, because
      ' DataSetName is not set here.
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      Return dtsEntities
    End Function
    ''' <summary>
    ''' Marks a single transmittal by its id. SetTransmittalAsSent uses the same procedure for a
    ''' batch.
    ''' </summary>
    Public Sub SetDocumentTransmittalAsSent(ByVal intDocumentTransmittalID As Integer)
      ' Only @id is sent here. The batch form below reuses this procedure with @id fixed at 0 and
      ' the ids carried in @transmittals.
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_set_as_sent", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", intDocumentTransmittalID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub

    Public Sub SetTransmittalAsSent(ByVal objLookupDataSet As DataSet)
      Dim objDatabase As New Support.Database("p_obj_document_transmittal_set_as_sent", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      ' The id is fixed at 0, so no single transmittal is named. The ids to mark come from the XML
      ' in @transmittals instead.
      objDatabase.Add("@id", 0)
      ' Every row of every table in the lookup set goes into one XML string. Marking three
      ' transmittals therefore takes one call here, rather than three calls to
      ' SetDocumentTransmittalAsSent.
      objDatabase.Add("@transmittals", objLookupDataSet.GetXml())
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      ' Shares every procedure except search with DocumentPendingTransmittalSearch.
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentTransmittal"
      ' The six aliases pair each table with its _Meta table in order: 1 and 2 for the
      ' transmittal, 3 and 4 for recipients, 5 and 6 for documents.
      Me.TableAlias2 = "DocumentTransmittal_Meta"
      Me.TableAlias3 = "DocumentTransmittalRecipient"
      Me.TableAlias4 = "DocumentTransmittalRecipient_Meta"
      Me.TableAlias5 = "DocumentTransmittalDocument"
      Me.TableAlias6 = "DocumentTransmittalDocument_Meta"
      ' Search results reuse the name of the main table, alias 1.
      Me.TableAliasSearch = "DocumentTransmittal"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_transmittal_insert"
      Me.StoredProcUpdate = "p_obj_document_transmittal_update"
      Me.StoredProcDelete = "p_obj_document_transmittal_delete"
      Me.StoredProcSearch = "p_obj_document_transmittal_search"
      Me.StoredProcGetByID = "p_obj_document_transmittal_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcImport = "" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
      Me.StoredProcExport = "" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      ' Delete-by-id has its own procedure, separate from StoredProcDelete.
      Me.StoredProcDeleteByID = "p_obj_document_transmittal_deletebyid"

    End Sub
  End Class
End Namespace
