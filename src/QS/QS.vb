' Business objects for analyses, categories and their rules, each set up in its constructor with
' the table aliases and stored procedure names that the inherited base class uses for insert,
' update, delete, search and fetch. The analysis and category classes add methods that each build
' one Database command, send the caller's user name as @username first, add their own parameters
' and run one procedure. Methods that return a DataSet rename the set and its tables to fixed
' names so callers can address them by name. DataSet arguments travel as the XML text from GetXml.
' No method here keeps state between calls, so they may be called in any order.
Option Explicit On

Imports VelveTra.Base
Imports VelveTra.Support

Namespace QS
''' <summary>
''' Rule object for analysis categories: rule rows plus their item rows, each paired with a meta
''' table.
''' </summary>
Public Class QSAnalysisCategoryRule
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "QSAnalysisCategoryRule"
        TableAlias2 = "QSAnalysisCategoryRule_Meta"
        TableAlias3 = "QSAnalysisCategoryRuleItem"
        TableAlias4 = "QSAnalysisCategoryRuleItem_Meta"
        ' Searches are labelled with the category alias, not a rule alias, matching the search
        ' alias QSAnalysisCategory sets.
        TableAliasSearch = "QSAnalysisCategory"
        StoredProcInsert = "p_obj_qs_analysis_category_rule_insert"
        StoredProcUpdate = "p_obj_qs_analysis_category_rule_update"
        StoredProcDelete = "p_obj_qs_analysis_category_rule_delete"
        StoredProcSearch = "p_obj_qs_analysis_category_rule_search"
        StoredProcGetByID = "p_obj_qs_analysis_category_rule_getbyid"
        ' Export and import procedure names are set to empty strings, so no procedures are named
        ' for rules.
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = "p_obj_qs_analysis_category_rule_deletebyid"

    End Sub

End Class

