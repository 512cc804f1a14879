' One job end to end: cost centres inserted, searched by name, read back by ID, updated and deleted,
' through the library's SystemSettings.CostCentre in database mode. Run it with run.sh, which starts
' the database stand-in (stubs/RemoteConnection) and passes its URL as the argument.
Module Program
    Sub Main(args As String())
        Dim centres As New VelveTra.SystemSettings.CostCentre("jo", args(0))

        For Each name In {"Fabrication", "Painting"}
            Dim centre As New DataSet()
            Dim table = centre.Tables.Add("CostCentre")
            table.Columns.Add("CostCentreID", GetType(Integer))
            table.Columns.Add("Name", GetType(String))
            table.Rows.Add(0, name)
            Console.WriteLine("Insert " & name & ": ID " & centres.Insert(centre))
        Next

        Show("Search ""Paint*""", centres.Search({10, DBNull.Value, "Paint*"}))
        Dim painting = centres.GetByID(2)
        Show("GetByID 2", painting)

        painting.Tables("CostCentre").Rows(0)("Name") = "Paint shop"
        centres.Update(painting)
        Show("After update, GetByID 2", centres.GetByID(2))

        centres.Delete(1)
        Show("After deleting ID 1, search all", centres.Search({10, DBNull.Value, ""}))
        centres.Delete(painting)
        Show("After deleting the updated DataSet, search all", centres.Search({10, DBNull.Value, ""}))
    End Sub

    Private Sub Show(title As String, data As DataSet)
        Console.WriteLine(title & ":" & If(data.Tables(0).Rows.Count = 0, " (no rows)", ""))
        For Each row As DataRow In data.Tables(0).Rows
            Console.WriteLine("  " & String.Join(", ", row.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & "=" & row(c).ToString())))
        Next
    End Sub
End Module
