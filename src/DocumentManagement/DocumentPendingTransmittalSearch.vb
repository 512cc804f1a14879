Namespace DocumentManagement

  ''' <summary>
  ''' Searches through the pending transmittal procedure, but inserts, updates, deletes and loads by
  ''' id through the transmittal procedures, so saves made through this object act on
  ''' DocumentTransmittal records.
  ''' </summary>
  Public Class DocumentPendingTransmittalSearch
    Inherits VelveTra.Base.BaseBusinessObject
    'METHODS
    Public Sub SetPendingResend(ByVal objDataSet As DataSet, pIntResend As Integer)
      ' Sends the whole dataset as XML together with the resend value. A dataset of Nothing throws
      ' at GetXml before the procedure runs.
      Dim objDatabase As New Support.Database("p_obj_document_pending_resend", Me.ConnectString, True, False, True)
      Dim dtsEntities As Object

      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@xml", objDataSet.GetXml)
      objDatabase.Add("@resend", pIntResend)
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
      MyBase.New(tstrUserName, tstrConnectString, "", "")

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentTransmittal"
      Me.TableAlias2 = "DocumentTransmittal_Meta"
      Me.TableAlias3 = ""
      Me.TableAlias4 = ""
      Me.TableAlias5 = ""
      Me.TableAlias6 = ""
      Me.TableAliasSearch = "DocumentTransmittal"

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_transmittal_insert"
      Me.StoredProcUpdate = "p_obj_document_transmittal_update"
      Me.StoredProcDelete = "p_obj_document_transmittal_delete"
      Me.StoredProcSearch = "p_obj_document_pending_transmittal_search"
      Me.StoredProcGetByID = "p_obj_document_transmittal_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcImport = "" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
      Me.StoredProcExport = "" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcDeleteByID = "p_obj_document_transmittal_deletebyid"
    End Sub
  End Class

End Namespace
