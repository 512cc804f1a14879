' Stand-in for the application's database behind the SOAP "remote connection" service (src/SelvaTo):
' not the real stored procedures. It serves the operations of src/SelvaTo/Reference.vb on 127.0.0.1
' and answers each command from tables held in memory (see Store.vb).
' Requests to CustomerService.asmx go to the customer feedback stand-in (Feedback.vb).
' Start: RemoteConnection.exe PORT [compression=true|false] [data=DataSet.xml] [feedback=DIR] [parent=PID]
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml.Serialization

Module Program
    Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const ServiceNs As String = "http://tempuri@lorvivia.co.uk/"
    Private UseCompression As Boolean = True
    Private ReadOnly Store As New Store()

    Function Main(args As String()) As Integer
        Dim port = Integer.Parse(args(0))
        For Each arg In args.Skip(1)
            Dim pair = arg.Split("="c)
            Select Case pair(0).ToLowerInvariant()
                Case "compression" : UseCompression = Boolean.Parse(pair(1))
                Case "data" : Store.Load(File.ReadAllText(pair(1)))
                Case "feedback" : Feedback.Folder = pair(1)
                Case "parent" : WatchParent(Integer.Parse(pair(1)))
            End Select
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Remote connection stand-in listening on http://127.0.0.1:" & port & "/")
        While True
            Dim context = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        End While
        Return 0
    End Function

    ''' <summary>Ends this program once the process that started it is gone.</summary>
    Private Sub WatchParent(id As Integer)
        Dim watcher As New Threading.Thread(Sub()
                                                While Directory.Exists("/proc/" & id)
                                                    Threading.Thread.Sleep(1000)
                                                End While
                                                Environment.Exit(0)
                                            End Sub) With {.IsBackground = True}
        watcher.Start()
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request As New XmlDocument()
        request.Load(context.Request.InputStream)
        Dim ns As New XmlNamespaceManager(request.NameTable)
        ns.AddNamespace("soap", SoapNs)
        Dim call_ = CType(request.SelectSingleNode("/soap:Envelope/soap:Body/*", ns), XmlElement)
        Dim status = 200
        Dim body As String
        Try
            body = If(context.Request.Url.AbsolutePath.Contains("CustomerService.asmx"), Feedback.Respond(call_), Respond(call_.LocalName, call_))
        Catch ex As Exception
            status = 500
            Dim message = If(TypeOf ex Is StoreException, ex.Message, "Stand-in¦" & call_.LocalName & "¦0¦" & ex.Message)
            body = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & Global.System.Security.SecurityElement.Escape(message) & "</faultstring><detail /></soap:Fault>"
        End Try
        Dim reply = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNs & """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><soap:Body>" & body & "</soap:Body></soap:Envelope>"
        Dim bytes = Encoding.UTF8.GetBytes(reply)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>The response element of one operation, its result serialised as the client reads it.</summary>
    Private Function Respond(operation As String, call_ As XmlElement) As String
        Dim result As Object
        Dim type As Type
        Select Case operation
            Case "UseCompression"
                result = UseCompression : type = GetType(Boolean)
            Case "Status"
                Return Wrap(operation, "<StatusResult>" & Store.Record.OuterXml.Replace("<Commands", "<Commands xmlns=""""") & "</StatusResult>")
            Case "ExecuteUnCompressedDataSet"
                result = Store.Execute(Text(call_), Store.Reply.DataSet) : type = GetType(DataSet)
            Case "ExecuteCompressedDataSet"
                Dim data = CType(Store.Execute(Inflate(call_), Store.Reply.DataSet), DataSet)
                data.RemotingFormat = SerializationFormat.Binary
                Dim stream As New MemoryStream()
                Call New BinaryFormatter().Serialize(stream, data)
                result = Deflate(stream.ToArray()) : type = GetType(Byte())
            Case "ExecuteUnCompressedScalar"
                result = Store.Execute(Text(call_), Store.Reply.Scalar) : type = GetType(Object)
            Case "ExecuteCompressedScalar"
                result = Store.Execute(Inflate(call_), Store.Reply.Scalar) : type = GetType(Object)
            Case "ExecuteUnCompressedXML"
                result = Store.Execute(Text(call_), Store.Reply.Xml) : type = GetType(String)
            Case "ExecuteCompressedXML"
                result = Deflate(Encoding.UTF8.GetBytes(CStr(Store.Execute(Inflate(call_), Store.Reply.Xml)))) : type = GetType(Byte())
            Case Else
                Throw New NotSupportedException("Unknown operation " & operation)
        End Select
        If result Is Nothing Then Return Wrap(operation, "")
        Dim serializer As New XmlSerializer(type, New XmlRootAttribute(operation & "Result") With {.Namespace = ServiceNs})
        Dim writer As New StringWriter()
        Using xml = XmlWriter.Create(writer, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            serializer.Serialize(xml, result)
        End Using
        Return Wrap(operation, writer.ToString())
    End Function

    Private Function Wrap(operation As String, result As String) As String
        Return "<" & operation & "Response xmlns=""" & ServiceNs & """>" & result & "</" & operation & "Response>"
    End Function

    Private Function Text(call_ As XmlElement) As String
        Return call_.FirstChild.InnerText
    End Function

    Private Function Inflate(call_ As XmlElement) As String
        Dim input As New DeflateStream(New MemoryStream(Convert.FromBase64String(call_.FirstChild.InnerText)), CompressionMode.Decompress)
        Return New StreamReader(input, Encoding.UTF8).ReadToEnd()
    End Function

    Private Function Deflate(bytes As Byte()) As Byte()
        Dim output As New MemoryStream()
        Using stream As New DeflateStream(output, CompressionMode.Compress)
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Return output.ToArray()
    End Function
End Module
