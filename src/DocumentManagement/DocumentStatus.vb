Namespace DocumentManagement

  ''' <summary>
  ''' Lookup object for document statuses. Unlike the package and transmittal objects, it sets
  ''' import and export procedures. It does not set TableAlias3 to TableAlias6.
  ''' </summary>
  Public Class DocumentStatus
    Inherits VelveTra.Base.BaseBusinessObject

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentStatus"
      Me.TableAlias2 = "DocumentStatus_Meta"
      Me.TableAliasSearch = "DocumentStatus"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_status_insert"
      Me.StoredProcUpdate = "p_obj_document_status_update"
      Me.StoredProcDelete = "p_obj_document_status_delete"
      Me.StoredProcSearch = "p_obj_document_status_search"
      Me.StoredProcGetByID = "p_obj_document_status_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcDeleteByID = "p_obj_document_status_deletebyid"

      Me.StoredProcExport = "p_obj_document_status_export" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcImport = "p_obj_document_status_import" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
    End Sub
  End Class
End Namespace
