' Sets up the subsection-set business object on the common base. The constructor supplies aliases
' for the set and its items, plus the procedure names. The display name is "Subsection Set".
' Export adds an overload that sends a set type along with the user name and returns the
' procedure's XML as a string.
Namespace Estimating
Public Class SubsectionSet
  Inherits Base.BaseBusinessObject

  Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
    MyBase.New(tstrUserName, tstrConnectString, "", "")
    ' Table alias
    TableAlias1 = "EstimateSubsectionSet"
    TableAlias2 = "EstimateSubsectionSet_Meta"
    TableAlias3 = "EstimateSubsectionSetItem"
    TableAlias4 = "EstimateSubsectionSetItem_Meta"
    TableAliasSearch = "EstimateSubsectionSet"

    ' Stored Proceudure Names
    StoredProcInsert = "p_obj_estimatesubsectionset_insert"
    StoredProcUpdate = "p_obj_estimatesubsectionset_update"
    StoredProcDelete = "p_obj_estimatesubsectionset_delete"
    StoredProcSearch = "p_obj_estimatesubsectionset_search"
    StoredProcGetByID = "p_obj_estimatesubsectionset_getbyid"
    StoredProcImport = "p_obj_estimatesubsectionset_import"
    StoredProcExport = "p_obj_estimatesubsectionset_export"
    StoredProcDeleteByID = "p_obj_estimatesubsectionset_deletebyid"
    StoredProcImport = "p_obj_estimatesubsectionset_import"
    StoredProcExport = "p_obj_estimatesubsectionset_export"

  End Sub
  Public Overrides ReadOnly Property GetBusinessObjectName As String
    Get
      Return ("Subsection Set")
    End Get
  End Property
#Region "Overridden"
  Public Function Export(ByVal ptype As Integer) As String
    'overload export from base class
    Dim aXML As String

    ' Fails with a generic exception when no export procedure is configured. The constructor
    ' always sets one, so this only happens if StoredProcExport is cleared afterwards.
    If StoredProcExport = "" Then
      Throw New Exception(("This object does not support export functionality"))
    End If

    Dim aDatabase As New Support.Database(StoredProcExport, ConnectString, True, False, True)

    aDatabase.Add("@username", UserName)
    aDatabase.Add("@SetTypeID", ptype)
    ' ptype goes to the procedure as @SetTypeID. The result is requested as XML and handed back as
    ' a string, not a data set.
    aXML = aDatabase.Execute(Support.Database.ResultType.Xml, False, True)

    Return (aXML)
  End Function

#End Region

End Class

End Namespace
