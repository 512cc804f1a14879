' Configures a business object for distribution lists and their recipients, and adds one query for
' the recipients of a given list. The constructor sets table aliases and procedure names on
' inherited properties. GetDocumentDistributionListRecipient calls its own procedure with the
' current user and the list ID and returns the result under a fixed DataSet name.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace DocumentManagement
    Public Class DocumentDistributionList
        Inherits BaseBusinessObject

#Region " Class Overrides "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, , )

            ' Setup Class Specific Meta Info
            TableAlias1 = "DocumentDistributionList"
            TableAlias2 = "DocumentDistributionList_Meta"
            TableAlias3 = "DocumentDistributionListRecipient"
            TableAlias4 = "DocumentDistributionListRecipient_Meta"
            TableAliasSearch = "DocumentDistributionList"
            StoredProcInsert = "p_obj_document_distribution_list_insert"
            StoredProcUpdate = "p_obj_document_distribution_list_update"
            StoredProcDelete = "p_obj_document_distribution_list_delete"
            StoredProcSearch = "p_obj_document_distribution_list_search"
            StoredProcGetByID = "p_obj_document_distribution_list_getbyid"
            StoredProcImport = ""
            StoredProcExport = ""
            StoredProcDeleteByID = "p_obj_document_distribution_list_deletebyid"
        End Sub

#End Region

#Region " Get Routines "

        Public Function GetDocumentDistributionListRecipient(ByVal pintDistributionListID As Integer) As DataSet

            Dim objDatabase As New Database("p_obj_document_distribution_list_getrecipient", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@id", pintDistributionListID)
            Dim data As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "DocumentDistributionList"
            Return data

        End Function
#End Region


    End Class
End Namespace
