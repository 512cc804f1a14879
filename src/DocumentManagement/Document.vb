' Wraps document-related stored procedures, one procedure per method. Each method builds a
' Database call for its procedure, adds the current UserName as @username before its own
' parameters, and executes it for either a scalar or a DataSet. Most then rename the returned
' DataSet and its tables so callers and their XML see fixed names. File content moves as bytes in
' both directions. InsertFile stores what CompressStream returns for a local file, and the GetFile
' family reads stored bytes back, runs DecompressStream, writes the result to disk and reports the
' local path through a ByRef argument; GetDependantFiles chains into GetFile to pull several files
' into one folder.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace DocumentManagement
    Public Class Document
        Inherits BaseBusinessObject

#Region " Class Overrides "

        ''' <summary>
        ''' Passes the user name and connection string to the base object and leaves its two other
        ''' optional arguments at their defaults. It then sets this class's table aliases and
        ''' procedure names on the inherited properties, with import and export given empty strings.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString, , )

            ' Setup Class Specific Meta Info
            TableAlias1 = "Document"
            TableAlias2 = "Document_Meta"
            TableAlias3 = "DocumentCastReference"
            TableAlias4 = "CertificateNumber"
            TableAliasSearch = "Document"
            StoredProcInsert = "p_obj_document_insert"
            StoredProcUpdate = "p_obj_document_update"
            StoredProcDelete = "p_obj_document_delete"
            StoredProcSearch = "p_obj_document_search"
            StoredProcGetByID = "p_obj_document_getbyid"
            StoredProcImport = ""
            StoredProcExport = ""
            StoredProcDeleteByID = "p_obj_document_deletebyid"
        End Sub

#End Region

