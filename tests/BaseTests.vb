Imports VelveTra.SystemSettings

''' <summary>BASE jobs: what every business object inherits from BaseBusinessObject.</summary>
Public Class BaseTests
    <Fact>
    Public Sub MaintainRecords_InsertSearchGetUpdateDelete()
        StandIn.Reset()
        Dim codes As New CostCode("tester", StandIn.Url)
        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID,Name,Notes", {0, "Steel", "first"}))
        data.Tables.Add(StandIn.MakeTable("CostCode_Meta", "Field", {"x"}))
        Dim first = codes.Insert(data)
        Assert.Equal(1, first)
        Assert.Equal("|~first|~", data.Tables(0).Rows(0)("Notes"))
        Assert.False(data.Tables.Contains("CostCode_Meta"))
        Dim second As New DataSet()
        second.Tables.Add(StandIn.MakeTable("CostCode", "CostCodeID,Name", {0, "Paint"}))
        Assert.Equal(2, codes.Insert(second))

        Dim found = codes.Search({10, DBNull.Value, "Pai*"})
        Assert.Equal("CostCode", found.Tables(0).TableName)
        Assert.Equal("Paint", found.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal("Pai*", StandIn.Sent("p_obj_CostCode_search")("@name"))

        Dim byId = codes.GetByID(2)
        Assert.Equal("CostCodeObject", byId.DataSetName)
        byId.Tables("CostCode").Rows(0)("Name") = "Paint shop"
        codes.Update(byId)
        Assert.Equal("Paint shop", codes.GetByID(2).Tables(0).Rows(0)("Name"))

        codes.Delete(1)
        Assert.Equal(1, codes.Search({10, DBNull.Value, ""}).Tables(0).Rows.Count)
        Assert.Equal("1", StandIn.Sent("p_obj_costcode_deletebyid")("@id"))
    End Sub
End Class
