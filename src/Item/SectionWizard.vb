' A section library is exported to and imported from XML, and a region's section data is loaded
' and saved in bulk. Export first lists every section type, runs the export procedure once per
' type and merges each returned fragment into one document, grouping section types under their
' region by its RID attribute. Import reads a file into an XmlDocument and sends its whole XML to
' the import procedure. GetAllSectionData and UpdateAllSectionData pass either a region ID, or an
' updated-data string plus two flags, to the wizard procedures.
Imports System.Data.SqlClient
Imports System.Xml
Imports VelveTra.Support

Namespace Item

    Public Class SectionWizard
        Inherits VelveTra.Base.BaseBusinessObject


        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "Region"
            Me.TableAlias2 = "SectionType"
            Me.TableAlias3 = "Grade"

            Me.TableAliasSearch = ""

            ' Only the export and import procedure names are set; the CRUD and search names stay
            ' empty.
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = ""
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = ""
            Me.StoredProcExport = "p_obj_sectionlibrary_export"
            Me.StoredProcImport = "p_obj_sectionlibrary_import"

        End Sub

        Public Overrides Function Export(Optional pstrID As String = "") As String

            Dim objDS As New DataSet
            Dim strXML As String = ""
            Dim objXMLDoc As New XmlDocument
            Dim objXMLExportDoc As New XmlDocument
            Dim objDatabase As Database
            Dim objXMLNode As XmlNode, objXMLImportNode As XmlNode
            Dim strRegionID As String = String.Empty

            ' The list of types comes from a fixed procedure, not from StoredProcSearch, which is
            ' empty here.
            objDatabase = New VelveTra.Support.Database("p_obj_sectiontype_search", ConnectString, True, False)
            objDatabase.Add("@username", UserName)
            objDS = objDatabase.Execute(VelveTra.Support.Database.ResultType.DataSet)
            For Each objDR As DataRow In objDS.Tables(0).Rows
                objDatabase = New VelveTra.Support.Database(StoredProcExport, ConnectString, True, False)
                objDatabase.Add("@username", UserName)
                objDatabase.Add("@SectionTypeID", objDR("SectionTypeID"))
                strXML = objDatabase.Execute(VelveTra.Support.Database.ResultType.Xml)

                objXMLExportDoc = New XmlDocument
                objXMLExportDoc.LoadXml(strXML)
                ' The region ID is read from the parent of the first SectionType in this fragment;
                ' a fragment without that path makes SelectSingleNode return Nothing, and this
                ' line throws.
                strRegionID = objXMLExportDoc.SelectSingleNode("/root/SectionLibrary/Region/SectionType").ParentNode.Attributes("RID").Value

                ' The first fragment becomes the base document as loaded, and later ones add only
                ' their first SectionType node; e.g. types A and B in region 1 and C in region 2
                ' give one region-1 element holding A then B, and a region-2 element holding C.
                If objXMLDoc.ChildNodes.Count = 0 Then
                    objXMLDoc.LoadXml(strXML)
                Else
                    objXMLImportNode = objXMLDoc.ImportNode(objXMLExportDoc.SelectSingleNode("/root/SectionLibrary/Region/SectionType"), True)
                    ' The region is added to the merged document if no earlier export brought it.
                    objXMLNode = objXMLDoc.SelectSingleNode("/root/SectionLibrary/Region[@RID=""" & strRegionID & """]")
                    ' The new node goes after this region's last SectionType child.
                    If objXMLNode Is Nothing Then
                        ' ImportNode with deep False copies the Region element and its attributes
                        ' but none of its children, so the new region carries its RID for later
                        ' lookups and receives just this SectionType.
                        objXMLNode = objXMLDoc.SelectSingleNode("/root/SectionLibrary").AppendChild(objXMLDoc.ImportNode(objXMLExportDoc.SelectSingleNode("/root/SectionLibrary/Region/SectionType").ParentNode, False))
                        objXMLNode.AppendChild(objXMLImportNode)
                    Else
                        ' When the region has no SectionType child, the reference node is Nothing,
                        ' and InsertAfter puts the new node first among the region's children.
                        objXMLNode.InsertAfter(objXMLImportNode, objXMLNode.SelectSingleNode("SectionType[last()]"))
                    End If
                End If
            Next

            Dim pobjStreamStream As IO.MemoryStream = New IO.MemoryStream()
            ' The writer encodes UTF-16 into memory, and the Flush below pushes buffered output
            ' into the stream before it is read.
            Dim pobjXMLTextWriter As XmlTextWriter = New XmlTextWriter(pobjStreamStream, System.Text.Encoding.Unicode)
            pobjXMLTextWriter.Formatting = Formatting.Indented
            objXMLDoc.WriteContentTo(pobjXMLTextWriter)
            pobjXMLTextWriter.Flush()
            ' Rewinding is needed because writing leaves the position at the end; without it
            ' ReadToEnd returns an empty string.
            pobjStreamStream.Seek(0, IO.SeekOrigin.Begin)
            Dim pobjStreamReader As IO.StreamReader = New IO.StreamReader(pobjStreamStream)
            strXML = pobjStreamReader.ReadToEnd()

            Return strXML

        End Function

        Public Overrides Function Import(ByVal pXMLFileName As String, Optional ByVal pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean

            Dim objXMLTextReader As New XmlTextReader(pXMLFileName)
            ' Clearing the resolver stops the reader from fetching external DTDs or entities named
            ' in the file.
            objXMLTextReader.XmlResolver = Nothing
            Dim objXMLDoc As XmlDocument
            objXMLDoc = New XmlDocument
            Try
                objXMLDoc.Load(objXMLTextReader)
            Finally
                ' Closing in Finally releases the file even when Load fails on malformed XML.
                objXMLTextReader.Close()
            End Try

            Dim pobjDTree As New Database(StoredProcImport, ConnectString, True, False)
            Dim objDataSet As DataSet

            pobjDTree.Add("@UserName", UserName)
            pobjDTree.Add("@XML", objXMLDoc.InnerXml())

            objDataSet = pobjDTree.Execute(Database.ResultType.DataSet)

            ' The first cell of the first result row is converted to Boolean under Option Strict
            ' Off; an empty result table makes this throw.
            Return objDataSet.Tables(0).Rows(0)(0)

        End Function

        Public Function GetAllSectionData(ByVal regionID As Integer) As DataSet

            Dim pobjDTree As New Database("p_obj_sectionwizard_get_all_data", ConnectString, True, False)
            Dim objDS As DataSet

            pobjDTree.Add("@UserName", UserName)
            pobjDTree.Add("@RegionID", regionID)

            objDS = pobjDTree.Execute(Database.ResultType.DataSet)

            ' Tables are named only when more than three come back; otherwise they keep Execute's
            ' names, so callers must not assume that SectionType and the others exist.
            If objDS.Tables.Count > 3 Then
                objDS.Tables(0).TableName = "SectionType"
                objDS.Tables(1).TableName = "SectionTypeGrade"
                objDS.Tables(2).TableName = "Section"
                objDS.Tables(3).TableName = "SectionGrade"
            End If

            Return objDS

        End Function

        Public Function UpdateAllSectionData(updatedData As String, ByVal applyMaskToNewData As Boolean, ByVal removeEmptyParents As Boolean) As DataSet

            Dim pobjDTree As New Database("p_obj_sectionwizard_process", ConnectString, True, False)
            Dim objDS As DataSet

            pobjDTree.Add("@UserName", UserName)
            pobjDTree.Add("@UpdatedData", updatedData)
            ' The string and both Boolean flags go straight to the procedure, and its result set
            ' is returned without renaming.
            pobjDTree.Add("@ApplyMaskToNewData", applyMaskToNewData)
            pobjDTree.Add("@RemoveEmptyParents", removeEmptyParents)

            objDS = pobjDTree.Execute(Database.ResultType.DataSet)

            Return objDS

        End Function

    End Class
End Namespace
