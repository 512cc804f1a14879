' Holds the shared base for business objects that read and write records through named stored
' procedures, passing the user name and usually an XML serialization of a DataSet. A subclass sets
' the TableAlias and StoredProc fields. An empty StoredProc field makes the matching operation
' throw. TableAlias1 is the object's name throughout: returned DataSets, elements selected on
' import, user-field and restriction calls, and log file names. Import reads a file and sends it
' in batches, reporting through events. A set of user-field methods turns one wide database row of
' String, Float, DateTime and Bool slots into one row per slot and back again.
Imports VelveTra.Support

Namespace Base
    Public MustInherit Class BaseBusinessObject
        ' Table Alaias used when returning Data sets. eg. Jobs
        Protected TableAlias1 As String = ""
        Protected TableAlias2 As String = ""
        Protected TableAlias3 As String = ""
        Protected TableAlias4 As String = ""
        Protected TableAlias5 As String = ""
        Protected TableAlias6 As String = ""
        Protected TableAlias7 As String = ""
        Protected TableAlias8 As String = ""
        Protected TableAlias9 As String = ""
        Protected TableAlias10 As String = ""
        Protected TableAlias11 As String = ""
        Protected TableAlias12 As String = ""
        Protected TableAlias13 As String = ""
        Protected TableAlias14 As String = ""
        Protected TableAlias15 As String = ""
        Protected TableAlias16 As String = ""
        Protected TableAlias17 As String = ""
        Protected TableAlias18 As String = ""
        Protected TableAlias19 As String = ""
        Protected TableAlias20 As String = ""
        Protected TableAlias21 As String = ""
        Protected TableAlias22 As String = ""
        ''' <summary>
        ''' When set, Search renames its first result table to this value. When left empty, that
        ''' table keeps the name the Database call gave it.
        ''' </summary>
        Protected TableAliasSearch As String = ""

        ' Stored Procedure Name
        Protected StoredProcInsert As String = ""
        ''' <summary>
        ''' Each StoredProc field, including StoredProcInsert above, names the procedure behind one
        ''' operation. Leaving one as an empty string makes that operation throw before any database
        ''' call.
        ''' </summary>
        Protected StoredProcUpdate As String = ""
        Protected StoredProcDelete As String = ""
        Public StoredProcSearch As String = ""
        Protected StoredProcGetByID As String = ""
        Protected StoredProcDeleteByID As String = ""
        Protected StoredProcImport As String = ""
        Public Overridable ReadOnly Property GetBusinessObjectName() As String
            Get
                Return TableAlias1
            End Get
        End Property
        Protected StoredProcExport As String = ""
        ''' <summary>
        ''' These ReadOnly fields are set only by the parameterised constructor. The parameterless
        ''' one leaves them Nothing, so Nothing is passed to every procedure call.
        ''' </summary>
        Protected ReadOnly ConnectString As String
        Protected ReadOnly UserName As String

        Protected ReadOnly StrumisWebServiceUrl As String
        Protected ReadOnly AuthenticationToken As String
        ''' <summary>
        ''' True only when both the web service URL and the token are non-empty. One without the
        ''' other leaves it False.
        ''' </summary>
        Protected ReadOnly WebServiceMode As Boolean

        ''' <summary>
        ''' When Nothing, RemoveUnwantedColumns keeps every column. Otherwise it lists the only
        ''' column names that survive.
        ''' </summary>
        Protected ColumnsToProcess As List(Of String)

        Public Enum enuPermissionType
            Administrator '0
            Read '1
            Insert '2
            Update '3
            Delete '4
        End Enum

        ''' <summary>
        ''' VerifyUserPermissions1 sends pAction.ToString, which is the member name, not its number.
        ''' For example, Move sends "Move". Renaming a member changes the text the procedure
        ''' receives, while reordering members does not.
        ''' </summary>
        Public Enum enuSystemAction
            Admin '0
            Read '1
            Insert '2
            Update '3
            Delete '4
            DefineCustomFields  '5
            StartStop '6
            Move '7
            ShowHideColumns '8
            SetUserRestriction '9
            Undo '10
            UnRelease '11
            Reopen '12
            AlterCostCodes '13
            UpdateCustomFieldValues '14
            ChangeFilter '15
            ChangeEmployee '16
            SpecifyReturnedOffcuts '17
            UnHold '18
            RegisterWebDevice '19
            InstallHotfix '20
            BackupDatabase '21
            Cancel '22
            EditUnitPrices '23
            Archive '24
            Approve '25
        End Enum

        ''' <summary>
        ''' Leaves UserName, ConnectString and the web service fields Nothing, and WebServiceMode
        ''' False.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String, Optional strumisWebServiceUrl As String = "", Optional authenticationToken As String = "")
            UserName = tstrUserName
            ConnectString = tstrConnectString
            Me.StrumisWebServiceUrl = strumisWebServiceUrl
            Me.AuthenticationToken = authenticationToken
            ' With a URL but an empty token, or with a token but no URL, this is False.
            WebServiceMode = strumisWebServiceUrl <> String.Empty AndAlso authenticationToken <> String.Empty
        End Sub

        ''' <summary>
        ''' Import raises these events. The record-number arguments carry the count of records sent
        ''' so far, which is the 1-based position of the last record in the current batch. They do
        ''' not give the position of the failing record itself.
        ''' </summary>
        Public Event ImportXMLEventNotification(ByVal iTotalRecord As Integer, ByVal iRecordImported As Integer, ByVal iDuplicateRecords As Integer, ByVal iRecordFailed As Integer)
        Public Event ImportXMLEventErrorNotification(ByVal iRecordNumber As Integer, ByVal strErrorString As String)
        Public Event ImportXMLEventDuplicateNotification(ByVal iRecordNumber As Integer)
        Private mDisplayInstance As Boolean = False
        ''' <summary>
        ''' Defaults to True. When False, StripMetadata leaves every table in place before Insert,
        ''' Update and Delete serialize the dataset.
        ''' </summary>
        Private mDeleteMetadataOnSave As Boolean = True

        Public Property DisplayInstance() As Boolean
            Get
                Return mDisplayInstance
            End Get
            Set(ByVal Value As Boolean)
                mDisplayInstance = Value
            End Set
        End Property
        Public Property DeleteMetadataOnSave() As Boolean
            Get
                Return mDeleteMetadataOnSave
            End Get
            Set(ByVal Value As Boolean)
                mDeleteMetadataOnSave = Value
            End Set
        End Property

        ''' <summary>
        ''' Removes tables from the dataset object the caller passed, so that DataSet loses them
        ''' after any save. Only names where "_Meta" appears after the first character match:
        ''' "Job_Meta" is removed, but a name that starts with "_Meta" (IndexOf returns 0) is kept.
        ''' </summary>
        Protected Sub StripMetadata(ByRef Pdataset As DataSet)
            Dim objTable As DataTable
            Dim I As Integer
            Dim tablesToRemove As New List(Of DataTable)

            If mDeleteMetadataOnSave = False Then Exit Sub

            For Each objTable In Pdataset.Tables
                ' IndexOf here is case-sensitive under the current culture, so "_meta" does not
                ' match.
                If objTable.TableName.IndexOf("_Meta") > 0 Then
                    tablesToRemove.Add(objTable)
                End If
            Next

            ' Removal happens in a second pass because removing inside the For Each above would
            ' change the collection while it is being enumerated.
            For I = 0 To tablesToRemove.Count - 1
                Pdataset.Tables.Remove(tablesToRemove(I))
            Next

        End Sub

        ''' <summary>
        ''' Modifies the given table in place. When ColumnsToProcess is Nothing, nothing is removed.
        ''' </summary>
        Protected Sub RemoveUnwantedColumns(ByRef dataTable As DataTable)
            Dim colsToRemove As New List(Of String)

            If ColumnsToProcess IsNot Nothing Then
                ' AddRange materializes the lazy query into a list first. Removing columns while
                ' the query still enumerated dataTable.Columns would change the collection being
                ' read.
                colsToRemove.AddRange((From col As DataColumn In dataTable.Columns
                                       Where Not ColumnsToProcess.Contains(col.ColumnName)
                                       Select col.ColumnName))

                For Each col As String In colsToRemove
                    dataTable.Columns.Remove(col)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns the procedure's scalar result converted with CInt. A Nothing or non-numeric
        ''' scalar makes CInt fail. Only the first table's first row has its Notes wrapped.
        ''' </summary>
        Public Overridable Function Insert(ByVal tobjDataSet As System.Data.DataSet) As Integer
            Dim tintEntityID As Integer
            Dim objDB As Database
            Dim tdataset As DataSet

            If StoredProcInsert = "" Then
                Throw New Exception("This object does not support insert functionality")
            End If

            'If Needed Add Star to Notes Each time we insert or update the note, This can be used to avoid confusion in understanding which note was added first
            If tobjDataSet.Tables(0).Columns.Contains("Notes") Then
                If tobjDataSet.Tables(0).Rows.Count > 0 Then
                    ' A note "abc" is sent as "|~abc|~". Insert has no Finally to strip the
                    ' markers, so the caller's dataset keeps the wrapped text after the call
                    ' returns.
                    tobjDataSet.Tables(0).Rows(0).Item("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0).Item("Notes") & "|~"
                End If
            End If

            ' Runs before GetXml so that "_Meta" tables are not part of the XML the procedure
            ' receives.
            StripMetadata(tobjDataSet)
            objDB = New Database(StoredProcInsert, ConnectString, True, False, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@XML", tobjDataSet.GetXml)

            tintEntityID = CInt(objDB.Execute(Database.ResultType.Scalar, False, True))
            objDB = Nothing
            Return tintEntityID
        End Function


        ''' <summary>
        ''' The parameter is typed Object, so the Tables and GetXml calls are late-bound. Anything
        ''' without those members fails only at run time.
        ''' </summary>
        Public Overridable Sub Update(ByVal tobjDataSet As Object)
            Dim objDB As Database

            If StoredProcUpdate = "" Then
                Throw New Exception("This object does not support update functionality")
            End If

            ' Wrapped here, before the Try, so the Finally below can undo it.
            If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                tobjDataSet.Tables(0).Rows(0).Item("Notes") = "|~" & tobjDataSet.Tables(0).Rows(0).Item("Notes") & "|~"
            End If

            Try

                ' Strips "_Meta" tables from the caller's own dataset. Unlike the Notes markers,
                ' they are not restored in the Finally.
                StripMetadata(tobjDataSet)
                objDB = New Database(StoredProcUpdate, ConnectString, True, False, True)
                objDB.Add("@UserName", UserName)
                objDB.Add("@XML", tobjDataSet.GetXml)
                objDB.Execute(Database.ResultType.Scalar, False, True)
            Catch ex As Exception
                Throw ex
            Finally
                ' Saved or not, the markers are stripped so that a later save does not wrap the note
                ' twice. Replace removes every "|~", including any that were already in the text.
                If tobjDataSet.Tables(0).Columns.Contains("Notes") AndAlso tobjDataSet.Tables(0).Rows.Count > 0 Then
                    tobjDataSet.Tables(0).Rows(0).Item("Notes") = tobjDataSet.Tables(0).Rows(0).Item("Notes").ToString().Replace("|~", "")
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Sends the whole dataset as XML rather than an ID. Which rows are deleted is up to
        ''' StoredProcDelete.
        ''' </summary>
        Public Overridable Sub Delete(ByVal tobjDataSet As Object)
            Dim objDB As Database

            If StoredProcDelete = "" Then
                Throw New Exception("This object does not support delete functionality")
            End If

            ' The same stripping as Insert and Update, so "_Meta" tables also vanish from the
            ' caller's dataset here.
            StripMetadata(tobjDataSet)
            objDB = New Database(StoredProcDelete, ConnectString, True, False, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@XML", tobjDataSet.GetXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Overridable Sub Delete(ByVal tintEntityID As Integer)
            Dim objDB As Database

            If StoredProcDeleteByID = "" Then
                Throw New Exception("Sorry, this object does not support this functionality")
            End If

            objDB = New Database(StoredProcDeleteByID, ConnectString, True, False, True)
            objDB.Add("@username", UserName)
            objDB.Add("@id", tintEntityID)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        Public Overridable Function Search(ByVal tarrParameters() As Object) As DataSet
            Dim tstrParameterName As String
            Dim tintLoop As Integer
            Dim tobjValue As Object
            Dim objDB As Database
            Dim tobjDataSet As DataSet

            If StoredProcSearch = "" Then
                Throw New Exception("This object does not support Search functionality")
            End If
            objDB = New Database(StoredProcSearch, ConnectString, True, False, True)
            objDB.Add("@username", UserName)

            ' The first parameter is the rows. 
            If Not IsDBNull(tarrParameters(0)) Then
                ' Only DBNull is treated as "not given" for rows and ID. A Nothing element is
                ' still added.
                tobjValue = tarrParameters(0)
                objDB.Add("@rows", tobjValue)
            End If

            ' Add the ID
            If Not IsDBNull(tarrParameters(1)) Then
                tobjValue = tarrParameters(1)
                objDB.Add("@id", tobjValue)
            End If

            ' The third parameter is the name. 
            If Not IsDBNull(tarrParameters(2)) Then
                tobjValue = tarrParameters(2)
                ' Send it as wildcard if it is empty
                ' And escape any [ characters to allow them to be searched [ alone)
                If Len(tobjValue) = 0 Then
                    tobjValue = "*"
                Else
                    ' "[" becomes "[[]", which LIKE reads as a literal bracket. For example, "A[1"
                    ' is sent as "A[[]1". An empty value, or Nothing, whose Len is 0, becomes "*".
                    tobjValue = CType(tobjValue, String).Replace("[", "[[]")
                End If
                objDB.Add("@name", tobjValue)
            End If

            For tintLoop = 3 To tarrParameters.Length - 1
                tstrParameterName = Nothing
                tobjValue = Nothing
                ' Index 3 maps to @p1 and index 4 to @p2. An empty string or Nothing becomes "*",
                ' and DBNull leaves the parameter out.
                tstrParameterName = "@p" & (tintLoop - 2).ToString
                tobjValue = tarrParameters(tintLoop)

                If Not IsDBNull(tobjValue) Then
                    If Len(tobjValue) = 0 Then
                        ' Search using an empty string means everything
                        tobjValue = "*"
                    End If
                    ' null values are meaningless. It it is null then that parameter is ignored
                    objDB.Add(tstrParameterName, tobjValue)
                End If
            Next
            If DisplayInstance = True Then
                objDB.Add("@DisplayInstance", DisplayInstance)
            End If
            ' The cast assumes the DataSet result type really yields a DataSet. TableAlias1 names
            ' the returned set, for example "Jobs".
            tobjDataSet = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)
            tobjDataSet.DataSetName = Me.TableAlias1
            ' And evaluates both sides, which is harmless here because neither side can throw.
            If tobjDataSet.Tables.Count >= 1 And Me.TableAliasSearch <> "" Then
                tobjDataSet.Tables(0).TableName = TableAliasSearch
            End If

            Search = tobjDataSet
        End Function

        ''' <summary>
        ''' Sends the file's records to StoredProcImport in batches of pBatchSize. pBatchSize must
        ''' be 1 or more: below that the inner For adds nothing, iCount never advances and the While
        ''' never ends. Progress and results reach the caller through the three events; the
        ''' function returns True once every batch has been sent.
        ''' </summary>
        Public Overridable Function Import(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean
            Dim objDB As Database
            Dim xmlDoc As Xml.XmlDocument
            Dim ds As System.Data.DataSet
            Dim iLoopCoutner As Integer
            Dim iRecordImported As Integer
            Dim iDuplicateRecords As Integer
            Dim iRecordFailed As Integer
            Dim iTotalRecord As Integer
            Dim tstrParameterName As String
            Dim vParameterValue As Object
            Dim xmlNodeList As Xml.XmlNodeList
            Dim sr As System.IO.StreamReader
            Dim xmlHeader As String
            Dim xmlSuffix As String
            Dim strTag As String
            Dim strRecords As String
            Dim iCount As Integer
            Dim strStoredDir As String
            Dim strErrorFile As String
            Dim strDuplicatesFile As String
            Dim tintLoop As Integer

            Dim strXML As String

            ' The check happens before the file is opened, so an object without an import
            ' procedure never reads the file.
            If StoredProcImport = "" Then
                Throw New Exception("This object does not support Import functionality")
            End If

            Try
                ' The file is read as UTF-8. Any failure, from a missing file to malformed XML, is
                ' replaced by the generic "Invalid file format" message, and the original
                ' exception is not kept.
                sr = New System.IO.StreamReader(pXMLFileName, System.Text.Encoding.UTF8)
                xmlDoc = New Xml.XmlDocument
                xmlDoc.Load(sr)
            Catch ex As Exception
                Throw New Exception("Invalid file format")
            Finally
                ' sr is still Nothing when the StreamReader constructor itself failed, so the
                ' check avoids a NullReferenceException inside Finally.
                If sr IsNot Nothing Then sr.Close()
            End Try

            iTotalRecord = 0
            iRecordFailed = 0
            iDuplicateRecords = 0
            iCount = 0

            ' Check Log Directory Exists in LocalApplicationData
            If Not System.IO.Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\") Then
                ' The log folder sits under the user's LocalApplicationData and is created on
                ' first import.
                System.IO.Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\")
            End If

            ' Error and duplicate log files in LocalApplicationData
            strStoredDir = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"
            ' There is one error file and one duplicates file per object name, for example
            ' Import_Jobs_Errors.xml. They are written only when that import produced errors or
            ' duplicates.
            strErrorFile = strStoredDir & "Import_" & TableAlias1 & "_Errors.xml"
            strDuplicatesFile = strStoredDir & "Import_" & TableAlias1 & "_Duplicates.xml"

            Dim strXML1 As String = String.Empty
            Dim strXML2 As String = String.Empty

            'Get All the elements "Jobs" and prepare for Import
            Try
                ' "//" selects elements with this name at any depth in the file, not only under
                ' the root. A file with none gives a total of 0, the While loop never runs, and
                ' Import returns True.
                xmlNodeList = xmlDoc.SelectNodes("//" & TableAlias1)
                iTotalRecord = xmlNodeList.Count
                While iCount < iTotalRecord
                    'Line by line Element Exported to strXML to sent to stored procedure in bacth of pBatchSize
                    strXML = String.Empty
                    ' With 5 records and a batch size of 2, the batches hold records 1–2, 3–4 and
                    ' 5, and iCount is 2, 4 and 5 after each batch. The Exit For stops the last
                    ' batch short instead of indexing past the node list.
                    For iLoopCoutner = 1 To pBatchSize
                        ' OuterXml keeps each record element intact. The batch is a plain
                        ' concatenation of elements that gets a single root wrapped around it
                        ' below.
                        strXML = strXML & xmlNodeList(iCount).OuterXml
                        iCount = iCount + 1
                        If iCount = iTotalRecord Then
                            Exit For
                        End If
                    Next

                    'Validate XML
                    If strXML <> String.Empty Then
                        objDB = New Database(StoredProcImport, ConnectString, True, False, True)
                        objDB.Add("@UserName", UserName)
                        ' The wrapper gives the batch one root element, for example
                        ' "<Import><Jobs/><Jobs/></Import>" for two records.
                        objDB.Add("@XML", "<Import>" & strXML & "</Import>")

                        If Not (tarrParameters Is Nothing) Then
                            For tintLoop = 0 To tarrParameters.Length - 1
                                tstrParameterName = Nothing
                                vParameterValue = Nothing
                                ' Unlike Search, numbering starts at index 0: element 0 becomes
                                ' @p1. The same parameters go with every batch.
                                tstrParameterName = "@p" & CStr(tintLoop + 1)
                                vParameterValue = tarrParameters(tintLoop)
                                If Not IsDBNull(vParameterValue) Then
                                    If Len(vParameterValue) = 0 Then
                                        vParameterValue = "*"
                                    End If
                                    objDB.Add(tstrParameterName, vParameterValue)
                                End If
                            Next
                        End If

                        ' The status is read from the first column of the first row of the first
                        ' table. The second column holds the message for codes 1 and 3. A result
                        ' with no rows makes the indexing throw, which ends up in the Catch below.
                        ds = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)

                        If Not (ds Is Nothing) Then
                            'Common Part
                            Select Case CInt(ds.Tables(0).Rows(0).Item(0))
                                ' For a successful batch this event is raised here and again after
                                ' the Select, so listeners see it twice.
                                Case 0 'Successfully Imported
                                    RaiseEvent ImportXMLEventNotification(iTotalRecord, iCount, iDuplicateRecords, iRecordFailed)
                                ' Counters go up by one per batch, not per record. With a batch
                                ' size of 10, one failing batch adds 1 to iRecordFailed and puts
                                ' all 10 records in the error file.
                                Case 1 'Errors
                                    RaiseEvent ImportXMLEventErrorNotification(iCount, CType(ds.Tables(0).Rows(0).Item(1), String))
                                    iRecordFailed = iRecordFailed + 1
                                    strXML1 = strXML1 & strXML
                                ' The whole batch is saved as duplicates, and the duplicate event
                                ' also receives the running count instead of a record position.
                                Case 2 'Duplicates
                                    RaiseEvent ImportXMLEventDuplicateNotification(iCount)
                                    iDuplicateRecords = iDuplicateRecords + 1
                                    strXML2 = strXML2 & strXML
                                ' Code 3 is handled exactly like code 1: an error event, a failed
                                ' count and the batch added to the error file.
                                Case 3 'Imported with Duplicates
                                    RaiseEvent ImportXMLEventErrorNotification(iCount, CType(ds.Tables(0).Rows(0).Item(1), String))
                                    iRecordFailed = iRecordFailed + 1
                                    strXML1 = strXML1 & strXML
                            End Select

                            ' Raised after every batch that returned a DataSet, so progress
                            ' reaches listeners even for error and duplicate batches. Status codes
                            ' outside 0 to 3 only trigger this event.
                            RaiseEvent ImportXMLEventNotification(iTotalRecord, iCount, iDuplicateRecords, iRecordFailed)
                        End If
                        ds = Nothing
                    End If
                End While
                ' Set only after all batches are sent. Any exception skips it, so the function
                ' then returns False.
                Import = True

            Catch ex As Exception
                ' Exceptions inside the batch loop are shown in a message box, not rethrown, so a
                ' caller running without a UI still gets only a False return.
                MsgBox(ex.Message)
            Finally
                xmlNodeList = Nothing

                If Not (strXML1 = String.Empty) Then
                    ' This runs after a failure too, so batches collected before the exception are
                    ' still written. StreamWriter on a path replaces any earlier file of the same
                    ' name.
                    Dim sw = New System.IO.StreamWriter(strErrorFile)
                    sw.Write("<Errors>" & strXML1 & "</Errors>")
                    sw.Close()
                End If

                If Not (strXML2 = String.Empty) Then
                    Dim sw = New System.IO.StreamWriter(strDuplicatesFile)
                    sw.Write("<Duplicates>" & strXML2 & "</Duplicates>")
                    sw.Close()
                End If

            End Try
        End Function

        ''' <summary>
        ''' The ID is sent only when non-empty. With no ID, the procedure receives only the user
        ''' name.
        ''' </summary>
        Public Overridable Function Export(Optional ByVal pstrID As String = "") As String
            Dim strResult As String = ""
            Dim objDB As Database

            If StoredProcExport = "" Then
                Throw New Exception("This object does not support export functionality")
            End If
            objDB = New Database(StoredProcExport, ConnectString, True, False, True)
            objDB.Add("@username", UserName)
            If pstrID <> "" Then
                objDB.Add("@ID", pstrID)
            End If
            ' The result must be one well-formed XML document. LoadXml below throws on anything
            ' else, including an empty string.
            strResult = CStr(objDB.Execute(Database.ResultType.Xml, False, True))

            Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            ' The reload and rewrite only re-indent the XML. WriteContentTo writes the document's
            ' content through a writer set to indented formatting.
            Dim xmlWriter As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(ms, System.Text.Encoding.Unicode)

            xmlDoc.LoadXml(strResult)
            xmlWriter.Formatting = System.Xml.Formatting.Indented
            xmlDoc.WriteContentTo(xmlWriter)
            ' Flush pushes buffered output into the MemoryStream. Without it the stream can be
            ' empty or cut short when read.
            xmlWriter.Flush()
            ' The reader must start at position 0. After writing, the stream sits at its end, and
            ' ReadToEnd would return an empty string.
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            Dim SR As System.IO.StreamReader = New System.IO.StreamReader(ms)
            strResult = SR.ReadToEnd

            Return strResult
        End Function

        ''' <summary>
        ''' Its signature matches a schema ValidationEventHandler. It only writes the message to the
        ''' console, so validation goes on after each error.
        ''' </summary>
        Public Sub ValidationEvent(ByVal errorid As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
            Console.Write(vbTab & "Validation error: " & args.Message)
        End Sub

        Public Overridable Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As DataSet
            Dim tobjDataSet As DataSet
            Dim objDB As Database

            If StoredProcGetByID = "" Then
                Throw New Exception("This object does not support GetByID functionality")
            End If

            If strRunAsUser = "" Then strRunAsUser = UserName

            objDB = New Database(StoredProcGetByID, ConnectString, True, False, True)
            objDB.Add("@username", strRunAsUser)
            objDB.Add("@id", tintEntityID)
            If DisplayInstance = True Then
                objDB.Add("@DisplayInstance", DisplayInstance)
            End If
            If tblnCancelRecentlyUsed Then
                objDB.Add("@CancelRecentlyUsed", 1)
            End If
            tobjDataSet = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)
            ' The name is the alias plus "Object", for example "JobsObject", which differs from
            ' the plain alias Search uses.
            tobjDataSet.DataSetName = Me.TableAlias1 & "Object"
            ' Renames result tables in order: the first table becomes TableAlias1, the second
            ' TableAlias2, and so on.
            RenameDataTables(tobjDataSet)
            Return tobjDataSet
        End Function

        ''' <summary>
        ''' Table index i gets TableAlias(i+1) only when that table exists and the alias is
        ''' non-empty. Tables beyond the 22nd keep their names. With 3 tables and only TableAlias1
        ''' and TableAlias3 set, tables 0 and 2 are renamed and table 1 is not.
        ''' </summary>
        Protected Sub RenameDataTables(ByRef tobjDataSet As DataSet)
            If tobjDataSet.Tables.Count >= 1 And Me.TableAlias1 <> "" Then
                tobjDataSet.Tables(0).TableName = TableAlias1
            End If
            If tobjDataSet.Tables.Count >= 2 And Me.TableAlias2 <> "" Then
                tobjDataSet.Tables(1).TableName = TableAlias2
            End If
            If tobjDataSet.Tables.Count >= 3 And Me.TableAlias3 <> "" Then
                tobjDataSet.Tables(2).TableName = TableAlias3
            End If
            If tobjDataSet.Tables.Count >= 4 And Me.TableAlias4 <> "" Then
                tobjDataSet.Tables(3).TableName = TableAlias4
            End If
            If tobjDataSet.Tables.Count >= 5 And Me.TableAlias5 <> "" Then
                tobjDataSet.Tables(4).TableName = TableAlias5
            End If
            If tobjDataSet.Tables.Count >= 6 And Me.TableAlias6 <> "" Then
                tobjDataSet.Tables(5).TableName = TableAlias6
            End If
            If tobjDataSet.Tables.Count >= 7 And Me.TableAlias7 <> "" Then
                tobjDataSet.Tables(6).TableName = TableAlias7
            End If
            If tobjDataSet.Tables.Count >= 8 And Me.TableAlias8 <> "" Then
                tobjDataSet.Tables(7).TableName = TableAlias8
            End If
            If tobjDataSet.Tables.Count >= 9 And Me.TableAlias9 <> "" Then
                tobjDataSet.Tables(8).TableName = TableAlias9
            End If
            If tobjDataSet.Tables.Count >= 10 And Me.TableAlias10 <> "" Then
                tobjDataSet.Tables(9).TableName = TableAlias10
            End If
            If tobjDataSet.Tables.Count >= 11 And Me.TableAlias11 <> "" Then
                tobjDataSet.Tables(10).TableName = TableAlias11
            End If
            If tobjDataSet.Tables.Count >= 12 And Me.TableAlias12 <> "" Then
                tobjDataSet.Tables(11).TableName = TableAlias12
            End If
            If tobjDataSet.Tables.Count >= 13 And Me.TableAlias13 <> "" Then
                tobjDataSet.Tables(12).TableName = TableAlias13
            End If
            If tobjDataSet.Tables.Count >= 14 And Me.TableAlias14 <> "" Then
                tobjDataSet.Tables(13).TableName = TableAlias14
            End If
            If tobjDataSet.Tables.Count >= 15 And Me.TableAlias15 <> "" Then
                tobjDataSet.Tables(14).TableName = TableAlias15
            End If
            If tobjDataSet.Tables.Count >= 16 And Me.TableAlias16 <> "" Then
                tobjDataSet.Tables(15).TableName = TableAlias16
            End If
            If tobjDataSet.Tables.Count >= 17 And Me.TableAlias17 <> "" Then
                tobjDataSet.Tables(16).TableName = TableAlias17
            End If
            If tobjDataSet.Tables.Count >= 18 And Me.TableAlias18 <> "" Then
                tobjDataSet.Tables(17).TableName = TableAlias18
            End If
            If tobjDataSet.Tables.Count >= 19 And Me.TableAlias19 <> "" Then
                tobjDataSet.Tables(18).TableName = TableAlias19
            End If
            If tobjDataSet.Tables.Count >= 20 And Me.TableAlias20 <> "" Then
                tobjDataSet.Tables(19).TableName = TableAlias20
            End If
            If tobjDataSet.Tables.Count >= 21 And Me.TableAlias21 <> "" Then
                tobjDataSet.Tables(20).TableName = TableAlias21
            End If
            If tobjDataSet.Tables.Count >= 22 And Me.TableAlias22 <> "" Then
                tobjDataSet.Tables(21).TableName = TableAlias22
            End If

        End Sub

        ''' <summary>
        ''' The scalar the procedure returns is never read. The answer depends only on whether
        ''' Execute throws, so the procedure denies by raising an error.
        ''' </summary>
        Public Overridable Function VerifyUserPermissions1(ByVal pAction As enuSystemAction) As Boolean

            Dim objDB As Database
            Dim pBooleanState As Boolean = True

            objDB = New Database("p_sup_get_user_object_permissions", ConnectString, True, False, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@object", Me.GetBusinessObjectName)
            objDB.Add("@action", pAction.ToString)
            Try
                objDB.Execute(Database.ResultType.Scalar, False, True)
            Catch ex As Exception
                ' Every exception gives False, including connection or timeout failures, so a
                ' failed check looks the same as a denied permission.
                pBooleanState = False
            End Try

            Return pBooleanState

        End Function

        ''' <summary>
        ''' Unlike GetByID, this always uses this procedure and sets no table names. Only the
        ''' DataSet name is fixed.
        ''' </summary>
        Public Overridable Function GetWhereUsed(ByVal pFieldName As String, ByVal pFieldID As Object) As DataSet
            Dim objDB As Database
            Dim tobjDataSet As DataSet


            objDB = New Database("p_obj_systemobject_getwhereused", ConnectString, True, False, True)
            objDB.Add("@username", UserName)
            objDB.Add("@fieldname", pFieldName)
            objDB.Add("@ID", pFieldID)
            tobjDataSet = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)

            ' The DataSet name is fixed as "Tables" whatever the object type.
            tobjDataSet.DataSetName = "Tables"
            Return tobjDataSet
        End Function

        ''' <summary>
        ''' Returns one table, "UserFieldInfo", with one row per slot: 22 String, 8 Float, 6
        ''' DateTime and 4 Bool, which is 40 rows in that order. DataType holds the display words
        ''' Text, Numeric, Date and Checkbox.
        ''' </summary>
        Public Overridable Function GetUserFields() As DataSet
            Dim UserFieldsData As DataSet = New DataSet
            Dim oDT As DataTable
            Dim UserFields As DataSet = New DataSet
            Dim oDR As DataRow
            Dim iLoopCounter As Integer = 1
            ' Only the first table's first row is read. It is a wide row with columns such as
            ' "String1Label", "String1Active" and "String1Mandatory" for each slot.
            Dim objDB = New Database("p_obj_userfield_get", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)

            UserFieldsData = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)

            oDT = New DataTable("UserFieldInfo")
            oDT.Columns.Add("Label", GetType(System.String))
            oDT.Columns.Add("Active", GetType(System.Boolean))
            oDT.Columns.Add("DataType", GetType(System.String))
            oDT.Columns.Add("ColumnName", GetType(System.String))
            oDT.Columns.Add("Mandatory", GetType(Boolean))

            ' With no configuration stored yet, the same 40 rows come back blank and inactive, so
            ' callers always get the full slot list to edit.
            If UserFieldsData.Tables(0).Rows.Count = 0 Then
                'Return only the table Structure
                For iLoopCounter = 1 To 22
                    oDR = oDT.NewRow
                    oDR.Item("Label") = ""
                    oDR.Item("Active") = False
                    oDR.Item("DataType") = "Text"
                    oDR.Item("ColumnName") = "String" & iLoopCounter
                    oDR.Item("Mandatory") = False
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 8
                    oDR = oDT.NewRow
                    oDR.Item("Label") = ""
                    oDR.Item("Active") = False
                    oDR.Item("DataType") = "Numeric"
                    oDR.Item("ColumnName") = "Float" & iLoopCounter
                    oDR.Item("Mandatory") = False
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 6
                    oDR = oDT.NewRow
                    oDR.Item("Label") = ""
                    oDR.Item("Active") = False
                    oDR.Item("DataType") = "Date"
                    oDR.Item("ColumnName") = "DateTime" & iLoopCounter
                    oDR.Item("Mandatory") = False
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 4
                    oDR = oDT.NewRow
                    oDR.Item("Label") = ""
                    oDR.Item("Active") = False
                    oDR.Item("DataType") = "Checkbox"
                    oDR.Item("ColumnName") = "Bool" & iLoopCounter
                    oDR.Item("Mandatory") = False
                    oDT.Rows.Add(oDR)
                Next

                UserFields.Tables.Add(oDT)

                Return UserFields
            End If


            With UserFieldsData.Tables(0).Rows(0)
                'Transfer to New Table
                For iLoopCounter = 1 To 22
                    oDR = oDT.NewRow
                    ' For slot 3 of the String group, this reads "String3Label" from the wide row.
                    ' A missing column throws, so the procedure must return every Label, Active
                    ' and Mandatory column for all 40 slots.
                    oDR.Item("Label") = .Item("String" & (iLoopCounter) & "Label")
                    oDR.Item("Active") = .Item("String" & (iLoopCounter) & "Active")
                    oDR.Item("DataType") = "Text"
                    oDR.Item("ColumnName") = "String" & iLoopCounter
                    oDR.Item("Mandatory") = .Item("String" & (iLoopCounter) & "Mandatory")
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 8
                    oDR = oDT.NewRow
                    oDR.Item("Label") = .Item("Float" & (iLoopCounter) & "Label")
                    oDR.Item("Active") = .Item("Float" & (iLoopCounter) & "Active")
                    oDR.Item("DataType") = "Numeric"
                    oDR.Item("ColumnName") = "Float" & iLoopCounter
                    oDR.Item("Mandatory") = .Item("Float" & (iLoopCounter) & "Mandatory")
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 6
                    oDR = oDT.NewRow
                    oDR.Item("Label") = .Item("DateTime" & (iLoopCounter) & "Label")
                    oDR.Item("Active") = .Item("DateTime" & (iLoopCounter) & "Active")
                    oDR.Item("DataType") = "Date"
                    oDR.Item("ColumnName") = "DateTime" & iLoopCounter
                    oDR.Item("Mandatory") = .Item("DateTime" & (iLoopCounter) & "Mandatory")
                    oDT.Rows.Add(oDR)
                Next

                For iLoopCounter = 1 To 4
                    oDR = oDT.NewRow
                    oDR.Item("Label") = .Item("Bool" & (iLoopCounter) & "Label")
                    oDR.Item("Active") = .Item("Bool" & (iLoopCounter) & "Active")
                    oDR.Item("DataType") = "Checkbox"
                    oDR.Item("ColumnName") = "Bool" & iLoopCounter
                    oDR.Item("Mandatory") = .Item("Bool" & (iLoopCounter) & "Mandatory")
                    oDT.Rows.Add(oDR)
                Next
                UserFields.Tables.Add(oDT)

                Return UserFields
            End With
        End Function

        ''' <summary>
        ''' This is the reverse of GetUserFields. Each input row becomes three columns of one wide
        ''' row, named from its ColumnName, such as "Float2Label", "Float2Active" and
        ''' "Float2Mandatory".
        ''' </summary>
        Public Overridable Sub UpdateUserFields(ByVal objDataSet As DataSet)
            Dim ds As DataSet = New DataSet
            Dim oRow As DataRow
            Dim oDT As DataTable = New DataTable("UserFieldInfo")

            ' Columns are added without a type, so they are strings. Two input rows with the same
            ' ColumnName make Columns.Add throw a DuplicateNameException.
            For Each oRow In objDataSet.Tables(0).Rows
                oDT.Columns.Add(oRow("ColumnName").ToString & "Label")
                oDT.Columns.Add(oRow("ColumnName").ToString & "Active")
                oDT.Columns.Add(oRow("ColumnName").ToString & "Mandatory")
            Next

            ' Only one row is built. All slots share it, and the procedure receives a single
            ' record.
            oRow = oDT.NewRow

            For Each [oR] As DataRow In objDataSet.Tables(0).Rows
                oRow([oR].Item("ColumnName").ToString & "Label") = [oR].Item("Label")
                oRow([oR].Item("ColumnName").ToString & "Active") = [oR].Item("Active")
                oRow([oR].Item("ColumnName").ToString & "Mandatory") = [oR].Item("Mandatory")
            Next

            oDT.Rows.Add(oRow)
            ds.Tables.Add(oDT)

            Dim objDB = New Database("p_obj_userfield_update", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            ' The XML root is the DataSet's default name with a "UserFieldInfo" element holding
            ' the wide row.
            objDB.Add("@XML", ds.GetXml())

            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Like GetUserFieldData, but always asks for ID 0 and adds a Clear column.
        ''' BatchUpdateUserFieldData reads that column.
        ''' </summary>
        Public Overridable Function GetUserFieldBatchData() As DataSet
            Dim UserFieldsData As DataSet = New DataSet
            Dim oDT As DataTable
            Dim UserFields As DataSet = New DataSet
            Dim oDR As DataRow
            Dim iLoopCounter As Integer = 1
            ' The procedure name is given with square brackets, unlike the other names in this
            ' class.
            Dim objDB = New Database("[p_obj_userfield_data_get_batchupdate]", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", 0)

            UserFieldsData = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)

            oDT = New DataTable("UserFieldData")
            oDT.Columns.Add("Label", GetType(System.String))
            oDT.Columns.Add("Value", GetType(System.String))
            oDT.Columns.Add("Clear", GetType(System.Boolean))
            ' New rows start with Clear = False. BatchUpdateUserFieldData converts Clear with
            ' CBool, so it needs a value rather than DBNull.
            oDT.Columns("Clear").DefaultValue = False
            oDT.Columns.Add("ColumnName", GetType(System.String))
            oDT.Columns.Add("DataType", GetType(System.Int32))
            oDT.Columns.Add("Mandatory", GetType(System.Boolean))

            ' An empty result still returns the table with its columns, so callers can bind to it
            ' without a null check.
            If UserFieldsData.Tables(0).Rows.Count = 0 Then
                UserFields.Tables.Add(oDT)
                Return UserFields
            End If


            With UserFieldsData.Tables(0).Rows(0)
                'Transfer Only Active Fields to New Table
                For iLoopCounter = 1 To 22
                    ' Only slots whose Active flag is true are returned. DBNull or False skips the
                    ' slot, so the row count varies between 0 and 40.
                    If Not IsNullOrFalse(.Item("String" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("String" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("String" & (iLoopCounter))
                        oDR.Item("ColumnName") = "String" & iLoopCounter
                        ' DataType is a number here: 1 for String, 2 for Float, 3 for DateTime and
                        ' 4 for Bool. This differs from the text codes in GetUserFields.
                        oDR.Item("DataType") = 1
                        oDR.Item("Mandatory") = .Item("String" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 8
                    If Not IsNullOrFalse(.Item("Float" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("Float" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("Float" & (iLoopCounter))
                        oDR.Item("ColumnName") = "Float" & iLoopCounter
                        oDR.Item("DataType") = 2
                        oDR.Item("Mandatory") = .Item("Float" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 6
                    If Not IsNullOrFalse(.Item("DateTime" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("DateTime" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("DateTime" & (iLoopCounter))
                        oDR.Item("ColumnName") = "DateTime" & iLoopCounter
                        oDR.Item("DataType") = 3
                        oDR.Item("Mandatory") = .Item("DateTime" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 4
                    If Not IsNullOrFalse(.Item("Bool" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("Bool" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("Bool" & (iLoopCounter))
                        oDR.Item("ColumnName") = "Bool" & iLoopCounter
                        oDR.Item("DataType") = 4
                        oDR.Item("Mandatory") = .Item("Bool" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next
                UserFields.Tables.Add(oDT)

                Return UserFields
            End With
        End Function

        ''' <summary>
        ''' Reads one entity's slot values from the wide row the procedure returns, keeping only
        ''' active slots, with the same numeric DataType codes as the batch version.
        ''' </summary>
        Public Overridable Function GetUserFieldData(ByVal pIntID As Integer) As DataSet
            Dim UserFieldsData As DataSet = New DataSet
            Dim oDT As DataTable
            Dim UserFields As DataSet = New DataSet
            Dim oDR As DataRow
            Dim iLoopCounter As Integer = 1
            Dim objDB = New Database("p_obj_userfield_data_get", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", pIntID)

            UserFieldsData = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)

            oDT = New DataTable("UserFieldData")
            oDT.Columns.Add("Label", GetType(System.String))
            oDT.Columns.Add("Value", GetType(System.String))
            oDT.Columns.Add("ColumnName", GetType(System.String))
            oDT.Columns.Add("DataType", GetType(System.Int32))
            oDT.Columns.Add("Mandatory", GetType(System.Boolean))

            ' With no row for this entity, an empty table with the full column set comes back.
            If UserFieldsData.Tables(0).Rows.Count = 0 Then
                UserFields.Tables.Add(oDT)
                Return UserFields
            End If


            With UserFieldsData.Tables(0).Rows(0)
                'Transfer Only Active Fields to New Table
                For iLoopCounter = 1 To 22
                    ' Value is read from the bare slot column, such as "String1", next to its
                    ' Label and Mandatory columns. Value is a string column, so numbers, dates and
                    ' booleans arrive as text.
                    If Not IsNullOrFalse(.Item("String" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("String" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("String" & (iLoopCounter))
                        oDR.Item("ColumnName") = "String" & iLoopCounter
                        oDR.Item("DataType") = 1
                        oDR.Item("Mandatory") = .Item("String" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 8
                    If Not IsNullOrFalse(.Item("Float" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("Float" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("Float" & (iLoopCounter))
                        oDR.Item("ColumnName") = "Float" & iLoopCounter
                        oDR.Item("DataType") = 2
                        oDR.Item("Mandatory") = .Item("Float" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 6
                    If Not IsNullOrFalse(.Item("DateTime" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("DateTime" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("DateTime" & (iLoopCounter))
                        oDR.Item("ColumnName") = "DateTime" & iLoopCounter
                        oDR.Item("DataType") = 3
                        oDR.Item("Mandatory") = .Item("DateTime" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next

                For iLoopCounter = 1 To 4
                    If Not IsNullOrFalse(.Item("Bool" & (iLoopCounter) & "Active")) Then
                        oDR = oDT.NewRow
                        oDR.Item("Label") = .Item("Bool" & (iLoopCounter) & "Label")
                        oDR.Item("Value") = .Item("Bool" & (iLoopCounter))
                        oDR.Item("ColumnName") = "Bool" & iLoopCounter
                        oDR.Item("DataType") = 4
                        oDR.Item("Mandatory") = .Item("Bool" & (iLoopCounter) & "Mandatory")
                        oDT.Rows.Add(oDR)
                    End If
                Next
                UserFields.Tables.Add(oDT)

                Return UserFields
            End With
        End Function

        ''' <summary>
        ''' Returns True for DBNull and for any value CBool reads as False. For example, 0 and
        ''' "False" give True, while 1 and "True" give False. A value CBool cannot convert throws.
        ''' </summary>
        Private Function IsNullOrFalse(ByVal pVal As Object) As Boolean
            If IsDBNull(pVal) Then
                Return True
            ElseIf Not CBool(pVal) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Turns the per-slot rows from GetUserFieldData back into one wide row of all 40 slot
        ''' columns. Slots absent from the input are sent as DBNull, which can overwrite stored
        ''' values with null.
        ''' </summary>
        Public Overridable Sub UpdateUserFieldData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
            Dim iLoopCounter As Integer = 0
            Dim oRow As DataRow
            Dim oDT As DataTable
            Dim ds As DataSet = New DataSet
            ' The arrays are one longer than needed so that indexes 1 to 22, 8, 6 and 4 can be
            ' used directly. Index 0 stays unused.
            Dim colDString As Object() = New Object(23) {}
            Dim colDFloat As Object() = New Object(9) {}
            Dim colDDatetine As Object() = New Object(7) {}
            Dim colDBool As Object() = New Object(5) {}
            Dim [oR] As DataRow

            oDT = New DataTable("UserFieldData")

            ' Float columns are Double and Bool columns are Boolean, so the string Value from the
            ' input must convert when it is put into the row. DateTime columns are strings here,
            ' unlike in the batch version.
            For iLoopCounter = 1 To 22
                oDT.Columns.Add(("String" & iLoopCounter), GetType(System.String))
            Next
            For iLoopCounter = 1 To 8
                oDT.Columns.Add(("Float" & iLoopCounter), GetType(System.Double))
            Next
            For iLoopCounter = 1 To 6
                oDT.Columns.Add(("DateTime" & iLoopCounter), GetType(System.String))
            Next
            For iLoopCounter = 1 To 4
                oDT.Columns.Add(("Bool" & iLoopCounter), GetType(System.Boolean))
            Next

            For iLoopCounter = 1 To 22
                colDString(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    ' The first row whose ColumnName matches wins, and Exit For stops the search.
                    ' The Else branch only resets to DBNull, which the line before the loop
                    ' already set.
                    If [oR].Item("ColumnName") = ("String" & iLoopCounter) Then
                        colDString(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    Else
                        colDString(iLoopCounter) = DBNull.Value
                    End If
                Next
            Next
            For iLoopCounter = 1 To 8
                colDFloat(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("Float" & iLoopCounter) Then
                        colDFloat(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    Else
                        colDFloat(iLoopCounter) = DBNull.Value
                    End If
                Next
            Next
            For iLoopCounter = 1 To 6
                colDDatetine(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("DateTime" & iLoopCounter) Then
                        If IsDBNull([oR].Item("Value")) Then
                            colDDatetine(iLoopCounter) = DBNull.Value
                        Else
                            ' Dates are sent as text with minutes precision, so seconds are
                            ' dropped. A Value that Convert.ToDateTime cannot parse throws here.
                            colDDatetine(iLoopCounter) = Format(Convert.ToDateTime([oR].Item("Value")), "yyyy-MM-dd HH:mm")
                        End If
                        Exit For
                    Else
                        colDDatetine(iLoopCounter) = DBNull.Value
                    End If
                Next
            Next
            For iLoopCounter = 1 To 4
                colDBool(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("Bool" & iLoopCounter) Then
                        colDBool(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    Else
                        colDBool(iLoopCounter) = DBNull.Value
                    End If
                Next
            Next

            ' One wide row carries every slot. Its column order follows the String, Float,
            ' DateTime, Bool order built above.
            oRow = oDT.NewRow

            For iLoopCounter = 1 To 22
                oRow(("String" & iLoopCounter)) = colDString(iLoopCounter)
            Next
            For iLoopCounter = 1 To 8
                oRow(("Float" & iLoopCounter)) = colDFloat(iLoopCounter)
            Next
            For iLoopCounter = 1 To 6
                oRow(("DateTime" & iLoopCounter)) = colDDatetine(iLoopCounter)
            Next

            For iLoopCounter = 1 To 4
                oRow(("Bool" & iLoopCounter)) = colDBool(iLoopCounter)
            Next

            oDT.Rows.Add(oRow)
            ds.Tables.Add(oDT)

            Dim objDB = New Database("p_obj_userfield_data_update", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", tintEntityID)
            ' The XML has a "UserFieldData" element holding the single wide row. The ID selects
            ' the entity the values belong to.
            objDB.Add("@XML", ds.GetXml())

            ' The returned DataSet is discarded. Only a thrown exception signals failure.
            objDB.Execute(Database.ResultType.DataSet, False, True)

        End Sub

        Public Overridable Sub BatchUpdateUserFieldData(ByVal tdtUserField As DataSet, ByVal objDataSet As DataSet)
            Dim iLoopCounter As Integer = 0
            Dim oRow As DataRow
            Dim oDT As DataTable
            Dim ds As DataSet = New DataSet
            Dim colDString As Object() = New Object(23) {}
            Dim colDFloat As Object() = New Object(9) {}
            Dim colDDatetine As Object() = New Object(7) {}
            Dim colDBool As Object() = New Object(5) {}
            Dim [oR] As DataRow
            ' The Boolean arrays start as all False, so slots absent from the input are sent with
            ' Clear False and a DBNull value.
            Dim colIsClearString As Boolean() = New Boolean(22) {}
            Dim colIsClearFloat As Boolean() = New Boolean(8) {}
            Dim colIsClearDateTime As Boolean() = New Boolean(6) {}
            Dim colIsClearBool As Boolean() = New Boolean(4) {}

            oDT = New DataTable("UserFieldData")

            ' Each slot gets a Clear column followed by its value column, for example
            ' "ClearString1" then "String1". DateTime here is a real DateTime column rather than
            ' formatted text.
            For iLoopCounter = 1 To 22
                oDT.Columns.Add(("ClearString" & iLoopCounter), GetType(System.Boolean))
                oDT.Columns.Add(("String" & iLoopCounter), GetType(System.String))
            Next
            For iLoopCounter = 1 To 8
                oDT.Columns.Add(("ClearFloat" & iLoopCounter), GetType(System.Boolean))
                oDT.Columns.Add(("Float" & iLoopCounter), GetType(System.Double))
            Next
            For iLoopCounter = 1 To 6
                oDT.Columns.Add(("ClearDateTime" & iLoopCounter), GetType(System.Boolean))
                oDT.Columns.Add(("DateTime" & iLoopCounter), GetType(System.DateTime))
            Next
            For iLoopCounter = 1 To 4
                oDT.Columns.Add(("ClearBool" & iLoopCounter), GetType(System.Boolean))
                oDT.Columns.Add(("Bool" & iLoopCounter), GetType(System.Boolean))
            Next

            For iLoopCounter = 1 To 22
                colDString(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("String" & iLoopCounter) Then
                        ' CBool on DBNull throws, so every input row needs a Clear value. Rows
                        ' made by GetUserFieldBatchData get False by default.
                        colIsClearString(iLoopCounter) = CBool([oR].Item("Clear"))
                        ' When Clear is set, the value is left as DBNull even if one was supplied.
                        ' The flag alone tells the procedure to empty that slot.
                        If colIsClearString(iLoopCounter) Then
                            Exit For
                        End If
                        colDString(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    End If
                Next
            Next
            For iLoopCounter = 1 To 8
                colDFloat(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("Float" & iLoopCounter) Then
                        colIsClearFloat(iLoopCounter) = CBool([oR].Item("Clear"))
                        If colIsClearFloat(iLoopCounter) Then
                            Exit For
                        End If
                        colDFloat(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    End If
                Next
            Next
            For iLoopCounter = 1 To 6
                colDDatetine(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("DateTime" & iLoopCounter) Then
                        colIsClearDateTime(iLoopCounter) = CBool([oR].Item("Clear"))
                        If colIsClearDateTime(iLoopCounter) Then
                            Exit For
                        End If
                        If IsDBNull([oR].Item("Value")) Then
                            colDDatetine(iLoopCounter) = DBNull.Value
                        Else
                            ' CDate converts the value using the current culture, so text dates
                            ' must be in a form that culture parses.
                            colDDatetine(iLoopCounter) = CDate([oR].Item("Value"))
                        End If
                        Exit For
                    End If
                Next
            Next
            For iLoopCounter = 1 To 4
                colDBool(iLoopCounter) = DBNull.Value
                For Each [oR] In objDataSet.Tables(0).Rows
                    If [oR].Item("ColumnName") = ("Bool" & iLoopCounter) Then
                        colIsClearBool(iLoopCounter) = CBool([oR].Item("Clear"))
                        If colIsClearBool(iLoopCounter) Then
                            Exit For
                        End If
                        colDBool(iLoopCounter) = [oR].Item("Value")
                        Exit For
                    End If
                Next
            Next

            ' All flags and values go into one row, so every selected entity receives the same
            ' changes.
            oRow = oDT.NewRow

            For iLoopCounter = 1 To 22
                oRow(("ClearString" & iLoopCounter)) = colIsClearString(iLoopCounter)
                oRow(("String" & iLoopCounter)) = colDString(iLoopCounter)
            Next
            For iLoopCounter = 1 To 8
                oRow(("ClearFloat" & iLoopCounter)) = colIsClearFloat(iLoopCounter)
                oRow(("Float" & iLoopCounter)) = colDFloat(iLoopCounter)
            Next
            For iLoopCounter = 1 To 6
                oRow(("ClearDateTime" & iLoopCounter)) = colIsClearDateTime(iLoopCounter)
                oRow(("DateTime" & iLoopCounter)) = colDDatetine(iLoopCounter)
            Next

            For iLoopCounter = 1 To 4
                oRow(("ClearBool" & iLoopCounter)) = colIsClearBool(iLoopCounter)
                oRow(("Bool" & iLoopCounter)) = colDBool(iLoopCounter)
            Next

            oDT.Rows.Add(oRow)
            ds.Tables.Add(oDT)

            Dim objDB = New Database("p_obj_userfield_batch_data_update", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            ' The rows to update travel as XML in a separate parameter from the values. The
            ' procedure applies the one value row to every entity listed there.
            objDB.Add("@BatchUpdateRows", tdtUserField.GetXml())
            objDB.Add("@XML", ds.GetXml())

            objDB.Execute(Database.ResultType.DataSet, False, True)

        End Sub


        ''' <summary>
        ''' The result must contain at least two tables. They are renamed "Restricted" and "Users",
        ''' and fewer tables make the indexing throw.
        ''' </summary>
        Public Overridable Function GetUserRestrictionData(ByVal PIntID As Integer, Optional ByVal FacilityID As Integer = 0) As DataSet
            Dim tSystemObjectUserRestictionData = New DataSet
            Dim objDB = New Database("p_obj_userrestriction_data_get", ConnectString, True, False, True)
            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", PIntID)
            ' A FacilityID of 0 or below is not sent, so the procedure's own default applies.
            If FacilityID > 0 Then
                objDB.Add("@FacilityID", FacilityID)
            End If

            tSystemObjectUserRestictionData = CType(objDB.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)
            tSystemObjectUserRestictionData.Tables(0).TableName = "Restricted"
            tSystemObjectUserRestictionData.Tables(1).TableName = "Users"
            Return tSystemObjectUserRestictionData

        End Function

        ''' <summary>
        ''' Sends the caller's dataset XML as given, with no metadata stripping and no reshaping, so
        ''' its table names must be ones the procedure understands.
        ''' </summary>
        Public Overridable Sub UpdateUserRestrictionData(ByVal tintEntityID As Integer, ByVal objDataSet As DataSet)
            Dim objDB = New Database("p_obj_userrestriction_data_update", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", tintEntityID)
            objDB.Add("@XML", objDataSet.GetXml)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

        ''' <summary>
        ''' Deletes by entity ID and object name only, with no dataset involved.
        ''' </summary>
        Public Overridable Sub DeleteUserRestrictionData(ByVal tintEntityID As Integer)
            Dim objDB = New Database("p_obj_userrestriction_data_delete", ConnectString, True, False, True)

            objDB.Add("@UserName", UserName)
            objDB.Add("@SystemObjectName", TableAlias1)
            objDB.Add("@ID", tintEntityID)
            objDB.Execute(Database.ResultType.Scalar, False, True)
        End Sub

    End Class
End Namespace
