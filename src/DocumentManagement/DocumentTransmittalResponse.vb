Namespace DocumentManagement

  ''' <summary>
  ''' Responses are tied to one transmittal, which is fixed at construction and sent with every
  ''' GetByID.
  ''' </summary>
  Public Class DocumentTransmittalResponse
    Inherits VelveTra.Base.BaseBusinessObject
    ''' <summary>
    ''' Only the constructor assigns this value. Otherwise it stays 0.
    ''' </summary>
    Private mTransmittalID As Integer = 0

    Public Overrides Function GetByID(tintEntityID As Integer, Optional tblnCancelRecentlyUsed As Boolean = False,
                              Optional strRunAsUser As String = "") As System.Data.DataSet
      Dim objDatabase As Support.Database
      Dim dtsEntities As DataSet

      'CHECK IF SPROC EXIST
      If Me.StoredProcGetByID = "" Then
        Throw New Exception("This object does not support GetByID functionality")
      End If

      objDatabase = New Support.Database(Me.StoredProcGetByID, Me.ConnectString, True, False, True)
      objDatabase.Add("@username", Me.UserName)
      objDatabase.Add("@id", tintEntityID)
      objDatabase.Add("@TransmittalID", mTransmittalID)
      ' @CancelRecentlyUsed is added only when it is requested. Otherwise it is omitted rather
      ' than sent as 0.
      If tblnCancelRecentlyUsed Then
        objDatabase.Add("@CancelRecentlyUsed", 1)
      End If
      dtsEntities = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
      ' For example, the dataset is named DocumentTransmittalResponseObject.
      dtsEntities.DataSetName = Me.TableAlias1 + "Object"

      'Rename Default DataTable Names to match with Object Property Names
      RenameDataTables(dtsEntities)

      Return dtsEntities

    End Function

    'OBJECT CONSTRUCTOR
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, tIntTransmittalID As Integer)
      MyBase.New(tstrUserName, tstrConnectString, "", "")
      mTransmittalID = tIntTransmittalID

      'SET THE TABLE NAME AND ALIAS FOR BULDING A DATASET
      Me.TableAlias1 = "DocumentTransmittalResponse"
      Me.TableAlias2 = "DocumentTransmittalResponse_Meta"
      Me.TableAlias3 = ""
      Me.TableAlias4 = ""
      ' The search alias and search procedure are both blank. Responses are read by id, or as a
      ' list through DocumentTransmittal.GetTransmittalResponses.
      Me.TableAliasSearch = ""

      'SET THE STORED PROCEDURES FOR DATABASE INTERACTION
      Me.StoredProcInsert = "p_obj_document_transmittal_response_insert"
      Me.StoredProcUpdate = "p_obj_document_transmittal_response_update"
      Me.StoredProcDelete = "p_obj_document_transmittal_response_delete"
      Me.StoredProcSearch = ""
      Me.StoredProcGetByID = "p_obj_document_transmittal_response_getbyid" 'SOME OBJECTS MIGHT NOT SUPPORT A GET BY ID (I.E. CHILD OBJECT) IN SUCH CASES THIS SHOULD BE BLANK
      Me.StoredProcImport = "" 'SOME OBJECTS MIGHT ONLY BE ALLOWED AS CHILDREN AND NOT IMPORTABLE
      Me.StoredProcExport = "" 'SOME OBJECTS MIGHT NOT BE EXPORTABLE DUE TO STRUCTURAL ISSUES
      Me.StoredProcDeleteByID = "p_obj_document_transmittal_response_deletebyid"
    End Sub
  End Class
End Namespace
