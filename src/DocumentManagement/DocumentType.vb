Namespace DocumentManagement

  ''' <summary>
  ''' Lookup object for document types. It sets import and export procedures and leaves TableAlias3
  ''' to TableAlias6 unset.
  ''' </summary>
  Public Class DocumentType
    Inherits VelveTra.Base.BaseBusinessObject

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentType"
      Me.TableAlias2 = "DocumentType_Meta"
      Me.TableAliasSearch = "DocumentType"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_type_insert"
      Me.StoredProcUpdate = "p_obj_document_type_update"
      Me.StoredProcDelete = "p_obj_document_type_delete"
      Me.StoredProcSearch = "p_obj_document_type_search"
      Me.StoredProcGetByID = "p_obj_document_type_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcDeleteByID = "p_obj_document_type_deletebyid"

      Me.StoredProcExport = "p_obj_document_type_export" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcImport = "p_obj_document_type_import" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
    End Sub
  End Class
End Namespace
