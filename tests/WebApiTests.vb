Imports VelveTra.Suppliers
Imports VelveTra.SystemSettings

''' <summary>SET-2, DOC-15/DOC-18 in web mode and BASE-22: the classes against the web API stand-in (stubs/WebClient).</summary>
Public Class WebApiTests
    ''' <summary>A web API URL of its own, since the stand-in keeps records for the life of the process.</summary>
    Private Shared Function WebUrl() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call yields a distinct base
        ' address and records kept by an earlier test in the same process cannot show up in this
        ' one.
        Return "http://webapi.test/" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' Builds a one-table DataSet from a comma-separated column list and one object array per row,
    ''' which is the shape Insert and Update are given here.
    ''' </summary>
    Private Shared Function OneTable(name As String, columns As String, ParamArray rows()() As Object) As DataSet
        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable(name, columns, rows))
        Return data
    End Function

    <Fact>
    Public Sub WebCostCentres_InsertSearchGetUpdateDelete()
        StandIn.Reset()
        Dim centres As New CostCentre("tester", StandIn.Url, WebUrl(), "token")
        ' Inserts return IDs in order, 1 then 2, whatever value the key column held, so the 0 in
        ' each row is only a placeholder.
        Assert.Equal(1, centres.Insert(OneTable("CostCentre", "CostCentreID,Name", {0, "Fabrication"})))
        Assert.Equal(2, centres.Insert(OneTable("CostCentre", "CostCentreID,Name", {0, "Painting"})))

        ' The third search element is a name pattern: "pai*" picks out only "Painting" despite the
        ' case difference, while an empty pattern returns both rows.
        Dim found = centres.Search({10, DBNull.Value, "pai*"})
        Assert.Equal(2, found.Tables("CostCentre").Rows.Cast(Of DataRow).Single()("CostCentreID"))
        Assert.Equal(2, centres.Search({10, DBNull.Value, ""}).Tables(0).Rows.Count)

        Dim painting = centres.GetByID(2)
        painting.Tables("CostCentre").Rows(0)("Name") = "Paint shop"
        centres.Update(painting)
        Assert.Equal("Paint shop", centres.GetByID(2).Tables("CostCentre").Rows(0)("Name"))
        ' A DataSet without a CostCentre table is rejected with an exception rather than ignored.
        Assert.ThrowsAny(Of Exception)(Sub() centres.Update(OneTable("Other", "CostCentreID", {2})))

        centres.Delete(painting)
        Assert.Equal({"Fabrication"}, centres.Search({10, DBNull.Value, ""}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        ' After Delete, GetByID for the removed ID throws KeyNotFoundException instead of
        ' returning an empty DataSet.
        Assert.Throws(Of KeyNotFoundException)(Sub() centres.GetByID(2))
        ' StandIn.Procedures stays empty through the whole test, so the web-mode class calls no
        ' stored procedures.
        Assert.Empty(StandIn.Procedures())
    End Sub

    <Fact>
    Public Sub WebPurchaseOrdersAndLines_InsertGetUpdateDelete()
        StandIn.Reset()
        Dim url = WebUrl()
        Dim orders As New PurchaseOrder("tester", StandIn.Url, url, "token")
        Dim order = OneTable("PurchaseOrder", "PurchaseOrderID,Name", {0, "PO-100"})
        ' The line rows carry negative IDs -1 and -2 and read back as 1 and 2. The addition, with
        ' RelationKey 1, is later found as the only child of the first line through
        ' saved.Relations(0).
        order.Tables.Add(StandIn.MakeTable("PurchaseOrderItem", "PurchaseOrderItemID,LineNumber,Quantity", {-1, 1, 5.0}, {-2, 2, 3.0}))
        order.Tables.Add(StandIn.MakeTable("Addition", "AdditionID,RelationKey,Amount", {0, 1, 12.5}))
        Dim id = orders.Insert(order)
        Assert.Equal(1, id)
        Assert.Equal(2, orders.Insert(OneTable("PurchaseOrder", "PurchaseOrderID,Name", {0, "PO-200"})))

        Dim saved = orders.GetByID(id)
        Assert.Equal({1, 2}, saved.Tables("PurchaseOrderItem").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PurchaseOrderItemID"))))
        Assert.Equal(12.5, saved.Tables("PurchaseOrderItem").Rows(0).GetChildRows(saved.Relations(0)).Single()("Amount"))
        Assert.Equal("PO-200", orders.Search({10, DBNull.Value, "po-2*"}).Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        saved.Tables("PurchaseOrder").Rows(0)("Name") = "PO-101"
        orders.Update(saved)

        ' The line class works against its parent order through PurchaseOrderDataSet. A new line
        ' is given that order's ID, as checked through PurchaseOrderID, and takes ID 3 after the
        ' two saved lines.
        Dim lines As New PurchaseOrderItem("tester", StandIn.Url, url, "token") With {.PurchaseOrderDataSet = orders.GetByID(id)}
        Assert.Equal("PO-101", lines.PurchaseOrderDataSet.Tables("PurchaseOrder").Rows(0)("Name"))
        Dim lineId = lines.Insert(OneTable("PurchaseOrderItem", "PurchaseOrderItemID,LineNumber,Quantity", {-3, 3, 7.0}))
        Assert.Equal(3, lineId)
        Dim line = lines.GetByID(lineId)
        Assert.Equal("PurchaseOrderItemObject", line.DataSetName)
        Assert.Equal(id, line.Tables("PurchaseOrderItem").Rows(0)("PurchaseOrderID"))
        line.Tables("PurchaseOrderItem").Rows(0)("Quantity") = 8.0
        lines.Update(line)
        Assert.Equal(8.0, lines.GetByID(lineId).Tables(0).Rows(0)("Quantity"))
        lines.Delete(lines.GetByID(1))
        Assert.Equal({2, 3}, orders.GetByID(id).Tables("PurchaseOrderItem").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PurchaseOrderItemID"))))
        Assert.Empty(orders.GetByID(id).Tables("Addition").Rows)

        ' saved was fetched before the later line changes, yet deleting with it still removes the
        ' order.
        orders.Delete(saved)
        Assert.Throws(Of KeyNotFoundException)(Sub() orders.GetByID(id))
        Assert.Empty(StandIn.Procedures())
    End Sub

    <Fact>
    Public Sub WebApiLogin_ReadsOption363ThenSignsIn()
        StandIn.Reset()
        ' Login reads the base address from the row with SystemOptionID 363 and puts it in front
        ' of the url passed in, so "api" comes back as that value followed by "/api".
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getoptionbyid", "SystemOptionID,Value", {363, "http://webapi.test"}))
        Dim service As New WebService("tester", StandIn.Url)
        Dim url = "api", token = "old"
        ' On success the old token is replaced by a 32-character one.
        service.Login("secret", url, token)
        Assert.Equal("http://webapi.test/api", url)
        Assert.Equal(32, token.Length)
        ' The option ID reaches the procedure as the string "363", together with the user name.
        Assert.Equal("363", StandIn.Sent("p_obj_systemoption_getoptionbyid")("@id"))
        Assert.Equal("tester", StandIn.Sent("p_obj_systemoption_getoptionbyid")("@UserName"))

        url = "api"
        ' An empty password makes Login throw with a message starting "Could not connect", and on
        ' that failure both url and token are cleared to empty strings.
        Dim refused = Assert.Throws(Of Exception)(Sub() service.Login("", url, token))
        Assert.StartsWith("Could not connect", refused.Message)
        Assert.Equal("", url)
        Assert.Equal("", token)
    End Sub

    <Fact>
    Public Sub WebApiLogin_NoConfiguredUrlMeansNoSignIn()
        StandIn.Reset()
        ' When option 363 holds an empty value, Login returns without throwing even with an empty
        ' password, and it still clears url and token.
        StandIn.Load(StandIn.MakeTable("p_obj_systemoption_getoptionbyid", "SystemOptionID,Value", {363, ""}))
        Dim url = "api", token = "old"
        Call New WebService("tester", StandIn.Url).Login("", url, token)
        Assert.Equal("", url)
        Assert.Equal("", token)
    End Sub
End Class
