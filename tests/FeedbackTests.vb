Imports System.IO
Imports VelveTra.SystemSettings

''' <summary>SET-24: UserFeedback.SendFeedback against the customer feedback stand-in.</summary>
Public Class FeedbackTests
    ''' <summary>The service's base URL: the stand-in's host, without the database page.</summary>
    Private ReadOnly BaseUrl As String = StandIn.Url.Replace("RemoteConnection.asmx", "")

    ''' <summary>The folders of what the stand-in received, in arrival order.</summary>
    Private Function Received() As List(Of String)
        ' Before anything has arrived the folder may not exist, so an empty list keeps the before
        ' and after counts at zero instead of throwing.
        If Not Directory.Exists(StandIn.FeedbackFolder) Then Return New List(Of String)
        ' Each folder name is read as an integer, so folder 10 sorts after 9 rather than between 1
        ' and 2 as it would in a string sort. A folder whose name is not a number makes CInt
        ' throw.
        Return Directory.GetDirectories(StandIn.FeedbackFolder).OrderBy(Function(d) CInt(Path.GetFileName(d))).ToList()
    End Function

    ''' <summary>
    ''' Returns the text of one named child element from the fields.xml saved in a received folder,
    ''' so each field can be compared with the argument that was sent for it.
    ''' </summary>
    Private Function Field(folder As String, name As String) As String
        Dim fields As New XmlDocument()
        fields.Load(Path.Combine(folder, "fields.xml"))
        Return fields.DocumentElement(name).InnerText
    End Function

    <Fact>
    Public Sub SendFeedback_ArrivesWithAndWithoutAnAttachment()
        Dim file = Path.Combine(Path.GetTempPath(), "velvetra-screenshot.png")
        ' 3000 bytes that cycle through 0 to 255 cover more than eleven full cycles, so a
        ' truncated or reordered upload fails the byte comparison below.
        Dim bytes = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 256)).ToArray()
        IO.File.WriteAllBytes(file, bytes)
        ' Counting first lets the test find its own two arrivals even when earlier runs have left
        ' folders behind.
        Dim before = Received().Count
        Dim feedback As New UserFeedback(BaseUrl)
        ' The comment holds angle brackets and an ampersand and must come back unchanged, so the
        ' text has to survive the transfer with its markup characters intact.
        Assert.True(feedback.SendFeedback("Jo Bloggs", "Acme Steel", 2, "9.1.0", "9.0.4", "Nesting <fails> & stops", 5, 17, file))
        Assert.Equal("", feedback.m_strError)

        ' A second instance built on the URL without its trailing slash must reach the same
        ' service.
        Dim withoutSlash As New UserFeedback(BaseUrl.TrimEnd("/"c))
        Assert.True(withoutSlash.SendFeedback("Ann", "Beam Ltd", 1, "9.1.0", "9.0.4", "Thanks", 0, 0, ""))

        Dim got = Received()
        Assert.Equal(before + 2, got.Count)
        Dim first = got(before)
        ' Numbers come back as text, so reason 2 arrives as "2". The attachment name keeps only
        ' the file name and drops the temp path.
        Assert.Equal({"Jo Bloggs", "Acme Steel", "2", "9.1.0", "9.0.4", "Nesting <fails> & stops", "5", "17", "velvetra-screenshot.png"},
                     {"pStrName", "pStrCompany", "pIntReason", "pStrClientVersion", "pStrServerVersion", "pStrComments", "pIntSystemModule", "pIntSystemObject", "pStrAttachmentName"}.Select(Function(n) Field(first, n)))
        Assert.Equal(bytes, IO.File.ReadAllBytes(Path.Combine(first, "attachment", "velvetra-screenshot.png")))

        Dim second = got(before + 1)
        Assert.Equal("Ann", Field(second, "pStrName"))
        ' Sending with an empty path gives an empty name field and creates no attachment folder.
        Assert.Equal("", Field(second, "pStrAttachmentName"))
        Assert.False(Directory.Exists(Path.Combine(second, "attachment")))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SendFeedback_AMissingAttachmentReturnsFalseWithTheMessageAndSendsNothing()
        Dim before = Received().Count
        Dim feedback As New UserFeedback(BaseUrl)
        Dim missing = Path.Combine(Path.GetTempPath(), "velvetra-no-such-file.txt")
        ' A path that does not exist makes SendFeedback return False, puts the file name into
        ' m_strError, and leaves the received count unchanged.
        Assert.False(feedback.SendFeedback("Jo", "Acme", 1, "9.1.0", "9.0.4", "x", 0, 0, missing))
        Assert.Contains("velvetra-no-such-file.txt", feedback.m_strError)
        Assert.Equal(before, Received().Count)
    End Sub
End Class
