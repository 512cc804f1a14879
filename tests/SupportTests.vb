Imports System.IO
Imports VelveTra.Support

Public Class SupportTests
    <Fact>
    Public Sub Compression_RoundTripsTextAndDataSets()
        ' Repeating one fragment 500 times makes the text highly redundant, so the compressed byte
        ' array has to come out shorter than the source string.
        Dim text = String.Concat(Enumerable.Repeat("<Command><Procedure Name=""p_obj_item_search""/></Command>", 500))
        Dim packed = Compression.Compress(text)
        Assert.True(packed.Length < text.Length)
        Assert.Equal(text, Compression.DeCompressToString(packed))
        ' Decompressing to bytes must give the UTF-8 encoding of the original text, so the string
        ' and byte forms of decompression agree on one encoding.
        Assert.Equal(System.Text.Encoding.UTF8.GetBytes(text), Compression.DeCompressToByteArray(packed))

        Dim data As New DataSet()
        data.Tables.Add(StandIn.MakeTable("Item", "ItemID,Name", {1, "UB 203"}, {2, "PFC 100"}))
        ' The DataSet round trip keeps the table name and the row order: row index 1 is the second
        ' row added, "PFC 100".
        Dim back = Compression.DeCompressToDataSet(Compression.Compress(data))
        Assert.Equal("PFC 100", back.Tables("Item").Rows(1)("Name"))

        ' A payload that holds anything but a DataSet is refused before its objects are made.
        Dim other As New MemoryStream()
        ' A List(Of String) is serialised and deflated here by hand. DeCompressToDataSet therefore
        ' gets a well-formed deflate stream whose serialised content is not a DataSet, and must
        ' reject it with a SerializationException.
        Call New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(other, New List(Of String) From {"UB 203"})
        Dim deflated As New MemoryStream()
        ' The Using block has to end before ToArray is read, because a DeflateStream writes its
        ' final block only when it is disposed.
        Using stream As New System.IO.Compression.DeflateStream(deflated, System.IO.Compression.CompressionMode.Compress)
            stream.Write(other.ToArray(), 0, CInt(other.Length))
        End Using
        Assert.Throws(Of System.Runtime.Serialization.SerializationException)(Function() Compression.DeCompressToDataSet(deflated.ToArray()))
    End Sub

    <Fact>
    Public Sub DocumentCompression_GZipsAFileAndBackLeavingNoTempFile()
        ' A GUID-named folder with a trailing separator keeps runs apart. AppPath is shared state,
        ' so it is swapped to this folder and restored in Finally.
        Dim folder = Path.Combine(Path.GetTempPath(), "velvetra-docs-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim before = DocumentCompresssion.AppPath
        DocumentCompresssion.AppPath = folder
        Try
            Dim drawing = Path.Combine(folder, "B101.dxf")
            Dim content = System.Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Range(0, 5000).Select(Function(i) "LINE 0 0 " & i & " 100" & vbLf)))
            File.WriteAllBytes(drawing, content)
            Dim packed = DocumentCompresssion.CompressStream(drawing)
            Assert.True(packed.Length < content.Length)
            ' The first two bytes 1F 8B are the gzip header, so CompressStream produces gzip
            ' framing rather than raw deflate data.
            Assert.Equal({&H1F, &H8B}, packed.Take(2).Select(Function(b) CInt(b)))
            Assert.Equal(content, DocumentCompresssion.DecompressStream(packed))
            Dim copy As New MemoryStream()
            DocumentCompresssion.CopyStream(New MemoryStream(content), copy)
            Assert.Equal(content, copy.ToArray())

            ' Uncompressed content is not gzip data, so decompressing it has to throw; the exact
            ' exception type is left open.
            Assert.ThrowsAny(Of Exception)(Sub() DocumentCompresssion.DecompressStream(content))
            Assert.Throws(Of FileNotFoundException)(Sub() DocumentCompresssion.CompressStream(drawing & ".missing"))
            ' After a successful compress, a failed decompress and a compress of a missing file,
            ' the folder must hold only the original drawing, so none of these paths may leave a
            ' temporary file behind.
            Assert.Equal({drawing}, Directory.GetFiles(folder))
        Finally
            DocumentCompresssion.AppPath = before
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Registry_ValuesSetUnderTheCurrentUserReadBack()
        ' Each run writes under a fresh GUID subkey, and Finally removes the whole test parent
        ' tree without throwing if it is already gone.
        Dim key = "Software\VelveTraTests\" & Guid.NewGuid().ToString("N")
        Dim registry As New VelveTra.Support.Registry()
        Try
            ' While the key does not exist yet the getter returns an empty string, whereas a
            ' missing value under an existing key gives Nothing, as checked below.
            Assert.Equal("", registry.GetRegistryKey(key, "LastImportPath"))
            registry.SetRegistryKey(key, "LastImportPath", "/jobs/2026")
            ' The string "1F" is stored with DWord kind and reads back as "31", so for that kind
            ' the setter parses the text as hexadecimal: 1 × 16 + 15 = 31.
            registry.SetRegistryKey(key, "GridColumns", "1F", Microsoft.Win32.RegistryValueKind.DWord)
            Assert.Equal("/jobs/2026", registry.GetRegistryKey(key, "LastImportPath"))
            Assert.Equal("31", registry.GetRegistryKey(key, "GridColumns"))
            Assert.Null(registry.GetRegistryKey(key, "NotSet"))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\VelveTraTests", False)
        End Try
    End Sub

    <Fact>
    Public Sub SqlErrorCode_ParsedFromTheMessagesTrailingMarker()
        Dim code = Function(message As String)
                       ' An uninitialised SqlException is built and its private Exception._message
                       ' field is set through reflection, so that each case can choose the message
                       ' text freely.
                       Dim sql = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(System.Data.SqlClient.SqlException)), System.Data.SqlClient.SqlException)
                       GetType(Exception).GetField("_message", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(sql, message)
                       Return New SQLExceptionWithErrorCode("Key out of range", sql).SQLErrorCode
                   End Function
        ' The code comes only from a "~[n]" marker at the very end of the message. With several
        ' markers the last one wins, a marker followed by more text gives 0, and brackets without
        ' the tilde give 0.
        Assert.Equal(50123, code("Key out of range ~[50123]"))
        Assert.Equal(7, code("Range ~[3] exceeded ~[7]"))
        Assert.Equal(0, code("Key out of range ~[50123] again"))
        Assert.Equal(0, code("Key out of range [50123]"))
    End Sub
End Class
