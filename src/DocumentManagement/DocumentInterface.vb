' Maps document interface definitions to stored procedures and drives a staged import of interface
' XML. Insert and Update override the base versions to send a Script value alongside the record's
' XML, and they make no call when the procedure name is empty. Imports are keyed by a session GUID
' that passes through every stage: GetInterfaceParse and UpdateInterfaceParse send XML with
' revision settings and return parsed rows, FinishImport runs the insert procedure for that
' session with an import number, and ClearImport runs the delete procedure for it.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace DocumentManagement
    Public Class DocumentInterface
        Inherits BaseBusinessObject

#Region " Class Overrides "

        ''' <summary>
        ''' Unlike the two other classes here, this one also names import and export procedures.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, , )

            ' Setup Class Specific Meta Info
            TableAlias1 = "DocumentInterface"
            TableAlias2 = "DocumentInterface_Meta"
            TableAliasSearch = "DocumentInterface"
            StoredProcInsert = "p_obj_document_interface_insert"
            StoredProcUpdate = "p_obj_document_interface_update"
            StoredProcDelete = "p_obj_document_interface_delete"
            StoredProcSearch = "p_obj_document_interface_search"
            StoredProcGetByID = "p_obj_document_interface_getbyid"
            StoredProcDeleteByID = "p_obj_document_interface_deletebyid"
            StoredProcExport = "p_obj_document_interface_export"
            StoredProcImport = "p_obj_document_interface_import"

        End Sub

#End Region

#Region " Update Routines "
        ' Insert (New) Document Interface
        Public Overrides Function Insert(ByVal tobjDataSet As DataSet) As Integer

            ' Requires a first table with at least one row and a Script column, and sends only row
            ' 0's Script next to the full XML. When StoredProcInsert is empty no call is made and
            ' the function ends without a Return, which gives 0.
            If StoredProcInsert <> "" Then
                Dim lobjDatabase As New Database(StoredProcInsert, ConnectString, True, False, True)
                lobjDatabase.Add("@UserName", UserName)
                lobjDatabase.Add("@XML", tobjDataSet.GetXml)
                lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0)("Script"))
                Return CType(lobjDatabase.Execute(Database.ResultType.Scalar), Integer)
            End If
        End Function

        ' Update Document Interface
        Public Overrides Sub Update(ByVal tobjDataSet As Object)

            ' tobjDataSet is typed Object, so GetXml and Tables are resolved late, at run time.
            ' Anything that lacks them throws there rather than at compile time; as in Insert, row
            ' 0's Script goes in its own parameter.
            If StoredProcUpdate <> "" Then
                Dim lobjDatabase As New Database(StoredProcUpdate, ConnectString, True, False, True)
                lobjDatabase.Add("@UserName", UserName)
                lobjDatabase.Add("@XML", tobjDataSet.GetXml)
                lobjDatabase.Add("@Script", tobjDataSet.Tables(0).Rows(0).Item("Script"))
                lobjDatabase.Execute(Database.ResultType.Scalar)
            End If
        End Sub

        ' Parse a document interface XML file
        Public Function GetInterfaceParse(ByVal pXML As String, ByVal pContractID As Integer, ByVal pDocumentInterfaceID As Integer, ByVal pRevisionIndex As Integer, ByVal pRevisionFileSize As Integer, ByVal pRevisionDate As Integer, ByVal pSessionGUID As String, ByVal pFileStorageLocation As String) As DataSet
            ' Sends interface XML with contract, interface and revision settings under the session
            ' GUID. It expects two result sets, named DocumentInterfaceParse and ImportNumber, and
            ' fewer sets make the second rename throw.
            Dim lobjDatabase As New Database("p_obj_document_interface_parse", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", pXML)
            lobjDatabase.Add("@contractID", pContractID)
            lobjDatabase.Add("@documentinterfaceID", pDocumentInterfaceID)
            lobjDatabase.Add("@revisionIndex", pRevisionIndex)
            lobjDatabase.Add("@revisionFileSize", pRevisionFileSize)
            lobjDatabase.Add("@revisionDate", pRevisionDate)
            lobjDatabase.Add("@sessionGUID", pSessionGUID)

            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "DocImport"
            data.Tables(0).TableName = "DocumentInterfaceParse"
            data.Tables(1).TableName = "ImportNumber"

            Return data
        End Function

        ' Parse a document interface XML file
        Public Function UpdateInterfaceParse(ByVal pXML As String, ByVal pRevisionIndex As Integer, ByVal pRevisionFileSize As Integer, ByVal pRevisionDate As Integer, ByVal pContractID As Integer, ByVal pSessionGUID As String) As DataSet

            ' Sends the same kind of settings as GetInterfaceParse, without the interface ID, and
            ' expects one result set, named DocumentInterfaceParse as in the first parse.
            Dim lobjDatabase As New Database("p_obj_document_interface_parse_update", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", pXML)
            lobjDatabase.Add("@revisionIndex", pRevisionIndex)
            lobjDatabase.Add("@revisionFileSize", pRevisionFileSize)
            lobjDatabase.Add("@revisionDate", pRevisionDate)
            lobjDatabase.Add("@contractID", pContractID)
            lobjDatabase.Add("@sessionGUID", pSessionGUID)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "DocImport"
            data.Tables(0).TableName = "DocumentInterfaceParse"
            Return data
        End Function

        ' Import parsed interface file to DMS
        Public Function FinishImport(ByVal pContractID As Integer, ByVal pSessionGUID As String, ByVal pBlnUpdateDates As Boolean, ByVal pFileStorageLocation As String, ByVal importNumber As Integer) As DataSet
            ' Passes the session GUID, the update-dates switch and importNumber to the insert
            ' procedure and returns its result named DocumentFinish.
            Dim lobjDatabase As New Database("p_obj_document_interface_parse_insert", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@contractID", pContractID)
            lobjDatabase.Add("@sessionGUID", pSessionGUID)
            lobjDatabase.Add("@updatedates", pBlnUpdateDates)
            lobjDatabase.Add("@importNumber", importNumber)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "DocumentFinish"
            Return data
        End Function

        ' Clear import table
        Public Sub ClearImport(ByVal pSessionGUID As String)
            ' Runs the delete procedure for the session's staged rows, keyed by GUID; the scalar
            ' result is read into a local and ignored.
            Dim lobjDatabase As New Database("p_obj_document_interface_parse_delete", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@sessionGUID", pSessionGUID)
            Dim lintResult As Integer = CType(lobjDatabase.Execute(Database.ResultType.Scalar), Integer)
        End Sub

        'This function save last import path in database
        Public Sub SaveLastImportPath(ByVal interfaceID As Integer, ByVal filePath As String)
            ' Stores filePath against the given interface ID; the scalar result is discarded.
            Dim lobjDatabase As New Database("p_obj_document_interface_save_path", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@DocumentInterfaceID", interfaceID)
            lobjDatabase.Add("@FilePath", filePath)
            Dim lintResult As Integer = CType(lobjDatabase.Execute(Database.ResultType.Scalar), Integer)
        End Sub
#End Region


    End Class
End Namespace