#Region " Get Routines "

        ''' <summary>
        ''' Runs the contract-management link procedure for one contract under the current user. The
        ''' value from Execute is cast into a local that is not used, so nothing is returned to the
        ''' caller.
        ''' </summary>
        Public Sub LinkContractManagement(ByVal pIntContractID As Integer)
            Dim lobjData As New Database("p_obj_document_contractmanagement_link", ConnectString, True, False, True)
            lobjData.Add("@username", UserName)
            lobjData.Add("@ContractID", pIntContractID)
            Dim lobjDataSet As DataSet = CType(lobjData.Execute(Database.ResultType.Scalar), DataSet)

        End Sub

        ''' <summary>
        ''' Records a revision against a document in a single procedure call and returns the
        ''' procedure's scalar converted with CInt. CInt turns Nothing into 0 and throws on DBNull
        ''' or non-numeric text, so the procedure is expected to return a number.
        ''' </summary>
        Public Function AddRevised(ByVal intDocumentID As Integer, ByVal intDocumentRevisionID As Integer, ByVal intRevisionCodeID As Integer, ByVal intStatusID As Integer, ByVal strFileName As String, ByVal strRevisedBy As String, ByVal strDetails As String, ByVal pFileSize As String, ByVal pFileCreatedOn As String, ByVal pFileUpdatedOn As String) As Integer

            Dim lobjDatabase As New Database("p_obj_document_revisor_update", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@documentID", intDocumentID)
            lobjDatabase.Add("@documentrevisionID", intDocumentRevisionID)
            lobjDatabase.Add("@revisioncodeID", intRevisionCodeID)
            lobjDatabase.Add("@statusID", intStatusID)
            lobjDatabase.Add("@filename", strFileName)
            lobjDatabase.Add("@revisedby", strRevisedBy)
            lobjDatabase.Add("@reviseddetails", strDetails)
            ' File size, file created on and updated on section
            lobjDatabase.Add("@filesize", pFileSize)
            lobjDatabase.Add("@filecreatedon", pFileCreatedOn)
            lobjDatabase.Add("@fileupdatedon", pFileUpdatedOn)
            Return CInt(lobjDatabase.Execute(Database.ResultType.Scalar))
        End Function

        ' Gets code of next revision
        Public Function GetNewRevision(ByVal strCurrentCode As String) As Object

            ' Asks the procedure for the revision code that follows the given one and returns its
            ' scalar untyped. The code is trimmed first, so " B " and "B" give the same lookup,
            ' and a Nothing code throws on Trim before any call is made.
            Dim lobjDatabase As New Database("p_obj_document_new_revision", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@CurrentRevisionCode", strCurrentCode.Trim)
            Return lobjDatabase.Execute(Database.ResultType.Scalar)

        End Function

        ' Batchupdate
        Public Sub BatchUpdate(ByVal tobjDataSet As DataSet, Optional ByVal AutoRevision As Short = 0, Optional ByVal CopyRevised As Short = 0, Optional ByVal AppendNotes As Short = 0)

            ' The whole DataSet goes over as one XML string from GetXml, so every table and row is
            ' handled in a single call. The three Short switches are widened to Integer parameters
            ' and default to 0.
            Dim lobjDatabase As New Database("p_obj_document_batchupdate", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", tobjDataSet.GetXml)
            lobjDatabase.Add("@AutoRevision", CInt(AutoRevision))
            lobjDatabase.Add("@CopyRevised", CInt(CopyRevised))
            lobjDatabase.Add("@AppendNotes", CInt(AppendNotes))
            lobjDatabase.Execute(Database.ResultType.Scalar)

        End Sub

        ' Batchupdate Status
        Public Sub BatchUpdateStatus(ByVal tObjDataSet As DataSet, Optional ByVal AutoRevision As Short = 0, Optional ByVal CopyRevised As Short = 0, Optional ByVal AppendNotes As Short = 0)

            ' Sends the DataSet as XML to the status procedure. Only the user name and the XML
            ' reach the database here.
            Dim lobjDatabase As New Database("p_obj_document_batchupdate_status", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@XML", tObjDataSet.GetXml)
            lobjDatabase.Execute(Database.ResultType.Scalar)

        End Sub

        Public Sub InsertFile(ByVal intDocumentRevisionID As Integer, ByVal strFullFileName As String)
            Dim strFileName As String
            Dim bytBytes() As Byte

            ' Only the bare name is stored, so C:\Drawings\A.dwg is saved as A.dwg; the full path
            ' is still used below to read the content.
            strFileName = System.IO.Path.GetFileName(strFullFileName)
            ' The array CompressStream returns for this path is what goes into @File. The GetFile
            ' methods reverse it with DecompressStream before writing to disk.
            bytBytes = Support.DocumentCompresssion.CompressStream(strFullFileName)

            Dim lobjDatabase As New Database("p_obj_document_file_insert", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", intDocumentRevisionID)
            lobjDatabase.Add("@filename", strFileName)
            lobjDatabase.Add("@File", bytBytes)
            Dim lintResult As Integer = CType(lobjDatabase.Execute(Database.ResultType.Scalar), Integer)
        End Sub

        ''' <summary>
        ''' Uses the same procedure as the overload below but returns the rows as they come, so the
        ''' File column still holds the stored bytes before DecompressStream; the DataSet is renamed
        ''' File.
        ''' </summary>
        Public Function GetFile(ByVal intDocumentRevisionID As Integer) As DataSet
            Dim lobjDatabase As New Database("p_obj_document_file_get", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", intDocumentRevisionID)
            Dim objdata As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            objdata.DataSetName = "File"
            Return objdata
        End Function

        ''' <summary>
        ''' Writes a revision's stored file to strSaveToPath joined with the stored FileName and
        ''' hands the written path back through strFileName. With no row, strFileName is set to an
        ''' empty string and False is returned.
        ''' </summary>
        Public Function GetFile(ByVal intDocumentRevisionID As Integer, ByVal strSaveToPath As String, ByRef strFileName As String) As Boolean
            Dim lobjDatabase As New Database("p_obj_document_file_get", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@id", intDocumentRevisionID)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            If data.Tables(0).Rows.Count > 0 Then
                strFileName = IO.Path.Combine(strSaveToPath, data.Tables(0).Rows(0).Item("FileName").ToString)

                Dim bytCompressed() As Byte
                bytCompressed = CType(data.Tables(0).Rows(0).Item("File"), Byte())

                ' The FileInfo for the target path is made before the write so the catch block can
                ' test what is on disk if decompression or writing throws.
                Dim objFI As New IO.FileInfo(strFileName)
                ' Starts as an empty array, so if DecompressStream itself throws, the catch
                ' compares the file on disk against a length of 0.
                Dim bytBytes(-1) As Byte

                Try
                    bytBytes = DocumentCompresssion.DecompressStream(bytCompressed)
                    System.IO.File.WriteAllBytes(strFileName, bytBytes)
                Catch ex As Exception
                    ' On failure, a file already at the path is accepted when its length equals
                    ' the decompressed byte count. For example, a 2048-byte file with 2048
                    ' decompressed bytes returns True; otherwise False is returned, and the path
                    ' is cleared only when no file exists.
                    If objFI.Exists Then
                        Return CBool(objFI.Length = bytBytes.Length)
                    Else
                        strFileName = ""
                        Return False
                    End If
                End Try
            Else
                strFileName = ""
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns a drawing's documents, their revisions and each revision's transmittals as three
        ''' related tables. This lets callers walk from a document row down to its transmittals.
        ''' </summary>
        Public Function GetDrawingStatus(ByVal intContractID As Integer, ByVal strDrawingName As String, ByVal intDocumentKindID As Integer, ByVal DocumentTypeID As Integer, ByVal ID As Integer) As DataSet
            Dim lobjDatabase As New Database("p_obj_document_get_status", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", intContractID)
            lobjDatabase.Add("@DrawingName", strDrawingName)
            lobjDatabase.Add("@DocumentKindID", intDocumentKindID)
            lobjDatabase.Add("@DocumentTypeID", DocumentTypeID)
            lobjDatabase.Add("@DrawingID", ID)

            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)

            ' The procedure must return at least three result sets in this order; fewer makes one
            ' of these Tables indexes throw.
            data.Tables(0).TableName = "Document"
            data.Tables(1).TableName = "DocumentRevision"
            data.Tables(2).TableName = "DocumentRevisionTransmittal"

            ' Relations are added with createConstraints set to False, so child rows with no
            ' matching parent key raise no errors. GetChildRows on a Document row with the
            ' DocumentRevision relation yields that document's revisions.
            data.Relations.Add("DocumentRevision", data.Tables(0).Columns("DocumentID"), _
                data.Tables(1).Columns("DocumentID"), False)
            data.Relations.Add("DocumentRevisionTransmittal", data.Tables(1).Columns("DocumentRevisionID"), _
                data.Tables(2).Columns("DocumentRevisionID"), False)

            Return data
        End Function

        ''' <summary>
        ''' Runs the summary report procedure for the current user and returns all its result sets
        ''' under the DataSet name Summary.
        ''' </summary>
        Public Function GetSummary() As DataSet
            Dim objDatabase As New Database("p_rpt_documentmanagement_summary_report", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            objDatabase.Add("@p1", -1)
            Dim data As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "Summary"

            Return data
        End Function

        ''' <summary>
        ''' Returns the overdue rows the procedure finds for the current user, with the DataSet
        ''' named Overdues.
        ''' </summary>
        Public Function GetOverdues() As DataSet
            Dim objDatabase As New Database("p_obj_document_get_overdues", ConnectString, True, False, True)
            objDatabase.Add("@username", UserName)
            Dim data As DataSet = CType(objDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "Overdues"

            Return data
        End Function

        ''' <summary>
        ''' Finds a file by contract, name and document kind and makes it available as a local path.
        ''' The Ret column of the first returned row chooses how this is done.
        ''' </summary>
        Public Function GetFileByFileName(ByVal intContractID As Integer, ByVal Name As String, ByVal intDocumentKindID As Integer, ByVal strSaveToPath As String, ByRef strFileName As String) As Boolean
            Dim lobjDatabase As New Database("p_obj_document_get_file_by_file_name", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", intContractID)
            lobjDatabase.Add("@name", Name)
            lobjDatabase.Add("@DocumentKindID", intDocumentKindID)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "File"
            ' No rows means no match: strFileName is set to an empty string and False is returned
            ' without touching the disk.
            If data.Tables(0).Rows.Count > 0 Then
                ' Ret 1 means the row carries file bytes, which are decompressed and written under
                ' strSaveToPath as in GetFile. Any other value means FileName already names a file
                ' on disk.
                If data.Tables(0).Rows(0).Item("Ret") = 1 Then
                    strFileName = IO.Path.Combine(strSaveToPath, data.Tables(0).Rows(0).Item("FileName").ToString)

                    Dim bytCompressed() As Byte
                    bytCompressed = CType(data.Tables(0).Rows(0).Item("File"), Byte())

                    Dim objFI As New IO.FileInfo(strFileName)
                    Dim bytBytes(-1) As Byte

                    Try
                        bytBytes = DocumentCompresssion.DecompressStream(bytCompressed)
                        System.IO.File.WriteAllBytes(strFileName, bytBytes)
                    Catch ex As Exception
                        If objFI.Exists Then
                            Return CBool(objFI.Length = bytBytes.Length)
                        Else
                            strFileName = ""
                            Return False
                        End If
                    End Try
                Else
                    ' FileName is used as returned, not joined with strSaveToPath, so a value such
                    ' as D:\Store\A.pdf is checked and handed back unchanged when that file
                    ' exists.
                    strFileName = data.Tables(0).Rows(0).Item("FileName").ToString
                    Dim fi As New IO.FileInfo(strFileName)
                    If fi.Exists Then
                        Return True
                    Else
                        strFileName = ""
                        Return False
                    End If
                End If
            Else
                strFileName = ""
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Splits a semicolon list of names into a one-column Dependant table and sends it as XML,
        ''' so the procedure can match all names for the contract in one call. Every matched
        ''' revision is then downloaded into pstrTempDir through GetFile. For example, "a.dwg;b.dwg"
        ''' gives two rows, while a trailing semicolon or an empty input adds a row with an empty
        ''' FileName.
        ''' </summary>
        Public Sub GetDependantFiles(ByVal pDependantFiles As String, ByVal pintContractID As Integer, ByVal pstrTempDir As String)
            Dim xml As New DataSet
            Dim dTable As New DataTable("Dependant")
            dTable.Columns.Add("FileName", GetType(String))
            Dim dRow As DataRow
            For Each pStr As String In Split(pDependantFiles, ";")
                dRow = dTable.NewRow
                dRow("FileName") = pStr
                dTable.Rows.Add(dRow)
            Next
            xml.Tables.Add(dTable)

            Dim lobjDatabase As New Database("p_obj_document_get_dependant_files", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", pintContractID)
            lobjDatabase.Add("@XML", xml.GetXml.ToString)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "File"
            ' Rows.Count converts to True for any nonzero count, so the folder is created only
            ' when there is at least one file to fetch. Each GetFile result and its returned path
            ' are discarded.
            If data.Tables(0).Rows.Count Then
                If Not IO.Directory.Exists(pstrTempDir) Then
                    IO.Directory.CreateDirectory(pstrTempDir)
                End If
                For Each dRow In data.Tables(0).Rows
                    GetFile(CInt(dRow("DocumentRevisionID")), pstrTempDir, "")
                Next
            End If
        End Sub

        ''' <summary>
        ''' Runs the same lookup procedure as GetFileByName but writes nothing. It returns only the
        ''' first row's DocumentRevisionID, or 0 when there is no row or that row's first column is
        ''' DBNull.
        ''' </summary>
        Public Function GetFileByNameID(ByVal intContractID As Integer, ByVal Name As String, ByVal intDocumentKindID As Integer, Optional ByVal DocumentTypeID As Integer = 0, Optional ByVal ID As Integer = 0) As Integer
            Dim lobjDatabase As New Database("p_obj_document_get_file_by_name", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", intContractID)
            lobjDatabase.Add("@name", Name)
            lobjDatabase.Add("@DocumentKindID", intDocumentKindID)
            lobjDatabase.Add("@DocumentTypeID", DocumentTypeID)
            lobjDatabase.Add("@ID", ID)

            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "File"

            Dim intReturn As Integer = 0

            ' AndAlso keeps Rows(0) from being read when the table is empty.
            If data.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(data.Tables(0).Rows(0)(0)) Then
                intReturn = CInt(data.Tables(0).Rows(0).Item("DocumentRevisionID"))
            End If

            Return intReturn
        End Function

        ''' <summary>
        ''' Takes the same lookup arguments as GetFileByName, with DocumentTypeID and ID defaulting
        ''' to 0, and returns the contract-details procedure's result named ContractDetails.
        ''' </summary>
        Public Function GetDocumentContractDetails(ByVal intContractID As Integer, ByVal Name As String, ByVal intDocumentKindID As Integer, Optional ByVal DocumentTypeID As Integer = 0, Optional ByVal ID As Integer = 0) As DataSet
            Dim lobjDatabase As New Database("p_obj_document_get_contract_details", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", intContractID)
            lobjDatabase.Add("@name", Name)
            lobjDatabase.Add("@DocumentKindID", intDocumentKindID)
            lobjDatabase.Add("@DocumentTypeID", DocumentTypeID)
            lobjDatabase.Add("@ID", ID)

            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "ContractDetails"

            Return data
        End Function

        ''' <summary>
        ''' Works like GetFileByFileName but calls the by-name procedure and adds two filters,
        ''' DocumentTypeID and ID, which both default to 0. The same Ret rule applies: 1 writes the
        ''' decompressed bytes under strSaveToPath, while any other value treats FileName as an
        ''' existing path to check.
        ''' </summary>
        Public Function GetFileByName(ByVal intContractID As Integer, ByVal Name As String, ByVal intDocumentKindID As Integer, ByVal strSaveToPath As String, ByRef strFileName As String, Optional ByVal DocumentTypeID As Integer = 0, Optional ByVal ID As Integer = 0) As Boolean
            Dim lobjDatabase As New Database("p_obj_document_get_file_by_name", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ContractID", intContractID)
            lobjDatabase.Add("@name", Name)
            lobjDatabase.Add("@DocumentKindID", intDocumentKindID)
            lobjDatabase.Add("@DocumentTypeID", DocumentTypeID)
            lobjDatabase.Add("@ID", ID)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "File"
            ' An empty first table means nothing matched, so strFileName is set to an empty string
            ' and False is returned.
            If data.Tables(0).Rows.Count > 0 Then
                If data.Tables(0).Rows(0).Item("Ret") = 1 Then
                    strFileName = IO.Path.Combine(strSaveToPath, data.Tables(0).Rows(0).Item("FileName").ToString)

                    Dim bytCompressed() As Byte
                    bytCompressed = CType(data.Tables(0).Rows(0).Item("File"), Byte())

                    Dim objFI As New IO.FileInfo(strFileName)
                    Dim bytBytes(-1) As Byte

                    Try
                        bytBytes = DocumentCompresssion.DecompressStream(bytCompressed)
                        System.IO.File.WriteAllBytes(strFileName, bytBytes)
                    Catch ex As Exception
                        If objFI.Exists Then
                            Return CBool(objFI.Length = bytBytes.Length)
                        Else
                            strFileName = ""
                            Return False
                        End If
                    End Try
                Else
                    strFileName = data.Tables(0).Rows(0).Item("FileName").ToString
                    Dim fi As New IO.FileInfo(strFileName)
                    If fi.Exists Then
                        Return True
                    Else
                        strFileName = ""
                        Return False
                    End If
                End If
            Else
                strFileName = ""
                Return False
            End If
            Return True
        End Function

        ' Gets the document and assosiated reference for the certificate/tag number section
        Public Function GetCastReference(ByVal intDocumentID As Integer, ByVal DisplayInstances As Boolean) As DataSet
            ' Needs two result sets from the procedure. The first becomes the document's links,
            ' named DocumentCastReference, and the second becomes CastReference; DisplayInstances
            ' is passed through as a Boolean parameter.
            Dim lobjDatabase As New Database("p_obj_document_getcastreference", ConnectString, True, False, True)

            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@ID", intDocumentID)
            lobjDatabase.Add("@DisplayInstances", DisplayInstances)
            Dim lobjDataSet As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            lobjDataSet.DataSetName = "DocumentCastReference"

            lobjDataSet.Tables(0).TableName = "DocumentCastReference"
            lobjDataSet.Tables(1).TableName = "CastReference"

            Return lobjDataSet
        End Function

        ' Updates the document/certificate/tag number links.
        Public Sub UpdateCastReference(ByVal dtCastReference As DataTable, ByVal intDocumentID As Integer)
            Dim lobjDataSet As New DataSet()
            ' The table is copied because a DataTable can belong to only one DataSet, and adding a
            ' table that already belongs to one throws. The copy keeps the table's name, which
            ' becomes the row element name in the XML.
            lobjDataSet.Tables.Add(dtCastReference.Copy)

            Dim lobjDatabase As New Database("p_obj_document_updatecastreference", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@DocumentID", intDocumentID)
            lobjDatabase.Add("@XML", lobjDataSet.GetXml)
            ' The document ID and the full set of links go to the procedure together in one call,
            ' so the links for that document are sent as a whole rather than row by row.
            lobjDatabase.Execute(Database.ResultType.Scalar)
        End Sub

        ''' <summary>
        ''' Returns one revision's location rows. The DataSet and its first table are both named
        ''' DocumentLocaion, spelled exactly so, and callers must use that name.
        ''' </summary>
        Public Function getFileLocation(ByVal intDocumentRevisionID As Integer) As DataSet
            Dim lobjDatabase As New Database("p_obj_document_getfilelocation", ConnectString, True, False, True)
            lobjDatabase.Add("@username", UserName)
            lobjDatabase.Add("@DocumentRevisionID", intDocumentRevisionID)
            Dim data As DataSet = CType(lobjDatabase.Execute(Database.ResultType.DataSet), DataSet)
            data.DataSetName = "DocumentLocaion"
            data.Tables(0).TableName = "DocumentLocaion"
            Return data
        End Function

#End Region


    End Class
End Namespace
