Imports VelveTra.Support
Imports VelveTra.Base
Imports VelveTra.Items
Imports BrivoRix.ClientServices

Namespace Item
    ''' <summary>
    ''' Business object for item location rules. A rule and its items come back as separate table
    ''' pairs under the aliases below.
    ''' </summary>
    Public Class ItemLocationRule
        Inherits BaseBusinessObject

        ''' <summary>
        ''' Sets up the object by naming the four rule and item table aliases, the search alias and
        ''' one stored procedure for each standard operation. No database call happens here.
        ''' </summary>
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            TableAlias1 = "ItemLocationRule"
            TableAlias2 = "ItemLocationRule_Meta"
            TableAlias3 = "ItemLocationRuleItem"
            TableAlias4 = "ItemLocationRuleItem_Meta"

            TableAliasSearch = "ItemLocation"

            StoredProcInsert = "p_obj_itemlocationrule_insert"
            StoredProcUpdate = "p_obj_itemlocationrule_update"
            StoredProcDelete = "p_obj_itemlocationrule_delete"
            StoredProcSearch = "p_obj_itemlocationrule_search"
            StoredProcGetByID = "p_obj_itemlocationrule_getbyid"
            StoredProcExport = "p_obj_itemlocationrule_export"
            StoredProcImport = "p_obj_itemlocationrule_import"
            StoredProcDeleteByID = "p_obj_itemlocationrule_deletebyid"
        End Sub

        Public Function SearchSectionsandItems(ByVal rows As Integer, ByVal pSearchType As Integer, ByVal pintItemId As Integer, ByVal pintsectiontypeid As Integer, ByVal pstrsectionsize As String) As System.Data.DataSet
            ' Builds a fresh command object on every call, so no parameters carry over between
            ' searches.
            Dim db As New Database("p_obj_itemlocationrule_SectionsorItems_search", ConnectString)
            With db
                .Add("@username", UserName)
                .Add("@rows", rows)
                .Add("@id", pintItemId)
                .Add("@p1", pSearchType)
                .Add("@p2", pintsectiontypeid)
                .Add("@p3", pstrsectionsize)
            End With
            ' DirectCast throws InvalidCastException if Execute returns anything other than a
            ' DataSet.
            Dim objDataSet As System.Data.DataSet = DirectCast(db.Execute(Database.ResultType.DataSet, False, True), System.Data.DataSet)
            ' Sets the root element name used if the result is serialised with GetXml.
            objDataSet.DataSetName = "ItemLocationInventory"
            Return objDataSet
        End Function


    End Class
End Namespace