''' <summary>
''' Category object within an analysis, with its units table, plus procedure calls that link, copy,
''' clean up and clone categories.
''' </summary>
Public Class QSAnalysisCategory
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "QSAnalysisCategory"
        TableAlias2 = "QSAnalysisCategory_Meta"
        TableAlias3 = "QSAnalysisCategoryUnit"
        TableAlias4 = "QSAnalysisCategoryUnit_Meta"
        TableAliasSearch = "QSAnalysisCategory"
        StoredProcInsert = "p_obj_qs_analysis_category_insert"
        StoredProcUpdate = "p_obj_qs_analysis_category_update"
        StoredProcDelete = "p_obj_qs_analysis_category_delete"
        StoredProcSearch = "p_obj_qs_analysis_category_search"
        StoredProcGetByID = "p_obj_qs_analysis_category_getbyid"
        StoredProcDeleteByID = "p_obj_qs_analysis_category_deletebyid"

    End Sub

    ''' <summary>
    ''' Links an existing category to the analysis under the given name and description. The
    ''' procedure's scalar result is implicitly converted to Integer on return.
    ''' </summary>
    Public Function AddExistingCategory(ByVal intQSAnalysisID As Integer,
                                        ByVal intQSCategoryID As Integer, _
                                        ByVal strQSAnalysisCategoryName As String,
                                        ByVal strQSAnalysisCategoryDescription As String) As Integer

        Dim mobjDatabase As Database
        mobjDatabase = New Database("p_obj_qs_analysis_category_add", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", intQSAnalysisID)
        mobjDatabase.Add("@QSCategoryID", intQSCategoryID)
        mobjDatabase.Add("@QSAnalysisCategoryName", strQSAnalysisCategoryName)
        mobjDatabase.Add("@QSAnalysisCategoryDescription", strQSAnalysisCategoryDescription)
        AddExistingCategory = mobjDatabase.Execute(Database.ResultType.Scalar, False, True)
    End Function

    ''' <summary>
    ''' Adds a whole category set to the analysis in one procedure call and returns its scalar
    ''' result as Integer.
    ''' </summary>
    Public Function AddExistingCategorySet(ByVal intQSAnalysisID As Integer,
                                        ByVal intQSCategorySetID As Integer) As Integer

        Dim mobjDatabase As Database
        mobjDatabase = New Database("p_obj_qs_analysis_category_set_add", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", intQSAnalysisID)
        mobjDatabase.Add("@QSCategorySetID", intQSCategorySetID)
        AddExistingCategorySet = mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Function

    Public Function GetRules(ByVal pQSAnalysisCategoryID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_analysis_category_getrules", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@id", pQSAnalysisCategoryID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSAnalysisCategoryRules"
        mobjDataSet.Tables(0).TableName = "QSAnalysisCategoryRules"
        GetRules = mobjDataSet

    End Function

    Public Function CopyCategory(ByVal pQSAnalysisID As Integer, ByVal pQSAnalysisCategoryID As DataSet) As Integer
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_category_copy", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDatabase.Add("@QSAnalysisCategories", pQSAnalysisCategoryID.GetXml())
        CopyCategory = mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Function

    ''' <summary>
    ''' Removes item listings by listing ID and returns the procedure's scalar result as Integer.
    ''' </summary>
    Public Function DeleteItemListing(ByVal pQSAnalysisListingID As Integer) As Integer
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_category_delete_itemlistings", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisListingID", pQSAnalysisListingID)
        DeleteItemListing = mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Function

    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer


        Dim mdb As Database 'Database Object
        mdb = New Database("p_obj_qs_analysis_category_save_as_new", Me.ConnectString, True, False, True)
        mdb.Add("@username", Me.UserName)
        mdb.Add("@XML", pobjDataSet.GetXml())
        SaveAsNew = mdb.Execute(Database.ResultType.Scalar, False, True)

    End Function


End Class

''' <summary>
''' Analysis object, whose extra methods fetch category views, import and move listings, and trigger
''' calculation.
''' </summary>
Public Class QSAnalysis
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "QSAnalysis"
        TableAlias2 = "QSAnalysis_Meta"
        TableAlias3 = ""
        TableAlias4 = ""
        TableAliasSearch = "QSAnalysis"
        StoredProcInsert = "p_obj_qs_analysis_insert"
        StoredProcUpdate = "p_obj_qs_analysis_update"
        StoredProcDelete = "p_obj_qs_analysis_delete"
        StoredProcSearch = "p_obj_qs_analysis_search"
        StoredProcGetByID = "p_obj_qs_analysis_getbyid"
        StoredProcDeleteByID = "p_obj_qs_analysis_deletebyid"

    End Sub

    ''' <summary>
    ''' Two result tables are required. The first is renamed for categories and the second for tree
    ''' data, and a missing second table makes Tables(1) throw.
    ''' </summary>
    Public Function GetCategories(ByVal pQSAnalysisID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_analysis_get_categories", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSAnalysisCategories"
        mobjDataSet.Tables(0).TableName = "QSAnalysisCategories"
        mobjDataSet.Tables(1).TableName = "QSAnalysisTreeData"
        GetCategories = mobjDataSet

    End Function

    ''' <summary>
    ''' Listings are filtered by both analysis and category, and only the first returned table is
    ''' renamed.
    ''' </summary>
    Public Function GetCategoriesListings(ByVal pQSAnalysisID As Integer, ByVal pQSAnalysisCategoryID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_analysis_get_categories_listings", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDatabase.Add("@QSAnalysisCategoryID", pQSAnalysisCategoryID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSAnalysisCategoriesListings"
        mobjDataSet.Tables(0).TableName = "QSAnalysisCategoriesListings"
        GetCategoriesListings = mobjDataSet

    End Function

    ''' <summary>
    ''' Fetches the analysis's listings that have no category, taking only the analysis ID.
    ''' </summary>
    Public Function GetCategoriesUnassignedListings(ByVal pQSAnalysisID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_analysis_get_categories_unassigned_listings", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSAnalysisCategoriesUnassignedListings"
        mobjDataSet.Tables(0).TableName = "QSAnalysisCategoriesUnassignedListings"
        GetCategoriesUnassignedListings = mobjDataSet

    End Function

    ''' <summary>
    ''' Calls the procedure p_obj_qs_analysis_get_revised_listings, whose name does not match this
    ''' method's name. It requires at least one returned table.
    ''' </summary>
    Public Function GetCategoriesRevisedListingItems(ByVal pQSAnalysisID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_analysis_get_revised_listings", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSAnalysisCategoriesRevisedListingItems"
        mobjDataSet.Tables(0).TableName = "QSAnalysisCategoriesRevisedListingItems"
        GetCategoriesRevisedListingItems = mobjDataSet

    End Function

    ''' <summary>
    ''' Runs the procedure as Scalar but discards the result, so the caller gets no sign of whether
    ''' a row was affected.
    ''' </summary>
    Public Sub DeleteCategory(ByVal pQSAnalysisCategoryID As Integer)
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_category_delete", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisCategoryID", pQSAnalysisCategoryID)
        mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' The item is identified by analysis and mark item together, not by a single listing ID.
    ''' </summary>
    Public Sub DeleteRevisedListingItem(ByVal pQSAnalysisID As Integer,
                                        ByVal pMarkItemID As Integer)
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_revised_listing_delete", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisID", pQSAnalysisID)
        mobjDatabase.Add("@MarkItemID", pMarkItemID)
        mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' The get_itemlistings procedure is run only for its effect, and nothing is returned. The two
    ''' Boolean flags are passed as they are, to control removal of manually listed items and
    ''' inclusion of fittings.
    ''' </summary>
    Public Sub ImportItemListings(ByVal pQSAnalysisCategoryID As Integer,
                                  ByVal pstrPhaseName As String,
                                  ByVal pstrLotName As String,
                                  ByVal pblnRemoveManualListedItems As Boolean,
                                  ByVal includeFittings As Boolean)
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_get_itemlistings", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisCategoryID", pQSAnalysisCategoryID)
        mobjDatabase.Add("@PhaseName", pstrPhaseName)
        mobjDatabase.Add("@LotName", pstrLotName)
        mobjDatabase.Add("@RemoveManualListedItems", pblnRemoveManualListedItems)
        mobjDatabase.Add("@IncludeFittings", includeFittings)
        mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    ''' <summary>
    ''' Runs the calculation on the server for one category and returns nothing to the caller.
    ''' </summary>
    Public Sub Calculate(ByVal pQSAnalysisCategoryID As Integer)
        Dim mobjDatabase As Database

        mobjDatabase = New Database("p_obj_qs_analysis_calculate", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSAnalysisCategoryID", pQSAnalysisCategoryID)
        mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

    Public Sub MoveItems(ByVal pQSToAnalysisCategoryID As Integer,
                         ByVal pQSFromAnalysisCategoryID As Integer,
                         ByVal pListingID As DataSet)
        Dim mobjDatabase As Database
        mobjDatabase = New Database("p_obj_qs_analysis_move_items", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@QSToAnalysisCategoryID", pQSToAnalysisCategoryID)
        mobjDatabase.Add("@QSFromAnalysisCategoryID", pQSFromAnalysisCategoryID)
        mobjDatabase.Add("@Listings", pListingID.GetXml())
        mobjDatabase.Execute(Database.ResultType.Scalar, False, True)

    End Sub

End Class

''' <summary>
''' Rule object for categories, laid out the same way as QSAnalysisCategoryRule but on the
''' QSCategory tables.
''' </summary>
Public Class QSCategoryRule
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "QSCategoryRule"
        TableAlias2 = "QSCategoryRule_Meta"
        TableAlias3 = "QSCategoryRuleItem"
        TableAlias4 = "QSCategoryRuleItem_Meta"
        TableAliasSearch = "QSCategory"
        StoredProcInsert = "p_obj_qs_category_rule_insert"
        StoredProcUpdate = "p_obj_qs_category_rule_update"
        StoredProcDelete = "p_obj_qs_category_rule_delete"
        StoredProcSearch = "p_obj_qs_category_rule_search"
        StoredProcGetByID = "p_obj_qs_category_rule_getbyid"
        StoredProcExport = ""
        StoredProcImport = ""
        StoredProcDeleteByID = "p_obj_qs_category_rule_deletebyid"

    End Sub

End Class

''' <summary>
''' Category object with its units table. Unlike the rule classes, it names export and import
''' procedures.
''' </summary>
Public Class QSCategory
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString, "", "")
        TableAlias1 = "QSCategory"
        TableAlias2 = "QSCategory_Meta"
        TableAlias3 = "QSCategoryUnit"
        TableAlias4 = "QSCategoryUnit_Meta"
        TableAliasSearch = "QSCategory"
        StoredProcInsert = "p_obj_qs_category_insert"
        StoredProcUpdate = "p_obj_qs_category_update"
        StoredProcDelete = "p_obj_qs_category_delete"
        StoredProcSearch = "p_obj_qs_category_search"
        StoredProcGetByID = "p_obj_qs_category_getbyid"
        StoredProcExport = "p_obj_qs_category_export"
        StoredProcImport = "p_obj_qs_category_import"
        StoredProcDeleteByID = "p_obj_qs_category_deletebyid"

    End Sub

    ''' <summary>
    ''' Same pattern as QSAnalysisCategory.GetRules, but against the category-level rules procedure.
    ''' </summary>
    Public Function Getrules(ByVal pQSCategoryID As Integer) As DataSet
        Dim mobjDatabase As Database
        Dim mobjDataSet As DataSet

        mobjDatabase = New Database("p_obj_qs_category_getrules", Me.ConnectString, True, False, True)
        mobjDatabase.Add("@username", Me.UserName)
        mobjDatabase.Add("@id", pQSCategoryID)
        mobjDataSet = mobjDatabase.Execute(Database.ResultType.DataSet, False, True)
        mobjDataSet.DataSetName = "QSCategoryRules"
        mobjDataSet.Tables(0).TableName = "QSCategoryRules"
        Getrules = mobjDataSet

    End Function

    ''' <summary>
    ''' Clones a category from the XML of the given DataSet and returns the procedure's scalar
    ''' result as Integer.
    ''' </summary>
    Public Function SaveAsNew(ByVal pobjDataSet As DataSet) As Integer


        Dim mdb As Database 'Database Object
        mdb = New Database("p_obj_qs_category_save_as_new", Me.ConnectString, True, False, True)
        mdb.Add("@username", Me.UserName)
        mdb.Add("@XML", pobjDataSet.GetXml())
        SaveAsNew = mdb.Execute(Database.ResultType.Scalar, False, True)

    End Function

End Class
End Namespace
