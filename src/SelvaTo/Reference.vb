' Client-side SOAP proxy for a remote web service with eight operations, each callable in three
' ways: a blocking call through Invoke, a Begin/End pair over BeginInvoke and EndInvoke, and an
' event-based Async method. In the Async path a lazily cached SendOrPostCallback routes completion
' into a private handler, which raises the matching Completed event with a typed EventArgs. The
' delegate and EventArgs types after the proxy class carry the raw results array and expose its
' first element as a typed Result. The endpoint URL comes from application settings when the proxy
' is built. The shadowed Url and UseDefaultCredentials properties share one flag, so default
' credentials turned on for a localhost endpoint are turned off again when the URL moves
' elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace SelvaTo
    
    ''' <summary>
    ''' The binding attribute ties every operation below to one SOAP binding and XML namespace, and
    ''' DebuggerStepThrough makes the debugger step over these members rather than into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="StruMISRemoteConnectionSoap", [Namespace]:="http://tempuri@lorvivia.co.uk/")>  _
    Public Class StruMISRemoteConnection
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks handed to InvokeAsync, one per operation. Each stays Nothing until
        ''' its Async method first runs, and is then created once and reused for every later call.
        ''' </summary>
        Private UseCompressionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedScalarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteUnCompressedXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteCompressedXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private StatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen UseDefaultCredentials through the shadowed setter, or
        ''' whenever the endpoint is not a localhost service. The Url setter only resets credentials
        ''' while this is False.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Loads the endpoint and decides the initial credential mode; the flag starts False
        ''' because it is a Boolean field.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through the shadowed setter runs its credential check, but MyBase.Url is
            ' still unset here, so that check finds no local service and changes nothing.
            Me.Url = Global.VelveTra.My.MySettings.Default.VelveTra_SelvaTo_StruMISRemoteConnection
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must follow the assignment above: the shadowed setter has just marked the
                ' choice as explicit, and clearing the flag here lets a later Url change switch
                ' the credentials back off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the credential choice is treated as fixed, so later Url
                ' changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows, not Overrides: code that holds the proxy as a SoapHttpClientProtocol reaches
        ''' the base Url directly and skips this credential check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property so the explicit-choice flag stays False; going
                    ' through Me.UseDefaultCredentials would set it.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored after the check, because the check reads the old value
                ' from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this is only reached through a reference typed as this class; the base
        ''' property bypasses the flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, True or False, counts as a deliberate choice that the Url setter
                ' will not undo afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Completed events for the Async methods. Each is raised from the private handler of its
        ''' operation, and only when at least one handler is attached.
        ''' </summary>
        Public Event UseCompressionCompleted As UseCompressionCompletedEventHandler
        
        Public Event ExecuteUnCompressedDataSetCompleted As ExecuteUnCompressedDataSetCompletedEventHandler
        
        Public Event ExecuteCompressedDataSetCompleted As ExecuteCompressedDataSetCompletedEventHandler
        
        Public Event ExecuteUnCompressedScalarCompleted As ExecuteUnCompressedScalarCompletedEventHandler
        
        Public Event ExecuteCompressedScalarCompleted As ExecuteCompressedScalarCompletedEventHandler
        
        Public Event ExecuteUnCompressedXMLCompleted As ExecuteUnCompressedXMLCompletedEventHandler
        
        Public Event ExecuteCompressedXMLCompleted As ExecuteCompressedXMLCompletedEventHandler
        
        Public Event StatusCompleted As StatusCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal wrapped style: the request is one element named after the operation,
        ''' containing its parameters, and the attribute's action string becomes the SOAPAction
        ''' header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/UseCompression", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UseCompression() As Boolean
            ' Invoke uses the method name to find this method's SOAP metadata; New Object(-1) {}
            ' is a zero-length argument array because the operation takes no parameters.
            Dim results() As Object = Me.Invoke("UseCompression", New Object(-1) {})
            ' Invoke returns the response parts as an array whose first element is the return
            ' value. CType throws InvalidCastException if the deserialized value is not a Boolean,
            ' and turns Nothing into False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the call without blocking; the callback runs on completion and asyncState is
        ''' handed back through the IAsyncResult.
        ''' </summary>
        Public Function BeginUseCompression(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UseCompression", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must receive the IAsyncResult from the matching Begin call. It blocks until the response
        ''' arrives and rethrows any error raised by the call.
        ''' </summary>
        Public Function EndUseCompression(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state, so the call cannot be told
        ''' apart from others that also passed Nothing.
        ''' </summary>
        Public Overloads Sub UseCompressionAsync()
            Me.UseCompressionAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form: the result arrives through UseCompressionCompleted rather than as a
        ''' return value.
        ''' </summary>
        Public Overloads Sub UseCompressionAsync(ByVal userState As Object)
            ' The delegate is created on first use and cached, so repeated calls hand InvokeAsync
            ' the same callback.
            If (Me.UseCompressionOperationCompleted Is Nothing) Then
                Me.UseCompressionOperationCompleted = AddressOf Me.OnUseCompressionOperationCompleted
            End If
            ' userState travels with the call, comes back in the event args, and is the key
            ' CancelAsync uses to cancel this call.
            Me.InvokeAsync("UseCompression", New Object(-1) {}, Me.UseCompressionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs that InvokeAsync builds when the call finishes,
        ''' succeeds, fails or is cancelled.
        ''' </summary>
        Private Sub OnUseCompressionOperationCompleted(ByVal arg As Object)
            ' UseCompressionCompletedEvent is the hidden field behind the event; when no handler
            ' is attached the result is dropped and nothing is raised.
            If (Not (Me.UseCompressionCompletedEvent) Is Nothing) Then
                ' The cast assumes only InvokeAsync calls this handler, which always passes an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are all forwarded, so handlers must check Error or
                ' Cancelled before reading Result, or let Result throw.
                RaiseEvent UseCompressionCompleted(Me, New UseCompressionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedDataSet", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedDataSet(ByVal pstrXML As String) As System.Data.DataSet
            ' The string parameter goes into the request body as a single element; the response
            ' element is deserialized into a DataSet before it is returned.
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedDataSet", New Object() {pstrXML})
            ' A response with no content becomes Nothing rather than an empty DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginExecuteUnCompressedDataSet(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedDataSet", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteUnCompressedDataSet(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedDataSetAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedDataSetAsync(pstrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern as UseCompressionAsync, with the string argument wrapped in a
        ''' one-element array.
        ''' </summary>
        Public Overloads Sub ExecuteUnCompressedDataSetAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedDataSetOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedDataSetOperationCompleted = AddressOf Me.OnExecuteUnCompressedDataSetOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedDataSet", New Object() {pstrXML}, Me.ExecuteUnCompressedDataSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ExecuteUnCompressedDataSetCompleted only when a handler is attached; otherwise
        ''' the completed call is ignored.
        ''' </summary>
        Private Sub OnExecuteUnCompressedDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedDataSetCompleted(Me, New ExecuteUnCompressedDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The byte-array parameter and return value are marked base64Binary, so they travel as
        ''' base64 text inside the SOAP body and come back as a Byte array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedDataSet", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedDataSet(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The byte array is passed as one argument inside the Object array; New Object()
            ' {parrXML} keeps it from being spread into separate arguments.
            Dim results() As Object = Me.Invoke("ExecuteCompressedDataSet", New Object() {parrXML})
            Return CType(results(0),Byte())
        End Function
        
        Public Function BeginExecuteCompressedDataSet(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedDataSet", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedDataSet(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub ExecuteCompressedDataSetAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedDataSetAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Each Async method keeps its own callback field, so operations of different kinds can be
        ''' outstanding at once without sharing handlers.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedDataSetAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedDataSetOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedDataSetOperationCompleted = AddressOf Me.OnExecuteCompressedDataSetOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedDataSet", New Object() {parrXML}, Me.ExecuteCompressedDataSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ExecuteCompressedDataSetCompleted with the raw response bytes; Result throws
        ''' first if the call failed or was cancelled.
        ''' </summary>
        Private Sub OnExecuteCompressedDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedDataSetCompleted(Me, New ExecuteCompressedDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The return type is Object, so the value is whatever the serializer builds from the
        ''' response element; callers must test its runtime type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedScalar", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedScalar(ByVal pstrXML As String) As Object
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedScalar", New Object() {pstrXML})
            ' No cast is applied: a Nothing or an unexpected type reaches the caller unchanged.
            Return results(0)
        End Function
        
        Public Function BeginExecuteUnCompressedScalar(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedScalar", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Like the synchronous form, this returns the first results element untyped.
        ''' </summary>
        Public Function EndExecuteUnCompressedScalar(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedScalarAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedScalarAsync(pstrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same caching pattern; the scalar result reaches ExecuteUnCompressedScalarCompleted
        ''' untyped.
        ''' </summary>
        Public Overloads Sub ExecuteUnCompressedScalarAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedScalarOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedScalarOperationCompleted = AddressOf Me.OnExecuteUnCompressedScalarOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedScalar", New Object() {pstrXML}, Me.ExecuteUnCompressedScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteUnCompressedScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedScalarCompleted(Me, New ExecuteUnCompressedScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Base64 byte-array input with an untyped Object result, combining the encoding of the
        ''' Compressed operations with the return shape of the UnCompressed scalar operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedScalar", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedScalar(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As Object
            Dim results() As Object = Me.Invoke("ExecuteCompressedScalar", New Object() {parrXML})
            ' Returned without conversion; the caller decides how to interpret the value.
            Return results(0)
        End Function
        
        Public Function BeginExecuteCompressedScalar(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedScalar", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedScalar(ByVal asyncResult As System.IAsyncResult) As Object
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
        
        Public Overloads Sub ExecuteCompressedScalarAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedScalarAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same pattern as the other Async methods, with its own cached callback.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedScalarAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedScalarOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedScalarOperationCompleted = AddressOf Me.OnExecuteCompressedScalarOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedScalar", New Object() {parrXML}, Me.ExecuteCompressedScalarOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCompressedScalarOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedScalarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedScalarCompleted(Me, New ExecuteCompressedScalarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the string parameter and expects a string response element; no XML parsing of the
        ''' returned text is done here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteUnCompressedXML", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteUnCompressedXML(ByVal pstrXML As String) As String
            Dim results() As Object = Me.Invoke("ExecuteUnCompressedXML", New Object() {pstrXML})
            ' CType on an Object that holds Nothing yields Nothing, so an empty response becomes
            ' Nothing, not an empty string.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginExecuteUnCompressedXML(ByVal pstrXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteUnCompressedXML", New Object() {pstrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteUnCompressedXML(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ExecuteUnCompressedXMLAsync(ByVal pstrXML As String)
            Me.ExecuteUnCompressedXMLAsync(pstrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern; the string result is read through
        ''' ExecuteUnCompressedXMLCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub ExecuteUnCompressedXMLAsync(ByVal pstrXML As String, ByVal userState As Object)
            If (Me.ExecuteUnCompressedXMLOperationCompleted Is Nothing) Then
                Me.ExecuteUnCompressedXMLOperationCompleted = AddressOf Me.OnExecuteUnCompressedXMLOperationCompleted
            End If
            Me.InvokeAsync("ExecuteUnCompressedXML", New Object() {pstrXML}, Me.ExecuteUnCompressedXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteUnCompressedXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteUnCompressedXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteUnCompressedXMLCompleted(Me, New ExecuteUnCompressedXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Byte array in and out, both carried as base64 text in the SOAP body.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/ExecuteCompressedXML", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteCompressedXML(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal parrXML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The byte array is wrapped in a one-element Object array, the same way as the other
            ' byte-array operations.
            Dim results() As Object = Me.Invoke("ExecuteCompressedXML", New Object() {parrXML})
            Return CType(results(0),Byte())
        End Function
        
        Public Function BeginExecuteCompressedXML(ByVal parrXML() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteCompressedXML", New Object() {parrXML}, callback, asyncState)
        End Function
        
        Public Function EndExecuteCompressedXML(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub ExecuteCompressedXMLAsync(ByVal parrXML() As Byte)
            Me.ExecuteCompressedXMLAsync(parrXML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Cached callback as in the other Async methods; the result bytes arrive through
        ''' ExecuteCompressedXMLCompleted.
        ''' </summary>
        Public Overloads Sub ExecuteCompressedXMLAsync(ByVal parrXML() As Byte, ByVal userState As Object)
            If (Me.ExecuteCompressedXMLOperationCompleted Is Nothing) Then
                Me.ExecuteCompressedXMLOperationCompleted = AddressOf Me.OnExecuteCompressedXMLOperationCompleted
            End If
            Me.InvokeAsync("ExecuteCompressedXML", New Object() {parrXML}, Me.ExecuteCompressedXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteCompressedXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteCompressedXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteCompressedXMLCompleted(Me, New ExecuteCompressedXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Parameterless operation whose response element is returned as an XmlNode rather than
        ''' mapped to a typed object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri@lorvivia.co.uk/Status", RequestNamespace:="http://tempuri@lorvivia.co.uk/", ResponseNamespace:="http://tempuri@lorvivia.co.uk/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Status() As System.Xml.XmlNode
            ' Zero-length argument array, because Status takes no parameters.
            Dim results() As Object = Me.Invoke("Status", New Object(-1) {})
            ' The node holds the response content as raw XML; the caller reads it with the XML
            ' DOM.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Function BeginStatus(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Status", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndStatus(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub StatusAsync()
            Me.StatusAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy-callback pattern; the node reaches StatusCompleted through
        ''' StatusCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub StatusAsync(ByVal userState As Object)
            If (Me.StatusOperationCompleted Is Nothing) Then
                Me.StatusOperationCompleted = AddressOf Me.OnStatusOperationCompleted
            End If
            Me.InvokeAsync("Status", New Object(-1) {}, Me.StatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises StatusCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.StatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent StatusCompleted(Me, New StatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending event-based call that was started with this userState. It has no
        ''' effect on a call that has already finished, and calls started with Begin are not
        ''' cancelled here.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL points at a web service on this machine; both the constructor and
        ''' the Url setter depend on it.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL returns False at once, which is why the constructor's first Url
            ' assignment never changes the credentials.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw UriFormatException
            ' instead of returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    
    ''' <summary>
    ''' Handler signature for UseCompressionCompleted; sender is the proxy that raised the event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub UseCompressionCompletedEventHandler(ByVal sender As Object, ByVal e As UseCompressionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class UseCompressionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The full results array from the call, kept as received; Result reads only its first
        ''' element.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the proxy's completion handler, can build
        ''' these args. The error, cancel flag and user state go to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result is the point where a failed or cancelled call surfaces as an exception.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping Error if the call failed, before results is
                ' touched.
                Me.RaiseExceptionIfNecessary
                ' Only reached on success, where the first element holds the returned value;
                ' Nothing converts to False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteUnCompressedDataSetCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteUnCompressedDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteUnCompressedDataSetCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteUnCompressedDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Checks for error or cancellation first, then casts the first element to DataSet; a
        ''' missing response yields Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteCompressedDataSetCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteCompressedDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCompressedDataSetCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteCompressedDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the decoded bytes from the response, the same array instance that is stored in
        ''' results, after the usual error and cancellation check.
        ''' </summary>
        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteUnCompressedScalarCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteUnCompressedScalarCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteUnCompressedScalarCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteUnCompressedScalarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Typed as Object because the operation's return value is untyped, so this adds only the
        ''' error and cancellation check.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast to Object changes nothing; the value is returned as deserialized.
                Return CType(Me.results(0),Object)
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteCompressedScalarCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteCompressedScalarCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCompressedScalarCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteCompressedScalarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Untyped like the synchronous ExecuteCompressedScalar; callers test the runtime type
        ''' themselves.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Object)
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteUnCompressedXMLCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteUnCompressedXMLCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteUnCompressedXMLCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteUnCompressedXMLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Casts the first element to String after the error and cancellation check; an empty
        ''' response gives Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for ExecuteCompressedXMLCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ExecuteCompressedXMLCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteCompressedXMLCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ExecuteCompressedXMLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same shape as the compressed DataSet result: raw bytes from the base64 response, after
        ''' the error and cancellation check.
        ''' </summary>
        Public ReadOnly Property Result() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class    
    ''' <summary>
    ''' Handler signature for StatusCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub StatusCompletedEventHandler(ByVal sender As Object, ByVal e As StatusCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class StatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the response XML as a node, matching what the synchronous Status returns.
        ''' </summary>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast fails with InvalidCastException only if the first element is something
                ' other than an XmlNode or Nothing.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
