' Stand-in for the application's web API server and its sign-in: not the real web API client.
' No host is called. Each entity keeps what it is given in memory for the life of the process, per
' URL and entity: Insert stores a copy of the DataSet under the next ID (written into every
' <Entity>ID column), GetById returns a copy, Update replaces, Delete removes, Search returns the
' main table's rows filtered as BaseBusinessObject.Search reads its parameters {rows, id, name}.
' An unknown ID throws, as a refused request would.
Namespace BaseClasses
    Public MustInherit Class Entity
        Implements IDisposable

        Private Class Store
            Public NextId As Integer = 1
            Public ReadOnly Items As New SortedDictionary(Of Integer, DataSet)
        End Class

        Private Shared ReadOnly Stores As New Dictionary(Of String, Store)(StringComparer.OrdinalIgnoreCase)
        Protected Shared ReadOnly Gate As New Object()
        Protected ReadOnly Url, UserName, Token, Name As String

        Protected Sub New(name As String, url As String, userName As String, token As String)
            Me.Name = name
            Me.Url = url
            Me.UserName = userName
            Me.Token = token
        End Sub

        ''' <summary>The records of one entity at one URL; callers hold SyncLock Gate while using it.</summary>
        Private Function Held(Optional entity As String = Nothing) As Store
            Dim key = Url & "|" & If(entity, Name)
            If Not Stores.ContainsKey(key) Then Stores(key) = New Store()
            Return Stores(key)
        End Function

        ''' <summary>The next ID of another entity at this URL (purchase order lines).</summary>
        Protected Function NextId(entity As String) As Integer
            SyncLock Gate
                Dim store = Held(entity)
                store.NextId += 1
                Return store.NextId - 1
            End SyncLock
        End Function

        ''' <summary>The stored DataSet itself (not a copy), for the members of a subclass.</summary>
        Protected Function Stored(id As Integer) As DataSet
            SyncLock Gate
                If Not Held().Items.ContainsKey(id) Then Throw New KeyNotFoundException("Web API stand-in: no " & Name & " with ID " & id & " at " & Url & ".")
                Return Held().Items(id)
            End SyncLock
        End Function

        Public Function GetById(id As Integer) As DataSet
            Return Stored(id).Copy()
        End Function

        Public Function Search(parameters() As Object) As DataSet
            Dim result As New DataSet()
            Dim table = result.Tables.Add(Name)
            table.Columns.Add(Name & "ID", GetType(Integer))
            SyncLock Gate
                For Each record In Held().Items.Values
                    If record.Tables.Contains(Name) Then table.Merge(record.Tables(Name), False, MissingSchemaAction.Add)
                Next
            End SyncLock
            Dim rows = table.Rows.Cast(Of DataRow).ToList()
            Dim id = If(parameters.Length > 1 AndAlso Not IsDBNull(parameters(1)), CInt(parameters(1)), 0)
            If id > 0 Then rows = rows.Where(Function(r) CStr(r(Name & "ID")) = CStr(id)).ToList()
            Dim nameColumn = If(table.Columns.Contains("Name"), "Name", Name & "Name")
            Dim pattern = If(parameters.Length > 2 AndAlso Not IsDBNull(parameters(2)), CStr(parameters(2)), "")
            If pattern <> "" AndAlso table.Columns.Contains(nameColumn) Then
                pattern = pattern.Replace("[", "[[]").Replace("?", "[?]").Replace("#", "[#]").ToLowerInvariant()
                rows = rows.Where(Function(r) r(nameColumn).ToString().ToLowerInvariant() Like pattern).ToList()
            End If
            If parameters.Length > 0 AndAlso Not IsDBNull(parameters(0)) Then rows = rows.Take(CInt(parameters(0))).ToList()
            For Each row In table.Rows.Cast(Of DataRow).Except(rows).ToList()
                table.Rows.Remove(row)
            Next
            Return result
        End Function

        Public Overridable Function Insert(data As DataSet) As Integer
            SyncLock Gate
                Dim id = NextId(Name)
                Held().Items(id) = Keep(id, data)
                Return id
            End SyncLock
        End Function

        Public Overridable Sub Update(id As Integer, data As DataSet)
            SyncLock Gate
                Stored(id)
                Held().Items(id) = Keep(id, data)
            End SyncLock
        End Sub

        Public Sub Delete(id As Integer)
            SyncLock Gate
                Stored(id)
                Held().Items.Remove(id)
            End SyncLock
        End Sub

        ''' <summary>A copy of the DataSet's tables (without relations, as a round trip would lose them) with the ID in the main table and every table holding the ID column.</summary>
        Protected Overridable Function Keep(id As Integer, data As DataSet) As DataSet
            Dim copy As New DataSet(data.DataSetName)
            For Each table As DataTable In data.Tables
                Dim kept = table.Copy()
                kept.Constraints.Clear()
                copy.Tables.Add(kept)
            Next
            If copy.Tables.Contains(Name) AndAlso Not copy.Tables(Name).Columns.Contains(Name & "ID") Then copy.Tables(Name).Columns.Add(Name & "ID", GetType(Integer))
            For Each table As DataTable In copy.Tables
                If Not table.Columns.Contains(Name & "ID") Then Continue For
                table.Columns(Name & "ID").ReadOnly = False
                For Each row As DataRow In table.Rows
                    row(Name & "ID") = id
                Next
            Next
            Return copy
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
