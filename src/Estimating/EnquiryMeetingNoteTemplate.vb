Namespace Estimating
Public Class EnquiryMeetingNoteTemplate
  Inherits Base.BaseBusinessObject

  Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
    ' Forwards the user name and connection string, with empty strings for the base constructor's
    ' last two arguments.
    MyBase.New(tstrUserName, tstrConnectString, "", "")

    ' Table alias
    TableAlias1 = "EnquiryMeetingNoteTemplate"
    TableAlias2 = "EnquiryMeetingNoteTemplate_Meta"
    TableAlias3 = "EnquiryMeetingNoteTemplateInfo"
    TableAliasSearch = "SystemObjectNote"


    ' Stored Proceudure Names
    StoredProcInsert = ""
    ' Insert, delete and search are left empty, so only update and get-by-id name a stored
    ' procedure.
    StoredProcUpdate = "p_obj_enquiry_meetingnote_template_update"
    StoredProcDelete = ""
    StoredProcSearch = ""
    StoredProcGetByID = "p_obj_enquiry_meetingnote_template_getbyid"

  End Sub

End Class
End Namespace
