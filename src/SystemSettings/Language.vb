' Serves language records and their string translations: lookup by language code, a right-to-left
' setting query, and import and export of whole XML files. The constructor names three tables: the
' language, its translations and its meta table. GetByID by code and ExportLanguageFile set the
' data set and table names themselves, while Import hands the whole document to the database in
' one call.
#Region " Imports "

Imports VelveTra.Base
Imports VelveTra.Support
Imports System.Xml

#End Region

#Region " Language "
Namespace SystemSettings


''' <summary>
''' Access Language Objects
''' </summary>
Public Class Language
    Inherits BaseBusinessObject

#Region " Constructors "

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)

        MyBase.New(tstrUserName, tstrConnectString)

        TableAlias1 = "Language"
        TableAlias2 = "LanguageStringTranslation"
        TableAlias3 = "Language_Meta"
        TableAliasSearch = "Language"
        StoredProcInsert = "p_obj_Language_insert"
        StoredProcUpdate = "p_obj_Language_update"
        StoredProcDelete = "p_obj_Language_delete"
        StoredProcSearch = "p_obj_Language_search"
        StoredProcGetByID = "p_obj_Language_getbyid"
        StoredProcImport = "p_obj_Language_import"

    End Sub

#End Region

#Region " Accessors "

    Private lobjTranslationTable As DataTable = New DataTable()

#End Region

#Region " Methods "

    ''' <summary>
    ''' Get Right to left language code from database
    ''' </summary>
    ''' <returns>left to right (0)/right to left(1)</returns>
    Public Function GetRTLLanguageSetting(ByVal tcLanguageCode As String) As Integer
        Dim pobjDatabase As Database

        ' Only the language code is passed, not the user name; the scalar comes back as Object and
        ' is converted to Integer on return.
        pobjDatabase = New Database("p_obj_language_get_language_settings", ConnectString, True, False, True)
        pobjDatabase.Add("@LanguageCode", tcLanguageCode)

        Return pobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Function

	''' <summary>
	''' Overloads the inherited integer GetByID with a string key, so a language is fetched by its
	''' code; returns Nothing when no get-by-id procedure is named.
	''' </summary>
	Public Overloads Function GetByID(ByVal tstrLanguageCode As String, Optional ByVal CancelRecentlyUsed As Boolean = False) As DataSet
		Dim pobjDataSet As DataSet
		Dim pobjDatabase As Database

		If StoredProcGetByID = "" Then
			GetByID = Nothing
		Else

			pobjDatabase = New Database(StoredProcGetByID, ConnectString, True, False, True)
			pobjDatabase.Add("@username", UserName)											' base on language CODE (e.g EN-GB)
			pobjDatabase.Add("@code", tstrLanguageCode)
			pobjDatabase.Add("@cancelrecentlyused", CancelRecentlyUsed)
			pobjDataSet = pobjDatabase.Execute(Database.ResultType.DataSet, False, True)

			'The main table will have the same name as the Object
			pobjDataSet.DataSetName = Me.TableAlias1 & "Object"
			' The DataSetName is set to LanguageObject before RenameDataTables runs, which is the
			' same root name that ExportLanguageFile writes.
			RenameDataTables(pobjDataSet)

			GetByID = pobjDataSet
		End If

	End Function

	Public Overrides Function Import(ByVal pXMLFileName As String, Optional pBatchSize As Integer = 1, Optional ByVal tarrParameters() As Object = Nothing) As Boolean
		Dim lobjDatabase As Database
		Dim lobjXmlDocument As New XmlDocument

		' Load errors are not caught here and reach the caller as thrown.
		lobjXmlDocument.Load(pXMLFileName)

		lobjDatabase = New Database("p_obj_language_import", ConnectString, True, False, True)
		lobjDatabase.Add("@UserName", UserName)
		lobjDatabase.Add("@XML", lobjXmlDocument.InnerXml)

		If Not IsNothing(tarrParameters) AndAlso Not IsDBNull(tarrParameters(0)) Then
			lobjDatabase.Add("@IsSystem", tarrParameters(0))
		End If

		lobjDatabase.Execute(Database.ResultType.Scalar, False, True)
		lobjXmlDocument = Nothing
		lobjDatabase = Nothing
		Import = True
	End Function

    ''' <summary>
    ''' The procedure must return at least two tables, renamed to match TableAlias1 and TableAlias2,
    ''' and the file is written under a LanguageObject root.
    ''' </summary>
    Public Sub ExportLanguageFile(ByVal pintLanguageID As Integer, ByVal pstrExportFile As String, ByVal pblnExportTranslatedStringsOnly As Boolean)
        Dim pobjDatabase As Database
        Dim pdsLanguage As DataSet

        pobjDatabase = New Database("p_obj_language_export", ConnectString, True, False, True)
        pobjDatabase.Add("@username", UserName)
        pobjDatabase.Add("@LanguageID", pintLanguageID)
        pobjDatabase.Add("@TranslationsOnly", pblnExportTranslatedStringsOnly)
        pdsLanguage = pobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        pdsLanguage.DataSetName = "LanguageObject"
        pdsLanguage.Tables(0).TableName = "Language"
        pdsLanguage.Tables(1).TableName = "LanguageStringTranslation"
        pdsLanguage.WriteXml(pstrExportFile)

    End Sub

#End Region


End Class

End Namespace

#End Region
