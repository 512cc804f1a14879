' Stand-in for the maker's customer feedback SOAP service (src/CustomerFeedbackWS): not the real
' service. Program.vb hands it every request whose path holds "CustomerService.asmx". It accepts
' SendFeedback as the client sends it, answers True, and keeps what it received in a folder of its
' own under the folder given by the start argument feedback=DIR (default: <temp>/CustomerFeedback):
'   DIR/<n>/fields.xml             <Feedback> with every argument except the attachment text
'   DIR/<n>/attachment/<name>      the attachment decoded back from Base64, when one was sent
' n counts 1, 2, 3 ... in the order the feedback arrived.
Imports System.IO

Module Feedback
    Const ServiceNs As String = "http://tempuri@lorvivia.co.uk/"
    Public Folder As String = Path.Combine(Path.GetTempPath(), "CustomerFeedback")

    ''' <summary>The response element of SendFeedback, after the feedback is written down.</summary>
    Public Function Respond(call_ As XmlElement) As String
        If call_.LocalName <> "SendFeedback" Then Throw New NotSupportedException("Unknown operation " & call_.LocalName)
        Directory.CreateDirectory(Folder)
        Dim received = Path.Combine(Folder, CStr(Directory.GetDirectories(Folder).Length + 1))
        Directory.CreateDirectory(received)
        Dim fields As New XmlDocument()
        fields.AppendChild(fields.CreateElement("Feedback"))
        Dim attachment = "", name = ""
        For Each field In call_.ChildNodes.OfType(Of XmlElement)
            If field.LocalName = "pStrAttachment" Then
                attachment = field.InnerText
            Else
                fields.DocumentElement.AppendChild(fields.CreateElement(field.LocalName)).InnerText = field.InnerText
                If field.LocalName = "pStrAttachmentName" Then name = Path.GetFileName(field.InnerText)
            End If
        Next
        fields.Save(Path.Combine(received, "fields.xml"))
        If attachment <> "" Then
            Directory.CreateDirectory(Path.Combine(received, "attachment"))
            File.WriteAllBytes(Path.Combine(received, "attachment", If(name = "", "attachment.bin", name)), Convert.FromBase64String(attachment))
        End If
        Return "<SendFeedbackResponse xmlns=""" & ServiceNs & """><SendFeedbackResult>true</SendFeedbackResult></SendFeedbackResponse>"
    End Function
End Module
