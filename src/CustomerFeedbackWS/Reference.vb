Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CustomerFeedbackWS

    ''' <summary>
    ''' Client for the customer feedback SOAP service. The caller sets Url before the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CustomerFeedbackSoap", [Namespace]:="http://tempuri@lorvivia.co.uk/")>  _
    Public Class CustomerFeedback
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The attribute makes the call a document/literal SOAP request in wrapped style. The ten
        ''' arguments travel as child elements named after the parameters, inside a SendFeedback
        ''' element in the service namespace. The result is read from a SendFeedbackResponse element
        ''' in that same namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/SendFeedback", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendFeedback(ByVal pStrName As String, ByVal pStrCompany As String, ByVal pIntReason As Integer, ByVal pStrClientVersion As String, ByVal pStrServerVersion As String, ByVal pStrComments As String, ByVal pIntSystemModule As Integer, ByVal pIntSystemObject As Integer, ByVal pStrAttachment As String, ByVal pStrAttachmentName As String) As Boolean
            ' Invoke serialises the arguments in this array order, posts them to Url and throws a
            ' SoapException if the service answers with a fault, so the array must list the
            ' parameters in the order the method declares them.
            Dim results() As Object = Me.Invoke("SendFeedback", New Object() {pStrName, pStrCompany, pIntReason, pStrClientVersion, pStrServerVersion, pStrComments, pIntSystemModule, pIntSystemObject, pStrAttachment, pStrAttachmentName})
            ' results(0) is the deserialised SendFeedbackResult value, which CType converts to the
            ' Boolean the caller gets back.
            Return CType(results(0),Boolean)
        End Function
    End Class
End Namespace
