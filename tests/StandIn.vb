' The tests' one helper for the database stand-in (stubs/RemoteConnection): starts it once on a free
' loopback port, loads and resets its tables, and reads back the commands it received.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandIn
    Private ReadOnly Started As New Lazy(Of String)(AddressOf Start)

    ''' <summary>The connect string a caller gives the library: the stand-in's URL.</summary>
    Public ReadOnly Property Url As String
        Get
            Return Started.Value
        End Get
    End Property

    ''' <summary>Where the customer feedback stand-in keeps what it received (see stubs/RemoteConnection/Feedback.vb).</summary>
    Public ReadOnly Property FeedbackFolder As String = Path.Combine(Path.GetTempPath(), "velvetra-feedback-" & Guid.NewGuid().ToString("N"))

    ''' <summary>A loopback port where nothing listens.</summary>
    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function Start() As String
        Dim port = FreePort()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RemoteConnection.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & port & " parent=" & Diagnostics.Process.GetCurrentProcess().Id & " ""feedback=" & FeedbackFolder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim process = Diagnostics.Process.Start(info)
        process.StandardOutput.ReadLine()
        Return "http://127.0.0.1:" & port & "/RemoteConnection.asmx"
    End Function

    ''' <summary>Empties the stand-in's tables and its record of commands.</summary>
    Public Sub Reset()
        Run("stub_reset")
    End Sub

    ''' <summary>Replaces the stand-in's tables of the same names.</summary>
    Public Sub Load(ParamArray tables() As DataTable)
        Dim data As New DataSet()
        For Each table In tables
            data.Tables.Add(table)
        Next
        Dim writer As New StringWriter()
        data.WriteXml(writer, XmlWriteMode.WriteSchema)
        For Each table In tables
            data.Tables.Remove(table)
        Next
        Run("stub_load", writer.ToString())
    End Sub

    ''' <summary>A table named as the stand-in holds it: columns "A,B", then one array per row.</summary>
    Public Function MakeTable(name As String, columns As String, ParamArray rows()() As Object) As DataTable
        Dim result As New DataTable(name)
        For i As Integer = 0 To columns.Split(","c).Length - 1
            Dim index = i
            Dim sample = rows.Select(Function(r) r(index)).FirstOrDefault(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v))
            result.Columns.Add(columns.Split(","c)(i), If(sample Is Nothing, GetType(String), sample.GetType()))
        Next
        For Each row In rows
            result.Rows.Add(row)
        Next
        Return result
    End Function

    ''' <summary>A DataSet holding these tables.</summary>
    Public Function Data(ParamArray tables() As DataTable) As DataSet
        Dim result As New DataSet()
        For Each table In tables
            result.Tables.Add(table)
        Next
        Return result
    End Function

    ''' <summary>The names of a DataSet's tables, in order.</summary>
    Public Function Names(data As DataSet) As String()
        Return data.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray()
    End Function

    ''' <summary>Every command the stand-in received since the last reset, in order.</summary>
    Public Function Commands() As List(Of XmlElement)
        Dim client As New VelveTra.SelvaTo.StruMISRemoteConnection() With {.Url = Url}
        Dim status = client.Status()
        Dim root = If(status.LocalName = "Commands", status, status.SelectSingleNode("//Commands"))
        Return root.ChildNodes.OfType(Of XmlElement).ToList()
    End Function

    ''' <summary>The procedure names received, in order.</summary>
    Public Function Procedures() As List(Of String)
        Return Commands().Select(Function(c) c.SelectSingleNode("Procedure/@Name").Value).ToList()
    End Function

    ''' <summary>The parameters (name to value) of the last call of a procedure.</summary>
    Public Function Sent(procedure As String) As Dictionary(Of String, String)
        Dim command = Commands().Last(Function(c) String.Equals(c.SelectSingleNode("Procedure/@Name").Value, procedure, StringComparison.OrdinalIgnoreCase))
        Return command.SelectNodes("Parameter").OfType(Of XmlElement).ToDictionary(Function(p) p.GetAttribute("Name"), Function(p) p.GetAttribute("Value"), StringComparer.OrdinalIgnoreCase)
    End Function

    Private Sub Run(procedure As String, Optional xml As String = Nothing)
        Dim db As New VelveTra.Support.Database(procedure, Url, True, False, True)
        If xml IsNot Nothing Then db.Add("@XML", xml)
        db.Execute(VelveTra.Support.Database.ResultType.Scalar)
    End Sub
End Module
