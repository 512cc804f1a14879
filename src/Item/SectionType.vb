' Maps section types, with their grades, parameters and shortcut codes, onto the base business
' object and adds a few direct stored-procedure calls. GetExtended fetches a wider record,
' BatchUpdate applies chosen settings to many section types in one call, and two lookups return
' weight-calculation options. Import overrides the base version: it reads an XML file, sends its
' SectionRegion elements to the import procedure in batches, and writes the batches the procedure
' flags to error and duplicate log files.
Namespace Item
Public Class SectionType
    Inherits Base.BaseBusinessObject

    Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "SectionType"
        Me.TableAlias2 = "SectionType_Meta"
        Me.TableAlias3 = "SectionTypeGrade"
        Me.TableAlias4 = "SectionTypeGrade_Meta"
        Me.TableAlias5 = "SectionParameters"
        Me.TableAlias6 = "ItemShortcutCode"
        Me.TableAlias7 = "ItemShortcutCode_Meta"
        Me.TableAliasSearch = "SectionType"

        Me.StoredProcInsert = "p_obj_sectiontype_insert"
        Me.StoredProcUpdate = "p_obj_sectiontype_update"
        Me.StoredProcDelete = "p_obj_sectiontype_delete"
        Me.StoredProcSearch = "p_obj_sectiontype_search"
        Me.StoredProcGetByID = "p_obj_sectiontype_getbyid"
        Me.StoredProcDeleteByID = "p_obj_sectiontype_deletebyid"

        StoredProcExport = "p_obj_sectiontype_export"
        StoredProcImport = "p_obj_sectiontype_import"

    End Sub

    ''' <summary>
    ''' Returns the extended record exactly as the procedure produces it; unlike ItemLocation's
    ''' fetches, no tables are renamed.
    ''' </summary>
    Public Function GetExtended(ByVal tnItemID As Integer) As Data.DataSet
        Dim mdbDatabase As New Support.Database("p_obj_sectiontype_getbyid_ex", MyBase.ConnectString, True)

        mdbDatabase.Add("@username", MyBase.UserName)
        mdbDatabase.Add("@id", tnItemID)
        GetExtended = DirectCast(mdbDatabase.Execute(Support.Database.ResultType.DataSet), System.Data.DataSet)
    End Function

    ''' <summary>
    ''' Sends the selected section types as DataSet XML, together with setting values and apply-to
    ''' flags. Every optional argument defaults to 0 or False, so a caller passing only the DataSet
    ''' still sends all fourteen setting parameters.
    ''' </summary>
    Public Sub BatchUpdate(ByVal tobjDataSet As DataSet, Optional tintSectionRollTypeID As Integer = 0, Optional tintWeightCalcTypeID As Integer = 0, Optional tintCostCodeID As Integer = 0, Optional tintPriceUnitID As Integer = 0, Optional tintApplyToItemsCostCode As Integer = 0, Optional tintApplyToItemsPriceUnit As Integer = 0, Optional tintIgnoreInNest As Integer = 0, Optional tintApplyToItemsIgnoreInNest As Boolean = False, Optional tblnCreateProductionWorkOrder As Boolean = False, Optional tblnApplyToCreateProductionWorkOrder As Boolean = False, Optional tblnBackFlush As Boolean = False, Optional ApplyToBackFlush As Boolean = False, Optional tblDisplayFlatInNestWizard As Boolean = False, Optional ApplyDisplayFlatInNestWizard As Boolean = False)
        Dim mdbDatabase As New Support.Database("p_obj_sectiontype_batchupdate", MyBase.ConnectString, True)

        mdbDatabase.Add("@username", MyBase.UserName)
        mdbDatabase.Add("@XML", tobjDataSet.GetXml)

        mdbDatabase.Add("@SectionRollTypeID", tintSectionRollTypeID)
        mdbDatabase.Add("@WeightCalcTypeID", tintWeightCalcTypeID)
        mdbDatabase.Add("@CostCodeID", tintCostCodeID)
        mdbDatabase.Add("@PriceUnitID", tintPriceUnitID)

        mdbDatabase.Add("@ApplyToItemsCostCode", tintApplyToItemsCostCode)
        mdbDatabase.Add("@ApplyToItemsPriceUnit", tintApplyToItemsPriceUnit)

        mdbDatabase.Add("@IgnoreInNest", tintIgnoreInNest)
        mdbDatabase.Add("@ApplyToItemsIgnoreInNest", tintApplyToItemsIgnoreInNest)

        mdbDatabase.Add("@CreateProductionWorkOrder", tblnCreateProductionWorkOrder)
        mdbDatabase.Add("@ApplyToCreateProductionWorkOrder", tblnApplyToCreateProductionWorkOrder)

        mdbDatabase.Add("@BackFlush", tblnBackFlush)
        mdbDatabase.Add("@ApplyToBackFlush", ApplyToBackFlush)

        mdbDatabase.Add("@DisplayFlatInNestWizard", tblDisplayFlatInNestWizard)
        mdbDatabase.Add("@ApplyDisplayFlatInNestWizard", ApplyDisplayFlatInNestWizard)

        mdbDatabase.Execute(Support.Database.ResultType.Scalar)
    End Sub

    ''' <summary>
    ''' Both lookup methods call the same generic lookup procedure and differ only in the list name
    ''' they ask for.
    ''' </summary>
    Function GetLinearWeightCalcWithEach() As Data.DataSet
        Dim mobjDatabase As New Support.Database("p_obj_lookup_search", MyBase.ConnectString, True)
        mobjDatabase.Add("@username", MyBase.UserName)
        mobjDatabase.Add("@name", "LINEARWEIGHTCALCTYPEWITHEACH")
        GetLinearWeightCalcWithEach = DirectCast(mobjDatabase.Execute(Support.Database.ResultType.DataSet), System.Data.DataSet)
    End Function

    Function GetNonLinearWeightCalcWithEach() As Data.DataSet
        Dim mobjDatabase As New Support.Database("p_obj_lookup_search", MyBase.ConnectString, True)
        mobjDatabase.Add("@username", MyBase.UserName)
        mobjDatabase.Add("@name", "NONLINEARWEIGHTCALCTYPEWITHEACH")
        GetNonLinearWeightCalcWithEach = DirectCast(mobjDatabase.Execute(Support.Database.ResultType.DataSet), System.Data.DataSet)
    End Function

    ''' <summary>
    ''' Returns True only when the batch loop completes; if an exception occurs while sending
    ''' batches, its message is shown in a message box and the function returns its default False.
    ''' </summary>
    Public Overrides Function Import(pXMLFileName As String, Optional pBatchSize As Integer = 1, Optional tarrParameters As Object() = Nothing) As Boolean
        ' Throws before touching the file if no import procedure name is set.
        If StoredProcImport = "" Then
            Throw New System.Exception("This object does not support Import functionality")
        End If
        Dim xml As String
        Dim objXmlDoc As Xml.XmlDocument
        Dim cmdDB As Support.Database
        Dim strparamName As String
        Dim objParam As Object
        Dim objXmlFile As Xml.XmlTextReader
        Dim xmlRegion As Xml.XmlNodeList
        Dim regionCount As Integer
        Dim ctr As Integer
        Dim ctrImported As Integer
        Dim ctrError As Integer
        Dim XMLResult As DataSet

        Dim i As Integer
        Dim ErrorPath As String
        Dim DuplicatePath As String
        Dim ErrorXML As String
        Dim DuplicateXML As String

        Try
            objXmlFile = New Xml.XmlTextReader(pXMLFileName)
            ' A null resolver stops the reader from fetching external DTDs or entities while the
            ' document loads.
            objXmlFile.XmlResolver = Nothing
            objXmlDoc = New System.Xml.XmlDocument

            objXmlDoc.Load(objXmlFile)

        Catch theException As Exception
            ' Any read or parse failure is replaced by this generic message; the Finally block
            ' still closes the reader.
            Throw New System.Exception("Invalid file format")

        Finally
            If objXmlFile IsNot Nothing Then
                objXmlFile.Close()
            End If
        End Try

        regionCount = 0
        ctr = 0
        ctrImported = 0
        ctrError = 0

        ' Logs go to a fixed DataportLog folder under the user's local application data, which is
        ' created on first use.
        If Not IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\") Then
            IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\")
        End If

        Dim LogLocation As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Lorvivia-CDBDF0B5-120E-4D59-9EFD-C681F469ABD3\DataportLog\"

        ' File names include TableAlias1, so for this class they are Import_SectionType_Errors.xml
        ' and Import_SectionType_Duplicates.xml.
        ErrorPath = LogLocation & "Import_" & Me.TableAlias1 & "_Errors.xml"
        DuplicatePath = LogLocation & "Import_" & Me.TableAlias1 & "_Duplicates.xml"
        ErrorXML = String.Empty
        DuplicateXML = String.Empty

        Try
            ' The XPath matches SectionRegion elements at any depth; other elements in the file
            ' are ignored.
            xmlRegion = objXmlDoc.SelectNodes("//SectionRegion")
            regionCount = xmlRegion.Count

            ' Each pass builds one batch of up to pBatchSize element strings. With 5 elements and
            ' a batch size of 2, the batches hold elements 0–1, 2–3 and 4; in the last one ctr
            ' reaches 5 and Exit For stops the inner loop before it indexes past the list.
            While ctr < regionCount

                xml = String.Empty
                For i = 1 To pBatchSize
                    xml = xml & xmlRegion(ctr).OuterXml


                    ctr += 1
                    If ctr = regionCount Then
                        Exit For
                    End If
                Next

                If Not xml = String.Empty Then

                    cmdDB = New Support.Database(StoredProcImport, MyBase.ConnectString, True)
                    cmdDB.Add("@UserName", UserName)
                    ' The batch's elements are wrapped in a single Import root, so the procedure
                    ' receives one document per batch.
                    cmdDB.Add("@XML", "<Import>" & xml & "</Import>")

                    If Not tarrParameters Is Nothing Then
                        ' Extra arguments become @p1, @p2 and so on by position. DBNull entries
                        ' are skipped without renumbering, so arguments ("a", DBNull, "c") send
                        ' only @p1 and @p3, and zero-length values are sent as "*".
                        For i = 0 To tarrParameters.Length - 1
                            objParam = Nothing
                            strparamName = "@p" & CStr(i + 1)
                            objParam = tarrParameters(i)
                            If Not IsDBNull(objParam) Then
                                If Len(objParam) = 0 Then
                                    objParam = "*"
                                End If
                                cmdDB.Add(strparamName, objParam)
                            End If
                        Next
                    End If

                    XMLResult = DirectCast(cmdDB.Execute(Support.Database.ResultType.DataSet), DataSet)

                    If Not XMLResult Is Nothing Then
                        ' The first cell of the first result row decides where the batch is
                        ' logged: 1 or 3 appends it to the error text, 2 appends it to the
                        ' duplicate text, and any other value logs nothing. An empty result table
                        ' throws here and ends the import through the Catch below.
                        Select Case CType(XMLResult.Tables(0).Rows(0).Item(0), Integer)
                            Case 3
                                ctrImported = ctrImported + 1
                                ErrorXML = ErrorXML & xml

                            Case 1
                                ctrImported = ctrImported + 1
                                ErrorXML = ErrorXML & xml

                            Case 2
                                ctrError = ctrError + 1
                                DuplicateXML = DuplicateXML & xml

                        End Select
                    End If
                    XMLResult = Nothing

                End If

            End While

            Import = True

        Catch theException As Exception
            MsgBox(theException.Message())

        Finally
            xmlRegion = Nothing


            ' The logs are written in Finally, so batches recorded before an exception are still
            ' saved. StreamWriter overwrites an existing file, but when a run records nothing the
            ' earlier file is left as it was.
            If Not ErrorXML = String.Empty Then
                Dim objWriter As New System.IO.StreamWriter(ErrorPath)
                objWriter.Write("<Errors>" & ErrorXML & "</Errors>")
                objWriter.Close()
            End If

            If Not DuplicateXML = String.Empty Then
                Dim objDupeWriter As New System.IO.StreamWriter(DuplicatePath)
                objDupeWriter.Write("<Duplicates>" & DuplicateXML & "</Duplicates>")
                objDupeWriter.Close()
            End If
        End Try

    End Function

End Class
End Namespace
