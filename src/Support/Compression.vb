Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

Namespace Support
''' <summary>
''' Static helpers built on raw Deflate with no header. Compress(String) pairs with
''' DeCompressToString, and Compress(DataSet) pairs with DeCompressToDataSet. Their output is not
''' GZip, so it cannot be read by the GZip methods of DocumentCompresssion.
''' </summary>
Public Class Compression

    ''' <summary>
    ''' Size in bytes of each read from the decompressing stream; decompressed data is gathered in
    ''' chunks of at most this size.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 8196 '8k buffer blocks

    'Compression IF
    Public Shared Function Compress(ByVal pstrXML As String) As Byte()
        ' The text is encoded as UTF-8, matching the decoding in DeCompressToString, so a round
        ' trip keeps any characters; an empty string gives zero input bytes.
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(pstrXML)
        Dim ms As New MemoryStream
        Dim ds As New DeflateStream(ms, CompressionMode.Compress)

        'Compress the bytes
        ds.Write(bytes, 0, bytes.Length)
        ds.Flush()
        ' Closing the DeflateStream writes the final compressed block into ms, so it must come
        ' before ToArray; MemoryStream.ToArray still works after the stream is closed.
        ds.Close()

        Return ms.ToArray()

    End Function

    'Compression IF
    Public Shared Function Compress(ByVal pobjDS As DataSet) As Byte()
        Dim bObjFormatter As New BinaryFormatter
        Dim bytBytes() As Byte
        Dim ms As New MemoryStream
        Dim msCompress As New MemoryStream
        Dim ds As New DeflateStream(msCompress, CompressionMode.Compress)

        'Seralization formatted to binary
        pobjDS.RemotingFormat = SerializationFormat.Binary

        'Contonstruct the data set into binary format
        bObjFormatter.Serialize(ms, pobjDS)

        ' The serialized bytes are taken from ms first, and only then compressed into msCompress,
        ' a separate stream.
        bytBytes = ms.ToArray()

        'Compress the bytes
        ds.Write(bytBytes, 0, bytBytes.Length)
        ds.Flush()
        ' As in the string overload, Close must come before ToArray, or the tail of the compressed
        ' data is missing.
        ds.Close()

        Return msCompress.ToArray()

    End Function

    'Dempression IFs
    Public Shared Function DeCompressToByteArray(ByVal parrXML() As Byte) As Byte()

        ' Read buffer; it is replaced by a fresh array whenever a full buffer is kept in the chunk
        ' list.
        Dim pbytBuffer() As Byte = New Byte(BUFFER_SIZE - 1) {}
        Dim pbytBufferCopy() As Byte
        Dim pobjMemStream As MemoryStream
        Dim pobjDeflateStream As DeflateStream
        Dim pbytBytes() As Byte
        Dim parrBytes As ArrayList = New ArrayList()
        Dim pintReadCount As Integer = 0
        Dim pintTotalBytes As Integer = 0
        Dim pbytRet() As Byte

        'Create a new memory stream
        pobjMemStream = New MemoryStream(parrXML)
        pobjDeflateStream = New DeflateStream(pobjMemStream, CompressionMode.Decompress)

        ' Read returns 0 only once the deflate data is exhausted; it may return fewer than
        ' BUFFER_SIZE bytes earlier, and the loop handles any count.
        pintReadCount = pobjDeflateStream.Read(pbytBuffer, 0, BUFFER_SIZE)
        While (pintReadCount > 0)
            'If full buffer is uncompressed then store buffer
            'else copy to new buffer and store
            If (pintReadCount = BUFFER_SIZE) Then
                ' A full buffer is stored by reference, so a new array must be allocated before
                ' the next read, or that read would overwrite the stored chunk.
                parrBytes.Add(pbytBuffer)
                pbytBuffer = New Byte(BUFFER_SIZE - 1) {}
            Else
                ' A short read is copied into an array of exactly that length, so the buffer can
                ' be reused and the join below can rely on each chunk's Length.
                pbytBufferCopy = New Byte(pintReadCount - 1) {}
                Array.Copy(pbytBuffer, 0, pbytBufferCopy, 0, pintReadCount)
                parrBytes.Add(pbytBufferCopy)
            End If

            'Keep track of how many bytes uncompressed
            pintTotalBytes += pintReadCount

            pintReadCount = pobjDeflateStream.Read(pbytBuffer, 0, BUFFER_SIZE)
        End While

        ' Sized to the exact total, which is zero (an empty array) for empty output. Example:
        ' reads of 8196, 8196 and 3608 give 20000 bytes, copied at offsets 0, 8196 and 16392.
        pbytRet = New Byte(pintTotalBytes - 1) {}
        pintReadCount = 0
        For Each pbytBytes In parrBytes
            Array.Copy(pbytBytes, 0, pbytRet, pintReadCount, pbytBytes.Length)
            pintReadCount = pintReadCount + pbytBytes.Length
        Next

        Return pbytRet
    End Function

    'Dempression IFs
    Public Shared Function DeCompressToString(ByVal parrXML() As Byte) As String

        Dim pbytRet() As Byte

        pbytRet = DeCompressToByteArray(parrXML)
        ' Bytes are decoded as UTF-8, the encoding Compress(String) used.
        Return Encoding.UTF8.GetString(pbytRet)

    End Function

    'Dempression Ifs
    Public Shared Function DeCompressToDataSet(ByRef parrBytes() As Byte) As DataSet

        Dim pbytBuffer() As Byte = New Byte(BUFFER_SIZE - 1) {}
        Dim pbytBufferCopy() As Byte
        Dim pobjMemStream As MemoryStream
        Dim pobjDeflateStream As DeflateStream
        Dim pbytBytes() As Byte
        Dim parrBytesUnCompress As ArrayList = New ArrayList()
        Dim pintReadCount As Integer = 0
        Dim pintTotalBytes As Integer = 0
        Dim pbytRet() As Byte
        Dim pdsData As New DataSet
        Dim pobjFormatter As BinaryFormatter
        Dim pmsMemoryStream As MemoryStream

        'Create a new memory stream
        pobjMemStream = New MemoryStream(parrBytes)
        ' The True argument leaves pobjMemStream open when the deflate stream is closed.
        pobjDeflateStream = New DeflateStream(pobjMemStream, CompressionMode.Decompress, True)

        pobjMemStream.Seek(0, SeekOrigin.Begin)

        ' This is the same chunked read-and-join as DeCompressToByteArray, producing the
        ' serialized DataSet bytes in pbytRet.
        pintReadCount = pobjDeflateStream.Read(pbytBuffer, 0, BUFFER_SIZE)
        While (pintReadCount > 0)
            'If full buffer is uncompressed then store buffer
            'else copy to new buffer and store

            If (pintReadCount = BUFFER_SIZE) Then
                parrBytesUnCompress.Add(pbytBuffer)
                pbytBuffer = New Byte(BUFFER_SIZE - 1) {}
            Else
                pbytBufferCopy = New Byte(pintReadCount - 1) {}
                Array.Copy(pbytBuffer, 0, pbytBufferCopy, 0, pintReadCount)
                parrBytesUnCompress.Add(pbytBufferCopy)
            End If

            'Keep track of how many bytes uncompressed
            pintTotalBytes += pintReadCount

            pintReadCount = pobjDeflateStream.Read(pbytBuffer, 0, BUFFER_SIZE)
        End While

        pbytRet = New Byte(pintTotalBytes - 1) {}
        pintReadCount = 0
        For Each pbytBytes In parrBytesUnCompress
            Array.Copy(pbytBytes, 0, pbytRet, pintReadCount, pbytBytes.Length)
            pintReadCount = pintReadCount + pbytBytes.Length
        Next

        pobjDeflateStream.Flush()
        pobjDeflateStream.Close()

        'Re-Constuct the data set and re-seralize the dataset
        pmsMemoryStream = New MemoryStream(pbytRet)
        ' The binder limits which types the formatter may create while reading the payload.
        pobjFormatter = New BinaryFormatter() With {.Binder = New DataSetBinder()}
        pmsMemoryStream.Seek(0, SeekOrigin.Begin)
        pdsData.RemotingFormat = SerializationFormat.Binary
        ' The result replaces pdsData. Data not produced by Compress(DataSet), or holding a type
        ' outside the binder's list, makes this throw instead of returning.
        pdsData = pobjFormatter.Deserialize(pmsMemoryStream, Nothing)

        Return pdsData

    End Function

    ''' <summary>
    ''' Lets the formatter read back only the types that a DataSet's binary form holds; any other
    ''' type in the payload fails with a SerializationException before it is created.
    ''' </summary>
    Private Class DataSetBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Keyed by each type's full name; the assembly name passed to BindToType is ignored, so a
        ''' matching name always binds to the type listed here.
        ''' </summary>
        Private Shared ReadOnly Allowed As Dictionary(Of String, Type) = New Type() {
            GetType(DataSet), GetType(DataTable), GetType(PropertyCollection), GetType(SerializationFormat), GetType(SchemaSerializationMode),
            GetType(Version), GetType(ArrayList), GetType(BitArray), GetType(Hashtable), GetType(Guid), GetType(DateTimeOffset), GetType(TimeSpan), GetType(DBNull)
        }.ToDictionary(Function(t) t.FullName)

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' The default string comparer makes the lookup exact and case-sensitive; any name not
            ' in the list stops deserialization.
            If Not Allowed.ContainsKey(typeName) Then Throw New System.Runtime.Serialization.SerializationException("Unexpected type " & typeName & " in a compressed DataSet")
            Return Allowed(typeName)
        End Function
    End Class

End Class
End Namespace
