' Stand-in for the application's database behind the remote connection service: not the real
' procedures. Tables are held in memory and each command is answered by the rules below; names are
' compared without regard to case.
'   <name>_insert / _update / _delete (@XML): add (next ID where none), replace or remove rows by <Table>ID
'   <name>_deletebyid / _getbyid / _search (@id, @name, @rows): the table the procedure names
'   any other procedure: the held tables named p_x, p_x_2, p_x_3 ... (these also answer the verbs above)
'   stub_load (@XML, a DataSet with its schema) replaces held tables; stub_reset empties everything.
'   A held table stub_errors (Procedure, Message) makes that procedure fail with the message.
Imports System.IO

''' <summary>A failure already in the service's form Source¦Procedure¦ErrorNumber¦ErrorDescription.</summary>
Public Class StoreException
    Inherits Exception
    Public Sub New(procedure As String, description As String)
        MyBase.New("RemoteConnection¦" & procedure & "¦50000¦" & description)
    End Sub
End Class

Public Class Store
    Public Enum Reply
        DataSet
        Scalar
        Xml
    End Enum

    Private Held As New DataSet()
    Public ReadOnly Record As New XmlDocument()

    Public Sub New()
        Record.AppendChild(Record.CreateElement("Commands"))
    End Sub

    ''' <summary>Replaces the held tables that the DataSet XML names.</summary>
    Public Sub Load(xml As String)
        Dim incoming As New DataSet()
        incoming.ReadXml(New StringReader(xml), XmlReadMode.Auto)
        For Each table As DataTable In incoming.Tables
            Dim old = Find(table.TableName)
            If old IsNot Nothing Then Held.Tables.Remove(old)
            Dim copy = table.Copy()
            copy.Constraints.Clear()
            Held.Tables.Add(copy)
        Next
    End Sub

    Public Function Execute(commandXml As String, kind As Reply) As Object
        Dim command As New XmlDocument()
        command.LoadXml(commandXml)
        Dim procedure = command.SelectSingleNode("/Command/Procedure/@Name").Value
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each parameter As XmlElement In command.SelectNodes("/Command/Parameter")
            parameters(parameter.GetAttribute("Name")) = parameter.GetAttribute("Value")
        Next
        Select Case procedure.ToLowerInvariant()
            Case "stub_reset"
                Held = New DataSet()
                Record.DocumentElement.RemoveAll()
                Return Answer(New List(Of DataTable), kind)
            Case "stub_load"
                Load(parameters("@XML"))
                Return Answer(New List(Of DataTable), kind)
        End Select

        Dim entry = CType(Record.ImportNode(command.DocumentElement, True), XmlElement)
        entry.SetAttribute("Reply", kind.ToString())
        Record.DocumentElement.AppendChild(entry)

        If procedure.ToLowerInvariant().Contains("xp_dongle") Then Throw New StoreException(procedure, "The licence check is refused by the database stand-in.")
        Dim errors = Find("stub_errors")
        If errors IsNot Nothing Then
            For Each row As DataRow In errors.Rows
                If String.Equals(CStr(row("Procedure")), procedure, StringComparison.OrdinalIgnoreCase) Then Throw New StoreException(procedure, CStr(row("Message")))
            Next
        End If

        Dim own As New List(Of DataTable)
        Dim table = Find(procedure)
        Dim index = 2
        While table IsNot Nothing
            own.Add(table)
            table = Find(procedure & "_" & index)
            index += 1
        End While

        Dim verb = procedure.Substring(procedure.LastIndexOf("_"c) + 1).ToLowerInvariant()
        If (verb = "insert" OrElse verb = "update" OrElse verb = "delete") AndAlso Not parameters.ContainsKey("@XML") Then verb = ""
        Dim entity = EntityName(procedure)
        Dim answerTables As New List(Of DataTable)
        Select Case verb
            Case "insert"
                Dim firstId = Insert(parameters("@XML"))
                If own.Count > 0 Then Return Answer(own, kind)
                Dim idTable As New DataTable("ID")
                idTable.Columns.Add("ID", GetType(Integer))
                idTable.Rows.Add(firstId)
                answerTables.Add(idTable)
            Case "update", "delete"
                Change(parameters("@XML"), verb = "delete")
            Case "deletebyid"
                Dim heldTable = Find(entity)
                If heldTable IsNot Nothing Then
                    For Each row In Matching(heldTable, entity & "ID", CInt(parameters("@id")))
                        heldTable.Rows.Remove(row)
                    Next
                End If
            Case "getbyid"
                If own.Count > 0 Then Return Answer(own, kind)
                Dim id = CInt(parameters("@id"))
                Dim main = Find(entity)
                If main IsNot Nothing Then
                    answerTables.Add(Filtered(main, Matching(main, entity & "ID", id)))
                    For Each other As DataTable In Held.Tables
                        If other IsNot main AndAlso other.Columns.Contains(entity & "ID") Then answerTables.Add(Filtered(other, Matching(other, entity & "ID", id)))
                    Next
                End If
            Case "search"
                If own.Count > 0 Then Return Answer(own, kind)
                Dim main = Find(entity)
                If main IsNot Nothing Then answerTables.Add(Search(main, entity, parameters))
            Case Else
                Return Answer(own, kind)
        End Select
        If own.Count > 0 Then Return Answer(own, kind)
        Return Answer(answerTables, kind)
    End Function

    ''' <summary>The words between p_obj_/p_objVM_/p_sup_ and the verb, underscores left out.</summary>
    Private Function EntityName(procedure As String) As String
        Dim words = procedure.Split("_"c).ToList()
        If words.Count > 2 AndAlso words(0).ToLowerInvariant() = "p" Then words.RemoveRange(0, 2)
        words.RemoveAt(words.Count - 1)
        Return String.Join("", words)
    End Function

    Private Function Find(name As String) As DataTable
        For Each table As DataTable In Held.Tables
            If String.Equals(table.TableName, name, StringComparison.OrdinalIgnoreCase) Then Return table
        Next
        Return Nothing
    End Function

    Private Shared Function Matching(table As DataTable, idColumn As String, id As Integer) As List(Of DataRow)
        If Not table.Columns.Contains(idColumn) Then Return New List(Of DataRow)
        Return table.Rows.Cast(Of DataRow).Where(Function(row) Not IsDBNull(row(idColumn)) AndAlso CStr(row(idColumn)) = CStr(id)).ToList()
    End Function

    Private Shared Function Filtered(table As DataTable, rows As IEnumerable(Of DataRow)) As DataTable
        Dim result = table.Clone()
        For Each row In rows
            result.ImportRow(row)
        Next
        Return result
    End Function

    Private Function Search(table As DataTable, entity As String, parameters As Dictionary(Of String, String)) As DataTable
        Dim rows = table.Rows.Cast(Of DataRow)
        If parameters.ContainsKey("@id") AndAlso CInt(parameters("@id")) > 0 Then rows = Matching(table, entity & "ID", CInt(parameters("@id")))
        Dim nameColumn = If(table.Columns.Contains("Name"), "Name", entity & "Name")
        If parameters.ContainsKey("@name") AndAlso parameters("@name") <> "*" AndAlso table.Columns.Contains(nameColumn) Then
            Dim pattern = parameters("@name").Replace("[[]", ChrW(1)).Replace("[", "[[]").Replace("?", "[?]").Replace("#", "[#]").Replace(ChrW(1), "[[]").ToLowerInvariant()
            rows = rows.Where(Function(row) row(nameColumn).ToString().ToLowerInvariant() Like pattern)
        End If
        If parameters.ContainsKey("@rows") Then rows = rows.Take(CInt(parameters("@rows")))
        Return Filtered(table, rows.ToList())
    End Function

    ''' <summary>Adds the rows of each table in the DataSet XML; returns the first new ID.</summary>
    Private Function Insert(xml As String) As Integer
        Dim firstId = 0
        For Each incoming As DataTable In ReadData(xml).Tables
            Dim idColumn = incoming.TableName & "ID"
            Dim heldTable = Find(incoming.TableName)
            If heldTable Is Nothing Then
                heldTable = New DataTable(incoming.TableName)
                Held.Tables.Add(heldTable)
            End If
            If Not heldTable.Columns.Contains(idColumn) Then heldTable.Columns.Add(idColumn, GetType(Integer))
            For Each row As DataRow In incoming.Rows
                Dim copy = heldTable.NewRow()
                CopyValues(row, copy)
                Dim id = 0
                If Not incoming.Columns.Contains(idColumn) OrElse Not Integer.TryParse(row(idColumn).ToString(), id) OrElse id <= 0 Then
                    id = 1 + heldTable.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(idColumn)), 0, CInt(r(idColumn)))).DefaultIfEmpty(0).Max()
                End If
                copy(idColumn) = id
                heldTable.Rows.Add(copy)
                If firstId = 0 Then firstId = id
            Next
        Next
        Return firstId
    End Function

    ''' <summary>Replaces (or removes) the held rows with the same &lt;Table&gt;ID.</summary>
    Private Sub Change(xml As String, remove As Boolean)
        For Each incoming As DataTable In ReadData(xml).Tables
            Dim heldTable = Find(incoming.TableName)
            Dim idColumn = incoming.TableName & "ID"
            If heldTable Is Nothing OrElse Not incoming.Columns.Contains(idColumn) Then Continue For
            For Each row As DataRow In incoming.Rows
                Dim id As Integer
                If Not Integer.TryParse(row(idColumn).ToString(), id) Then Continue For
                For Each target In Matching(heldTable, idColumn, id)
                    If remove Then heldTable.Rows.Remove(target) Else CopyValues(row, target)
                Next
            Next
        Next
    End Sub

    Private Shared Sub CopyValues(source As DataRow, target As DataRow)
        For Each column As DataColumn In source.Table.Columns
            If Not target.Table.Columns.Contains(column.ColumnName) Then target.Table.Columns.Add(column.ColumnName, column.DataType)
            Dim value = source(column)
            Dim targetType = target.Table.Columns(column.ColumnName).DataType
            If Not IsDBNull(value) AndAlso targetType IsNot value.GetType() Then
                If targetType Is GetType(String) Then value = value.ToString() Else value = Convert.ChangeType(value, targetType, Globalization.CultureInfo.InvariantCulture)
            End If
            target(column.ColumnName) = value
        Next
    End Sub

    Private Shared Function ReadData(xml As String) As DataSet
        Dim data As New DataSet()
        data.ReadXml(New StringReader(xml), XmlReadMode.Auto)
        Return data
    End Function

    ''' <summary>The reply in the shape the client expects; DataSet tables are named as SqlClient names them.</summary>
    Private Shared Function Answer(tables As List(Of DataTable), kind As Reply) As Object
        Select Case kind
            Case Reply.Scalar
                If tables.Count = 0 OrElse tables(0).Rows.Count = 0 OrElse tables(0).Columns.Count = 0 Then Return Nothing
                Dim value = tables(0).Rows(0)(0)
                Return If(IsDBNull(value), Nothing, value)
            Case Reply.Xml
                Dim text As New Text.StringBuilder("<root>")
                If tables.Count > 0 Then
                    For Each row As DataRow In tables(0).Rows
                        text.Append(row(0).ToString())
                    Next
                End If
                Return text.Append("</root>").ToString()
            Case Else
                Dim data As New DataSet()
                For i = 0 To tables.Count - 1
                    Dim copy = tables(i).Copy()
                    copy.Constraints.Clear()
                    copy.TableName = "Table" & If(i = 0, "", i.ToString())
                    data.Tables.Add(copy)
                Next
                data.AcceptChanges()
                Return data
        End Select
    End Function
End Class
