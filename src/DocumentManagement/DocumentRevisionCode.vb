Namespace DocumentManagement

  ''' <summary>
  ''' Lookup object for revision codes. It sets import and export procedures like the other lookups
  ''' and leaves TableAlias3 to TableAlias6 unset.
  ''' </summary>
  Public Class DocumentRevisionCode
    Inherits VelveTra.Base.BaseBusinessObject

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentRevisionCode"
      Me.TableAlias2 = "DocumentRevisionCode_Meta"
      Me.TableAliasSearch = "DocumentRevisionCode"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_revision_code_insert"
      Me.StoredProcUpdate = "p_obj_document_revision_code_update"
      Me.StoredProcDelete = "p_obj_document_revision_code_delete"
      Me.StoredProcSearch = "p_obj_document_revision_code_search"
      Me.StoredProcGetByID = "p_obj_document_revision_code_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcDeleteByID = "p_obj_document_revision_code_deletebyid"

      Me.StoredProcExport = "p_obj_document_revision_code_export" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcImport = "p_obj_document_revision_code_import" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
    End Sub
  End Class
End Namespace
