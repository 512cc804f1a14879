' Imports item cross references from an XML file one sectionType element at a time, optionally
' limited to a list of section type names. Import loads the whole file first, then selects each
' sectionType under a region under an ItemCrossReference. It wraps each selected element in
' shallow copies of its ancestors and sends that fragment to the import procedure in a call of its
' own. SectionTypesToBeImported must be set before Import runs; an empty list imports all of them.
Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

Namespace SystemSettings
    ''' <summary>
    ''' Access Item Cross Reference objects
    ''' </summary>
    Public Class ItemCrossReference
        Inherits BaseBusinessObject

#Region " Properties "
        ''' <summary>
        ''' Starts empty, and Import treats an empty list as no filter.
        ''' </summary>
        Private mSectionTypesToBeImported As New List(Of String)

        Public Property SectionTypesToBeImported() As List(Of String)
            Get
                Return mSectionTypesToBeImported
            End Get
            Set(ByVal value As List(Of String))
                mSectionTypesToBeImported = value
            End Set
        End Property

#End Region
#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

            MyBase.New(tstrUserName, tstrConnectString)

            TableAlias1 = "ItemCrossReference"
            TableAlias2 = "ItemCrossReference_Meta"
            TableAliasSearch = "ItemCrossReference"
            StoredProcInsert = "p_obj_itemcrossreference_insert"
            StoredProcUpdate = "p_obj_itemcrossreference_update"
            StoredProcDelete = "p_obj_itemcrossreference_delete"
            StoredProcSearch = "p_obj_itemcrossreference_search"
            StoredProcGetByID = "p_obj_itemcrossreference_getbyid"
            StoredProcExport = "p_obj_itemcrossreference_export"
            StoredProcImport = "p_obj_itemcrossreference_import"

        End Sub

#End Region
#Region " Import "

		''' <summary>
		''' Returns True only when the loop finishes without an exception. A failure inside the loop
		''' is shown in a message box and leaves the result False, and calls already made are not
		''' undone here.
		''' </summary>
		Public Overrides Function Import(ByVal pXMLFileName As String, Optional pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean

			Dim lobjDatabase As Database
			Dim lintCounter As Integer
			Dim lstrParameterName As String
			Dim lstrXMLChunk As String
			Dim lvarParameter As Object
			Dim lobjXmlDocumentCompleteFile As XmlDocument
			Dim lobjXmlReader As XmlTextReader
			Dim lintTotalItemsToImport As Integer = 0
			Dim lintTotalItemsProcessed As Integer = 0
			Dim lobjNodeEntities As XmlNodeList

			' An empty procedure name marks an object without import support; this check runs
			' before the file is opened.
			If StoredProcImport = "" Then
				Throw New Exception("This object does not support Import functionality")
			End If

			Try
				lobjXmlReader = New XmlTextReader(pXMLFileName) ' Use a reader to bypass caching in the web server
				' With no resolver, the reader does not fetch external DTDs or entities that the
				' file refers to.
				lobjXmlReader.XmlResolver = Nothing
				lobjXmlDocumentCompleteFile = New XmlDocument
				lobjXmlDocumentCompleteFile.Load(lobjXmlReader)

			Catch ljerFileLoad As Exception
				' A missing file and malformed XML both surface as this one message, and the
				' original exception is not attached.
				Throw New Exception("Invalid file format")
			Finally
				If lobjXmlReader IsNot Nothing Then lobjXmlReader.Close()
			End Try

			Try
				' Resolve how big the file is
				lobjNodeEntities = lobjXmlDocumentCompleteFile.SelectNodes("//ItemCrossReference/region/sectionType")
				lintTotalItemsToImport = lobjNodeEntities.Count

				' Loop through each entity in the file
				While lintTotalItemsProcessed < lintTotalItemsToImport
					' AndAlso binds tighter than OrElse, so this reads: no filter, or the node's
					' sectionTypeName is in the list; List.Contains compares case-sensitively.
					If mSectionTypesToBeImported.Count = 0 OrElse mSectionTypesToBeImported.Count > 0 AndAlso _
						mSectionTypesToBeImported.Contains(lobjNodeEntities(lintTotalItemsProcessed).Attributes("sectionTypeName").Value) Then
						' The wrapper is cloned shallowly from the root element and from the sectionType's
						' own ItemCrossReference and region, so the file must begin with the root element.
						Dim lobjRoot As XmlNode = lobjXmlDocumentCompleteFile.ChildNodes(0).CloneNode(False)
						lobjRoot.AppendChild(lobjNodeEntities(lintTotalItemsProcessed).ParentNode.ParentNode.CloneNode(False))
						lobjRoot.ChildNodes(0).AppendChild(lobjNodeEntities(lintTotalItemsProcessed).ParentNode.CloneNode(False))
						' AppendChild moves the original sectionType out of its region into the
						' wrapper, so the loaded document changes as the loop runs; the shallow
						' clones keep their attributes but have no children.
						lobjRoot.ChildNodes(0).ChildNodes(0).AppendChild(lobjNodeEntities(lintTotalItemsProcessed))
						lstrXMLChunk = lobjRoot.OuterXml

						If lstrXMLChunk <> String.Empty Then
							' A new Database object is built for each selected section, so every
							' one is a separate stored-procedure call wrapped in an Import
							' element.
							lobjDatabase = New Database(StoredProcImport, ConnectString, True, False, True)
							lobjDatabase.Add("@UserName", UserName)
							lobjDatabase.Add("@XML", "<Import>" & lstrXMLChunk & "</Import>")
							If Not tarrParameters Is Nothing Then
								' Add custom fields
								For lintCounter = 0 To tarrParameters.Length - 1
									lvarParameter = Nothing
									lstrParameterName = "@p" & lintCounter + 1
									lvarParameter = tarrParameters(lintCounter)

									' DBNull entries are skipped but still use up their position,
									' so {a, DBNull, b} sends @p1 and @p3; Nothing and empty
									' strings have length 0 and are sent as an asterisk.
									If Not IsDBNull(lvarParameter) Then
										If Len(lvarParameter) = 0 Then
											lvarParameter = "*"
										End If
										lobjDatabase.Add(lstrParameterName, lvarParameter)
									End If
								Next
							End If

							Dim ldscResult As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)
						End If
					End If

					lintTotalItemsProcessed += 1
				End While
				Import = True
			Catch ex As Exception
				MsgBox(ex.Message)
			Finally
				lobjNodeEntities = Nothing
			End Try
		End Function

#End Region
	End Class
End Namespace
