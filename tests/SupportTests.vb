Imports VelveTra.Support

Public Class SupportTests
    <Fact>
    Public Sub Compression_RoundTripsTextAndDataSets()
        Dim text = String.Concat(Enumerable.Repeat("<Command><Procedure Name=""p_obj_item_search""/></Command>", 500))
        Dim packed = Compression.Compress(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, Compression.DeCompressToString(packed))
        Assert.Equal(System.Text.Encoding.UTF8.GetBytes(text), Compression.DeCompressToByteArray(packed))

        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable("Item", "ItemID,Name", {1, "UB 203"}, {2, "PFC 100"}))
        Dim back = Compression.DeCompressToDataSet(Compression.Compress(data))
        Assert.Equal("PFC 100", back.Tables("Item").Rows(1)("Name"))
    End Sub
End Class
