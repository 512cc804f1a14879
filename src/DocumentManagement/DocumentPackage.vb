' Wraps the stored procedures that manage a document package: its recipients, its documents, a
' reason value, team-leader flags and saving a copy from XML. Each method builds its own
' Support.Database call and always passes the inherited UserName. Most methods pass the package ID
' as @id, and each either returns the result or discards it. No state is kept between calls beyond
' what the constructor gives the base class: the table aliases and the insert, update, delete,
' search and get-by-id procedure names for the package itself.
Namespace DocumentManagement

  Public Class DocumentPackage
    Inherits VelveTra.Base.BaseBusinessObject

    'METHODS
    Public Function GetDocumentPackageRecipients(ByVal pintPackageID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_package_getrecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dtsEntities.DataSetName = "DocumentTransmittalRecipient"

      Return dtsEntities
    End Function
    ''' <summary>
    ''' Returns one value for the package; the scalar from Execute is converted implicitly to
    ''' Integer, so a result that cannot convert raises an error here rather than coming back as 0.
    ''' </summary>
    Public Function GetDocumentPackageReason(ByVal pintPackageID As Integer) As Integer
      Dim objDatabase As New Support.Database("p_obj_document_package_getreason", Me.ConnectString, True, False, True)
      Dim rtn As Integer

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      rtn = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
      Return rtn
    End Function

    ''' <summary>
    ''' Adds contact intContactID to the recipients of package pintPackageID; the scalar the
    ''' procedure yields is not returned to the caller.
    ''' </summary>
    Public Sub AddDocumentPackageRecipient(ByVal pintPackageID As Integer, ByVal intContactID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_package_addrecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      objDatabase.Add("@ContactID", intContactID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    Public Sub AddDocumentDistributionListRecipient(ByVal pintID As Integer, ByVal pintPackageID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_package_add_distribution_recipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintID)
      objDatabase.Add("@packageID", pintPackageID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' Removes one contact from the package's recipients, using the same argument mapping as
    ''' AddDocumentPackageRecipient.
    ''' </summary>
    Public Sub DeleteDocumentPackageRecipient(ByVal pintPackageID As Integer, ByVal intContactID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_package_deleterecipient", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      objDatabase.Add("@ContactID", intContactID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    ''' <summary>
    ''' This method and the revision variant both name their result DocumentTransmittalDocument, so
    ''' code that reads the DataSet by name accepts either one.
    ''' </summary>
    Public Function GetDocumentPackageDocuments(ByVal pintPackageID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_package_getdocument", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dtsEntities.DataSetName = "DocumentTransmittalDocument"

      Return dtsEntities
    End Function
    ''' <summary>
    ''' Takes the same parameters as GetDocumentPackageDocuments; only the procedure differs.
    ''' </summary>
    Public Function GetDocumentPackageDocumentsRevision(ByVal pintPackageID As Integer) As DataSet
      Dim objDatabase As New Support.Database("p_obj_document_package_getdocument_revision", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      dtsEntities.DataSetName = "DocumentTransmittalDocument"

      Return dtsEntities
    End Function

    ''' <summary>
    ''' Returns the first column of the first row of the first table; for example, if the procedure
    ''' selects one row holding 57, the method returns 57. A missing table or row, a database error
    ''' or a value that will not convert to Integer all land in the Catch and give 0, so 0 means no
    ''' usable result.
    ''' </summary>
    Public Function AddDocumentPackageDocument(ByVal pintPackageID As Integer, ByVal intDocumentID As Integer) As Integer
      Try
        Dim objDatabase As New Support.Database("p_obj_document_package_adddocument", Me.ConnectString, True, False, True)
        Dim dtsEntities As DataSet

        objDatabase.Add("@username", Me.UserName)
        objDatabase.Add("@id", pintPackageID)
        objDatabase.Add("@DocumentID", intDocumentID)
        dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)

        Return dtsEntities.Tables(0).Rows(0).Item(0)

      Catch ex As Exception
        Return 0
      End Try
    End Function

    ''' <summary>
    ''' Removes document intDocumentID from the package; the scalar result is discarded.
    ''' </summary>
    Public Sub DeleteDocumentPackageDocument(ByVal pintPackageID As Integer, ByVal intDocumentID As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_package_deletedocument", Me.ConnectString, True, False, True)
      Dim dtsEntities As DataSet

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", pintPackageID)
      objDatabase.Add("@DocumentID", intDocumentID)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub

    Public Sub SetRecipientTeamLeader(pintPackageID As Integer, intContactID As Integer, intIsLeader As Integer)
      Dim objDatabase As New Support.Database("p_obj_document_package_set_teamleader", ConnectString, True, False, True)
      Dim rts As DataSet

      objDatabase.Add("@username", UserName)
      objDatabase.Add("@id", pintPackageID)
      objDatabase.Add("@ContactID", intContactID)
      objDatabase.Add("@IsLeader", intIsLeader)
      rts = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)

    End Sub


    Public Function DocumentPackageSaveAsNew(ByVal pintObjectId As Integer, ByVal pXML As String) As Integer
      Dim objDatatbase As New Support.Database("p_obj_document_package_saveasnew", ConnectString, True, False, True)
      Dim intReturnId As Integer
      objDatatbase.Add("@username", UserName)
      objDatatbase.Add("@XML", pXML)
      objDatatbase.Add("@id", pintObjectId)
      intReturnId = objDatatbase.Execute(Support.Database.ResultType.Scalar, False, True)
      Return intReturnId
    End Function
    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentPackage"
      ' The second and fourth aliases pair the package and package-document tables with their
      ' _Meta companions; aliases five and six stay empty.
      Me.TableAlias2 = "DocumentPackage_Meta"
      Me.TableAlias3 = "DocumentPackageDocument"
      Me.TableAlias4 = "DocumentPackageDocument_Meta"
      Me.TableAlias5 = ""
      Me.TableAlias6 = ""
      Me.TableAliasSearch = "DocumentPackage"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_package_insert"
      Me.StoredProcUpdate = "p_obj_document_package_update"
      Me.StoredProcDelete = "p_obj_document_package_delete"
      Me.StoredProcSearch = "p_obj_document_package_search"
      Me.StoredProcGetByID = "p_obj_document_package_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcImport = "" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
      Me.StoredProcExport = "" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcDeleteByID = "p_obj_document_package_deletebyid"

    End Sub
  End Class
End Namespace
