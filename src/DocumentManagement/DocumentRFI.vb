' Data access for RFIs that are stored as document transmittals. Each method builds a
' VelveTra.Support.Database command for a named stored procedure, adds the current UserName as
' @username plus its own arguments, and executes it against ConnectString. The constructor sets
' the inherited table aliases and CRUD procedure names, so base-class operations reach the
' transmittal, recipient, document and RFI revision tables. The DataSet-returning Get methods
' rename their result, and the Sub methods discard what the procedure returns. The custom-field
' overrides briefly point TableAlias1 at the RFI alias and then restore it, so every other method
' still sees the transmittal alias.
Namespace DocumentManagement
Public Class DocumentRFI : Inherits VelveTra.Base.BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        ' Passes the caller's user name and connection string up; every procedure call below sends
        ' that user name as @username and opens its command with that connection string.
        MyBase.New(tstrUserName, tstrConnectString, "", "")

        ' Aliases 1 and 2 name the transmittal header and its meta table. TableAlias1 is also what
        ' the custom-field overrides restore, so changing it here changes the value they reset it
        ' to.
        TableAlias1 = "DocumentTransmittal"
        TableAlias2 = "DocumentTransmittal_Meta"
        'TABLE ALIASES FOR RECIPIENTS
        TableAlias3 = "DocumentTransmittalRecipient"
        TableAlias4 = "DocumentTransmittalRecipient_Meta"

        ' The transmittal-to-document link tables get their own alias pair, next to the recipient
        ' pair above.
        TableAlias5 = "DocumentTransmittalDocument"
        TableAlias6 = "DocumentTransmittalDocument_Meta"

        ' RFI revisions use a separate alias pair and are not mixed into the transmittal tables.
        TableAlias7 = "RFIRevisions"
        TableAlias8 = "RFIRevisions_Meta"

        'SEARCH SORTING TABLE ALIAS ASSIGNMENTS
        TableAliasSearch = "DocumentTransmittal"


        'STORED PROCEDURES
        StoredProcInsert = "p_obj_document_rfi_insert"
        ' Insert, update, search and get-by-ID run RFI-specific procedures, but both delete
        ' procedures are the transmittal ones, so deleting an RFI goes through the transmittal
        ' delete path.
        StoredProcUpdate = "p_obj_document_rfi_update"
        StoredProcDelete = "p_obj_document_transmittal_delete"
        StoredProcSearch = "p_obj_document_rfi_search"
        StoredProcGetByID = "p_obj_document_rfi_getbyid"
        ' No import or export procedure is configured for this object.
        StoredProcImport = ""
        StoredProcExport = ""
        ' DeleteRevision executes this name directly and refuses to run if it has been cleared.
        StoredProcDeleteByID = "p_obj_document_transmittal_deletebyid"

    End Sub

    Public Function GetPendingTransmittal(pOption As Integer, pContactID As Integer, pDocumentID As Integer) As DataSet
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_pending_transmittal_wizard", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@bytype", pOption)
        objDatabase.Add("@contactID", pContactID)
        objDatabase.Add("@documentID", pDocumentID)

        GetPendingTransmittal = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetPendingTransmittal.DataSetName = "PendingWizard"

    End Function

    ''' <summary>
    ''' Returns the documents linked to one transmittal, renamed so its XML root reads
    ''' DocumentTransmittalDocument.
    ''' </summary>
    Public Function GetDocumentTransmittalDocuments(ByVal pintTransmittalID As Integer) As DataSet
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_getdocument", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)


        GetDocumentTransmittalDocuments = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetDocumentTransmittalDocuments.DataSetName = "DocumentTransmittalDocument"

    End Function

    ''' <summary>
    ''' Links a single document revision to a transmittal. DeleteDocumentTransmittalDocument takes
    ''' the same pair of IDs and sends them under the same parameter names.
    ''' </summary>
    Public Sub AddDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_adddocument", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Sub AddDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_addrecipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    ''' <summary>
    ''' Returns the transmittal's recipients under the DataSetName DocumentTransmittalRecipient.
    ''' </summary>
    Public Function GetDocumentTransmittalRecipients(ByVal pintTransmittalID As Integer) As DataSet
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_getrecipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)


        GetDocumentTransmittalRecipients = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetDocumentTransmittalRecipients.DataSetName = "DocumentTransmittalRecipient"

    End Function


    Public Sub AddDocumentTransmittalPackageRecipient(pintTransmittalID As Integer, intDocumentPakckageID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_addpackage_recipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", intDocumentPakckageID)
        objDatabase.Add("@transmittalID", pintTransmittalID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    ''' <summary>
    ''' Same parameter mapping as AddDocumentTransmittalPackageRecipient; the only difference is the
    ''' procedure it runs.
    ''' </summary>
    Public Sub AddDocumentTransmittalPackage(pintTransmittalID As Integer, intDocumentPakckageID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_addpackage", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", intDocumentPakckageID)
        objDatabase.Add("@transmittalID", pintTransmittalID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Sub AddDocumentTransmittalCopy(pintTransmittalID As Integer, intDocumentTransmittalID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_addtransmittal", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", intDocumentTransmittalID)
        objDatabase.Add("@transmittalID", pintTransmittalID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub
    Public Sub AddDocumentTransmittalCopyRecipient(pintTransmittalID As Integer, intDocumentPakckageID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_addtransmittal_recipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", intDocumentPakckageID)
        objDatabase.Add("@transmittalID", pintTransmittalID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub
    ''' <summary>
    ''' Removes the link created by AddDocumentTransmittalDocument for the same transmittal and
    ''' revision pair.
    ''' </summary>
    Public Sub DeleteDocumentTransmittalDocument(ByVal pintTransmittalID As Integer, ByVal intDocumentRevisionID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_deletedocument", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub
    ''' <summary>
    ''' Removes the recipient row for this contact; the ID pair matches
    ''' AddDocumentTransmittalRecipient.
    ''' </summary>
    Public Sub DeleteDocumentTransmittalRecipient(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_deleterecipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Sub SetRecipientTeamLeader(ByVal pintTransmittalID As Integer, ByVal intContactID As Integer, ByVal intIsLeader As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_set_teamleader", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintTransmittalID)
        objDatabase.Add("@ContactID", intContactID)
        objDatabase.Add("@IsLeader", intIsLeader)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Sub AddDocumentDistributionListRecipient(pintID As Integer, pintTransmittalID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_add_distribution_recipient", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", pintID)
        objDatabase.Add("@transmittalID", pintTransmittalID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Function GetTransmittalResponses(ByVal pintTransmittalID As Integer, Optional pintTransmittalRevisionID As Integer = 0) As DataSet
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_getresponses", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@TransmittalID", pintTransmittalID)
        objDatabase.Add("@documentTransmittalRevisionID", pintTransmittalRevisionID)

        GetTransmittalResponses = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)

        GetTransmittalResponses.DataSetName = "DocumentTransmittalResponses"

    End Function

    ''' <summary>
    ''' The transmittal, document revision and recipient IDs are all sent together, so the three
    ''' identify which pending entry is closed.
    ''' </summary>
    Public Sub RemoveOldPending(ByVal pintTransmittalID As Integer, pintDocumentRevisionID As Integer, pRecipientID As Integer)
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_transmittal_pending_done", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@DocumentTransmittalID", pintTransmittalID)
        objDatabase.Add("@DocumentRevisionID", pintDocumentRevisionID)
        objDatabase.Add("@RecipientID", pRecipientID)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)

    End Sub

    Public Function CreateRFIFromWizard _
    ( _
    ByVal objDataSet As DataSet, pName As String, pSentBy As Integer, pSubject As System.Object, pNotes As System.Object, pMulti As Integer, _
    pFinal As Integer, pResponseMessageID As Integer, pResponseDate As System.Object, pIntContractID As Integer, _
    Optional pFacilityID As Integer = 0, Optional pChangeOrderID As Integer = 0, Optional pLabelID As Integer = 0 _
    ) _
    As DataSet
        Dim objDatabase As New Support.Database("p_obj_document_rfi_wizard", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@xml", objDataSet.GetXml)
        objDatabase.Add("@name", pName)
        objDatabase.Add("@sentbyID", pSentBy)
        objDatabase.Add("@Subject", pSubject)
        objDatabase.Add("@Notes", pNotes)
        objDatabase.Add("@Multi", pMulti)
        objDatabase.Add("@Final", pFinal)
        objDatabase.Add("@ResponseMessageID", pResponseMessageID)
        ' Subject, Notes and ResponseDate are typed Object, so the caller chooses the exact value
        ' each parameter receives.
        objDatabase.Add("@ResponseDate", pResponseDate)
        objDatabase.Add("@ContractID", pIntContractID)
        ' The three optional IDs are added only when greater than 0. For example, pLabelID = 0
        ' sends no @LabelID at all, whereas @ContractID is always sent, even as 0.
        If pChangeOrderID > 0 Then
            objDatabase.Add("@ChangeOrderID", pChangeOrderID)
        End If
        If pLabelID > 0 Then
            objDatabase.Add("@LabelID", pLabelID)
        End If
        If pFacilityID > 0 Then
            objDatabase.Add("@FacilityID", pFacilityID)
        End If
        ' Unlike the Get methods, the procedure's DataSet is returned without setting a
        ' DataSetName.
        Return objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True)
    End Function

    ''' <summary>
    ''' Marks one transmittal as sent by its ID, using the same procedure as SetTransmittalAsSent.
    ''' </summary>
    Public Sub SetDocumentTransmittalAsSent(intDocumentTransmittalID As Integer)
        Dim objDatabase As New Support.Database("p_obj_document_transmittal_set_as_sent", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", intDocumentTransmittalID)
        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)
    End Sub

    Public Sub SetTransmittalAsSent(objLookupDataSet As DataSet)
        Dim objDatabase As New Support.Database("p_obj_document_transmittal_set_as_sent", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@id", 0)
        objDatabase.Add("@transmittals", objLookupDataSet.GetXml)

        Dim objResult As DataSet = CType(objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True), DataSet)
    End Sub

#Region "custom fields"
    ''' <summary>
    ''' Retrieves the user fields and data
    ''' </summary>
    Public Overrides Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
        ' TableAlias1 is set to DocumentRFI only for the base call, then put back to
        ' DocumentTransmittal, the value the constructor set and the rest of this class relies on.
        Me.TableAlias1 = "DocumentRFI"
        GetUserFieldData = MyBase.GetUserFieldData(pIntID)
        Me.TableAlias1 = "DocumentTransmittal"
    End Function
    ''' <summary>
    ''' Returns the user fields meta data
    ''' </summary>
    Public Overrides Function GetUserFields() As DataSet
        ' Same alias swap as GetUserFieldData, around the metadata read.
        Me.TableAlias1 = "DocumentRFI"
        GetUserFields = MyBase.GetUserFields()
        Me.TableAlias1 = "DocumentTransmittal"
    End Function
    ''' <summary>
    ''' Update the user field data of an entity based upon the dataset passed in
    ''' </summary>
    ''' <param name="tintEntityID">Entity ID to update</param>
    ''' <param name="objDataSet">Dataset to use for update</param>
    Public Overrides Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As System.Data.DataSet)
        ' Same alias swap, so the update runs under the DocumentRFI alias and the transmittal
        ' alias is back in place afterwards.
        Me.TableAlias1 = "DocumentRFI"
        MyBase.UpdateUserFieldData(tintEntityID, objDataSet)
        Me.TableAlias1 = "DocumentTransmittal"
    End Sub

    Public Overrides Sub UpdateUserFields(ByVal objDataSet As System.Data.DataSet)
        ' Same alias swap around the field-definition update.
        Me.TableAlias1 = "DocumentRFI"
        MyBase.UpdateUserFields(objDataSet)
        Me.TableAlias1 = "DocumentTransmittal"
    End Sub

#End Region

    ''' <summary>
    ''' Trim strips surrounding spaces, so " B " is sent as "B". strCurrentCode must not be Nothing,
    ''' or Trim throws NullReferenceException. The new code comes back as the untyped scalar.
    ''' </summary>
    Public Function GetNewRevision(strCurrentCode As String) As Object
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_new_revision", ConnectString, True, False, True)
        objDatabase.Add("@username", UserName)
        objDatabase.Add("@CurrentRevisionCode", strCurrentCode.Trim())
        Return objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
    End Function

    ''' <summary>
    ''' Execute returns the scalar as Object, and it is converted implicitly to Integer on return. A
    ''' Nothing result becomes 0, while a DBNull result fails the conversion.
    ''' </summary>
    Public Function AddRevised(intDocumentTransmittalID As Integer, intDocumentTransmittalRevisionID As Integer, intRevisionCodeID As Integer, strRevisedBy As String, strDetails As String) As Integer
        Dim objDatabase As New VelveTra.Support.Database("p_obj_document_rfi_revisor_update", ConnectString, True, False, True)

        objDatabase.Add("@username", UserName)
        objDatabase.Add("@documentTransmittalID", intDocumentTransmittalID)
        objDatabase.Add("@documentTransmittalrevisionID", intDocumentTransmittalRevisionID)
        objDatabase.Add("@revisioncodeID", intRevisionCodeID)
        objDatabase.Add("@revisedby", strRevisedBy)
        objDatabase.Add("@reviseddetails", strDetails)

        Return objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
    End Function

    Public Sub DeleteRevision(ByVal tintEntityRevisionID As Integer)
        If Me.StoredProcDeleteByID = "" Then
            Throw New Exception("Sorry, this object does not support this functionality")
        Else
            Dim objDatabase As New VelveTra.Support.Database(Me.StoredProcDeleteByID, ConnectString, True, False, True)

            objDatabase.Add("@username", UserName)
            objDatabase.Add("@transmittalRevisionID", tintEntityRevisionID)
            ' Nothing is returned to the caller; success is signalled only by the absence of an
            ' exception.
            objDatabase.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
        End If
    End Sub
End Class
End Namespace
