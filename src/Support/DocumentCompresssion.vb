Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Security.AccessControl

Namespace Support
''' <summary>
''' GZip compression and decompression that writes through a temporary file in the AppPath folder.
''' Output from CompressStream can be read back by DecompressStream.
''' </summary>
Public Class DocumentCompresssion

    ''' <summary>
    ''' Shared by all calls and joined directly to the file name, so it must end with a path
    ''' separator. With the empty default, the temporary file is created relative to the current
    ''' directory.
    ''' </summary>
    Public Shared AppPath As String = String.Empty

    Public Shared Function DecompressStream(ByVal data As Byte()) As Byte()
        ' A GUID in "N" format (32 hex digits, no hyphens) gives each call its own temporary file,
        ' so concurrent calls do not collide.
        Dim tempstream As String = AppPath & Guid.NewGuid().ToString("N") & "_tempstream_data.bin"

        Try
            ' Stays empty if the temporary file is not found after decompression.
            Dim decompressArr As Byte() = New Byte(-1) {}
            ' security checks - to account for permission to create file in some folders - code handles if folder does not allow create file
            Try
                ' Any exception in this block is swallowed, so the method always goes on to create
                ' the temporary file.
                Dim security As DirectorySecurity = Directory.GetAccessControl(AppPath)
                Dim rule As New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.FullControl, AccessControlType.Allow)
                security.AddAccessRule(rule)
            Catch ex As Exception
            End Try

            Using compressedStream As New MemoryStream(data)

                ' File.Create overwrites a file of the same name.
                Using outputStream As FileStream = File.Create(tempstream)

                    Using decompressingStream As New GZipStream(compressedStream, CompressionMode.Decompress)

                        ' Data that is not valid GZip throws here; the Finally block still removes
                        ' the temporary file.
                        CopyStream(decompressingStream, outputStream)

                        ' The file is closed before File.ReadAllBytes runs below; closing again at
                        ' End Using does no harm.
                        outputStream.Close()
                        decompressingStream.Close()
                        compressedStream.Close()

                    End Using
                End Using
            End Using

            If File.Exists(tempstream) Then
                decompressArr = File.ReadAllBytes(tempstream)
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' If the delete fails, the attribute is reset to Normal and the delete is retried;
            ' further failures are ignored so the result is still returned.
            Try
                If File.Exists(tempstream) Then
                    File.Delete(tempstream)
                End If
            Catch ue As Exception
                Try
                    File.SetAttributes(tempstream, FileAttributes.Normal)
                    File.Delete(tempstream)
                Catch ex As Exception
                End Try
            End Try

            Return decompressArr

        Catch ex As Exception
            Throw ex
        Finally
            ' The same cleanup runs again here, so the temporary file is also removed when an
            ' earlier step throws.
            Try
                If File.Exists(tempstream) Then
                    File.Delete(tempstream)
                End If
            Catch ue As Exception
                Try
                    File.SetAttributes(tempstream, FileAttributes.Normal)
                    File.Delete(tempstream)
                Catch ex As Exception
                End Try
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Copies in 32768-byte chunks until Read returns 0, writing only the bytes actually read.
    ''' Neither stream is flushed or closed here; the caller owns both.
    ''' </summary>
    Public Shared Sub CopyStream(ByVal input As Stream, ByVal output As Stream)
        Dim buffer As Byte() = New Byte(32767) {}
        While True
            Dim read As Integer = input.Read(buffer, 0, buffer.Length)
            If read <= 0 Then
                Exit While
            End If
            output.Write(buffer, 0, read)
        End While
    End Sub

    ''' <summary>
    ''' Compresses the file named by fileName and returns the GZip bytes; if that file is missing,
    ''' File.Open throws and the exception reaches the caller.
    ''' </summary>
    Public Shared Function CompressStream(ByVal fileName As String) As Byte()
        Dim tempstream As String = AppPath & Guid.NewGuid().ToString("N") & "_tempstream_data.bin"

        Try
            ' Despite its name, this holds the compressed result.
            Dim decompressArr As Byte() = New Byte(-1) {}

            ' security checks - to account for permission to create file in some folders - code handles if folder does not allow create file
            Try
                Dim security As DirectorySecurity = Directory.GetAccessControl(AppPath)
                Dim rule As New FileSystemAccessRule(Environment.UserDomainName & "\" & Environment.UserName, FileSystemRights.FullControl, AccessControlType.Allow)
                security.AddAccessRule(rule)
            Catch ex As Exception
            End Try

            Using fs As FileStream = File.Open(fileName, FileMode.Open, FileAccess.Read)

                Using outputStream As FileStream = File.Create(tempstream)

                    ' This inner Using ends first, so the GZip footer is written before the file
                    ' is closed; disposing the GZipStream also closes outputStream.
                    Using compressingStream As New GZipStream(outputStream, CompressionMode.Compress)

                        CopyStream(fs, compressingStream)

                    End Using
                End Using
            End Using

            GC.Collect()

            ' The file is complete only here, after all three Using blocks have closed.
            If File.Exists(tempstream) Then
                decompressArr = File.ReadAllBytes(tempstream)
            End If

            Try
                If File.Exists(tempstream) Then
                    File.Delete(tempstream)
                End If
            Catch ue As Exception
                Try
                    File.SetAttributes(tempstream, FileAttributes.Normal)
                    File.Delete(tempstream)
                Catch ex As Exception
                End Try
            End Try

            Return decompressArr

        Catch ex As Exception
            Throw ex

        Finally
            Try
                If File.Exists(tempstream) Then
                    File.Delete(tempstream)
                End If
            Catch ue As Exception
                Try
                    File.SetAttributes(tempstream, FileAttributes.Normal)
                    File.Delete(tempstream)
                Catch ex As Exception
                End Try
            End Try
        End Try
    End Function

End Class
End Namespace
