' Maps item locations onto the base business object, including address and contact tables, and
' adds location-specific calls that run named stored procedures through Support.Database. Most
' calls pass the current user name and return the DataSet as the procedure produced it, only
' renaming tables so callers can address them by name. Rule data comes in two shapes: GetRules
' gives one table, and GetRulesVM gives a rule table plus a parameter table. UpdateSortOrder and
' the SaveAsNew pair send a whole DataSet back as XML.
Namespace Item
Public Class ItemLocation
    Inherits Base.BaseBusinessObject

    Sub New(tstrUserName As String, tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
        TableAlias1 = "ItemLocation"
        TableAlias2 = "ItemLocation_Meta"
        TableAlias3 = "Address"
        TableAlias4 = "Address_Meta"
        TableAlias5 = "Contact"
        TableAlias6 = "Contact_Meta"
        TableAliasSearch = "ItemLocation"
        StoredProcInsert = "p_obj_ItemLocation_insert"
        StoredProcUpdate = "p_obj_ItemLocation_update"
        StoredProcDelete = "p_obj_ItemLocation_delete"
        StoredProcSearch = "p_obj_ItemLocation_search"
        StoredProcGetByID = "p_obj_ItemLocation_getbyid"
        StoredProcDeleteByID = "p_obj_itemlocation_deletebyid"
    End Sub

    Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional strRunAsUser As String = "") As DataSet
        Dim tobjDataSet As System.Data.DataSet

        tobjDataSet = MyBase.GetByID(tintEntityID, tblnCancelRecentlyUsed, strRunAsUser)

        ' Links each Address row to its Contact rows through AddressID. This overload of
        ' Relations.Add also creates constraints, so AddressID must be unique in Address and every
        ' non-null Contact.AddressID must match an Address row, or the call throws; a missing
        ' Address or Contact table also makes it fail.
        tobjDataSet.Relations.Add("Contact", tobjDataSet.Tables("Address").Columns("AddressID"), tobjDataSet.Tables("Contact").Columns("AddressID"))

        GetByID = tobjDataSet

    End Function

    ''' <summary>
    ''' Lightweight fetch through a separate procedure that takes only the ID, not the user name;
    ''' the first result table is renamed ItemLocation.
    ''' </summary>
    Public Function GetByIDLight(pintItemID As Integer) As DataSet
        Dim tobjDatabase As New Support.Database("p_sup_itemlocation_getbyid", MyBase.ConnectString, True)
        Dim ltrn As Data.DataSet

        tobjDatabase.Add("@id", pintItemID)

        ltrn = tobjDatabase.Execute(Support.Database.ResultType.DataSet)

        ltrn.Tables(0).TableName = "ItemLocation"

        GetByIDLight = ltrn

    End Function

    Public Function GetRules(itemLocationID As Integer) As DataSet
        Dim tobjDatabase As New Support.Database("p_obj_itemlocation_getrules", MyBase.ConnectString, True)
        Dim ltrn As Data.DataSet

        tobjDatabase.Add("@username", MyBase.UserName)
        tobjDatabase.Add("@id", itemLocationID)
        ltrn = tobjDatabase.Execute(Support.Database.ResultType.DataSet)
        ' GetXml uses DataSetName as its root element, so this set serializes as an
        ' ItemLocationRule document if it is later passed to UpdateSortOrder.
        ltrn.DataSetName = "ItemLocationRule"
        ltrn.Tables(0).TableName = "ItemLocationRule"

        Return ltrn
    End Function

    Public Function GetRulesVM(itemLocationID As Integer) As DataSet
        Dim tobjDatabase As New Support.Database("p_objVM_itemlocation_getrules", MyBase.ConnectString, True)
        Dim ltrn As Data.DataSet

        tobjDatabase.Add("@username", MyBase.UserName)
        tobjDatabase.Add("@id", itemLocationID)
        ltrn = tobjDatabase.Execute(Support.Database.ResultType.DataSet)
        ltrn.DataSetName = "ItemLocationRule"
        ltrn.Tables(0).TableName = "ItemLocationRule"
        ' The VM procedure returns a second result set; the code expects at least two tables and
        ' names the second one for rule parameters.
        ltrn.Tables(1).TableName = "ItemLocationRuleParameter"

        Return ltrn
    End Function

    Public Sub UpdateSortOrder(ByVal RuleData As DataSet)
        Dim tobjDatabase As New Support.Database("p_objVM_itemlocationrule_updatesortorder", MyBase.ConnectString, True)

        tobjDatabase.Add("@username", MyBase.UserName)
        tobjDatabase.Add("@xml", RuleData.GetXml)
        tobjDatabase.Execute(Support.Database.ResultType.Scalar)
    End Sub

    Public Function GetLocationList(Optional pintLocationTypeID As Integer = 0) As DataSet
        Dim db As New Support.Database("p_obj_itemlocation_list", MyBase.ConnectString, True)
        Dim ltrn As DataSet
        db.Add("@username", MyBase.UserName)
        db.Add("@LocationTypeID", pintLocationTypeID)
        ltrn = db.Execute(Support.Database.ResultType.DataSet)
        If ltrn.Tables.Count > 0 Then
            Dim keys(0) As DataColumn
            keys(0) = ltrn.Tables(0).Columns("ItemLocationID")
            ' A primary key lets callers use Rows.Find by ItemLocationID; assigning it throws if
            ' that column holds duplicates or nulls.
            ltrn.Tables(0).PrimaryKey = keys
            Return ltrn
        Else
            ' When no result table comes back, the caller still gets a non-null DataSet with no
            ' tables.
            ltrn = New DataSet
            Return ltrn
        End If

    End Function

    Public Function SaveAsNew(ByVal pobjDataSet As Data.DataSet) As Integer
        Dim db As New Support.Database("p_obj_itemlocation_save_as_new", MyBase.ConnectString, True)

        db.Add("@username", MyBase.UserName)
        db.Add("@XML", pobjDataSet.GetXml)

        ' The scalar the procedure returns is converted to the Integer result; SaveAsNewVM does
        ' the same through the VM procedure.
        SaveAsNew = db.Execute(Support.Database.ResultType.Scalar)

    End Function

    Public Function SaveAsNewVM(ByVal pobjDataSet As Data.DataSet) As Integer
        Dim db As New Support.Database("p_objVM_itemlocation_save_as_new", MyBase.ConnectString, True)

        db.Add("@username", MyBase.UserName)
        db.Add("@XML", pobjDataSet.GetXml)

        SaveAsNewVM = db.Execute(Support.Database.ResultType.Scalar)

    End Function

End Class
End Namespace
