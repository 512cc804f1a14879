' Saves the preliminary sequence list for a contract listing by sending its DataSet as XML to the
' update procedure set in the constructor. Two table aliases and a get-by-id procedure are also
' registered on the base object.
Imports VelveTra.Base

Namespace ContractManagement.Customer


    Public Class ContractPrelimSequenceList
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractPrelimSequenceList"
            TableAlias2 = "ContractPrelimSequenceList_Meta"
            TableAlias3 = ""
            TableAlias4 = ""
            TableAlias5 = ""
            TableAlias6 = ""
            TableAliasSearch = "ContractPrelimSequenceList"
            StoredProcInsert = ""
            StoredProcUpdate = "p_obj_customer_listing_sequencelist_updateex"
            StoredProcDelete = ""
            StoredProcSearch = ""
            StoredProcGetByID = "p_obj_customer_listing_sequencelist_getbyid"
        End Sub
        ''' <summary>
        ''' tobjDataSet is typed Object, so GetXml is resolved at run time. Any argument without
        ''' that method fails only when this line runs. The update is skipped when StoredProcUpdate
        ''' is empty, and the scalar result is discarded.
        ''' </summary>
        Public Overloads Sub UpdateEx(ByVal tobjDataSet As Object, ByVal tintContractListingID As Integer)
            Dim lobjDB As VelveTra.Support.Database
            If StoredProcUpdate <> "" Then
                lobjDB = New VelveTra.Support.Database(StoredProcUpdate, ConnectString)
                lobjDB.Add("@UserName", UserName)
                lobjDB.Add("@ContractListingID", tintContractListingID)
                lobjDB.Add("@XML", tobjDataSet.GetXml())
                lobjDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False)
            End If
        End Sub
    End Class

End Namespace
