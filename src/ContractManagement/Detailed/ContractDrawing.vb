' Maps contract drawings and their revisions, with their meta tables, onto the base business
' object and names its insert, update, delete and get-by-id procedures. CopyDrawing sends a
' drawing DataSet as XML to a save-as-new procedure and returns the scalar that procedure yields.
Imports VelveTra.Base
Imports VelveTra.ContractManagement

Namespace ContractManagement.Detailed

    Public Class ContractDrawing
        Inherits VelveTra.Base.BaseBusinessObject


        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ContractDrawing"
            TableAlias2 = "ContractDrawing_Meta"
            TableAlias3 = "ContractRevision"
            TableAlias4 = "ContractRevision_Meta"
            TableAliasSearch = "ContractDrawing"
            StoredProcInsert = "p_obj_contract_detailedlisting_drawing_insert"
            StoredProcUpdate = "p_obj_contract_detailedlisting_drawing_update"
            StoredProcDelete = "p_obj_contract_detailedlisting_drawing_delete"
            StoredProcDeleteByID = "p_obj_contract_detailedlisting_drawing_deletebyid"
            StoredProcSearch = ""
            ' No search procedure is set for drawings.
            StoredProcGetByID = "p_obj_contract_detailedlisting_drawing_getbyid"
        End Sub

        ''' <summary>
        ''' The scalar result is implicitly converted to Integer, so a non-numeric result would
        ''' throw on return.
        ''' </summary>
        Public Function CopyDrawing(ByVal pobjDataSet As DataSet) As Integer
            Dim objdb As New Support.Database("p_obj_contract_detailedlisting_drawing_save_as_new", ConnectString)
            objdb.Add("@username", UserName)
            objdb.Add("@XML", pobjDataSet.GetXml())
            Return objdb.Execute(Support.Database.ResultType.Scalar, False)
        End Function

    End Class

End Namespace
