' A client proxy for a remote SOAP service. Each operation packs its arguments into an object
' array and passes that array, with the operation's name, to the SoapHttpClientProtocol base,
' which serializes a wrapped document/literal request, posts it to Url and hands back the response
' values. Every operation comes as a blocking call plus two Async overloads. The Async path caches
' one SendOrPostCallback per operation, and that callback turns the base's
' InvokeCompletedEventArgs into the operation's own Completed event. Url and UseDefaultCredentials
' are shadowed so that default credentials, switched on only for a localhost endpoint on port 1024
' or above, are switched off again when the endpoint moves elsewhere.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TALVITRAWebService
    
    ''' <summary>
    ''' The binding name links this class to the ServiceSoap binding of the service description. Its
    ''' namespace must agree with the RequestNamespace and ResponseNamespace of every operation
    ''' below, because the wrapped request and response elements are written and read in that
    ''' namespace. DebuggerStepThrough makes the debugger step over these members rather than into
    ''' them. DesignerCategory "code" keeps the designer from treating this component subclass as a
    ''' visual design surface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://JalviNix/TALVITRAWebService/")>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each ...OperationCompleted field holds the SendOrPostCallback given to InvokeAsync for
        ''' one operation. It starts as Nothing and is filled on the first Async call of that
        ''' operation, so later calls reuse the same delegate instead of building a new one. A field
        ''' that is still Nothing only means that operation has not yet been called asynchronously
        ''' on this instance.
        ''' </summary>
        Private SetNodeDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeData3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeData1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetServiceStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetCPUStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogFilesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetAlarmStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeStatus1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeStatus3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeStatus2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeSettings1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeSettings3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetNodeSettings4OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSMSCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateSMSCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetSiteSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetSMSRecipientsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' ResetDatabase, GetActiveSiteIDList, IsServerBusy and DeleteCommand take no arguments, so
        ''' the calls that use these callbacks carry an empty argument array.
        ''' </summary>
        Private ResetDatabaseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadFileOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The callback for DownloadFile, like the one for SetDiagnosticData, raises a plain
        ''' AsyncCompletedEventArgs with no Results, because neither operation returns a value.
        ''' </summary>
        Private DownloadFileOperationCompleted As System.Threading.SendOrPostCallback
        
        Private BrowseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RequestSiteDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RequestSiteDataForSiteIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RequestSiteData_NodeStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetActiveSiteIDListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsServerBusyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeleteCommandOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetDiagnosticDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetDiagnosticData3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetDiagnosticData1OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether the current UseDefaultCredentials value counts as the caller's choice.
        ''' It becomes True after any assignment through the shadowed UseDefaultCredentials
        ''' property, and after construction with a non-local Url. It is False only when the
        ''' constructor itself switched credentials on for a local Url. The Url setter reads it to
        ''' decide whether it may switch those credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Points the proxy at its fixed endpoint, then derives the initial credential state from
        ''' that endpoint. The credential state is settled before the constructor returns, so
        ''' nothing else needs to be called first.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowed Url property, so the setter's credential
            ' rule runs even here. The address names no port, so System.Uri reports the http
            ' default of 80, which is below 1024. The local test on the next line is therefore
            ' False and the Else branch runs.
            Me.Url = "http://www.talvitra-host.example/TALVITRAWebService/service.asmx"
            ' The local case applies only to a localhost host on port 1024 or higher; see
            ' IsLocalFileSystemWebService.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This line goes through the shadowed setter, which sets
                ' useDefaultCredentialsSetExplicitly to True as a side effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above. Otherwise the flag would stay True, and a
                ' later move to a remote Url would keep sending the process's default credentials,
                ' because the Url setter only drops credentials that are not marked explicit.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint, the credentials stay at the base default and are
                ' marked explicit. This field is set to False only in the constructor's local
                ' branch, so for such an instance the Url setter never alters the credential
                ' setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Url is shadowed so that every assignment, including the constructor's, passes through
        ''' the credential rule below. Shadows hides the base member rather than overriding it, so
        ''' code holding this object typed as SoapHttpClientProtocol or one of its bases reaches the
        ''' base Url directly and skips the rule.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three tests must hold: the old address is local, the credentials were
                ' switched on by the constructor and not by a caller, and the new address is not
                ' local. With a local address in the constructor, such as localhost on port 8080,
                ' a later move to a remote host gives True, True, True and drops the credentials.
                ' A move to localhost on port 9000 fails the third test and keeps them. Because
                ' AndAlso short-circuits, value is parsed only when the first two tests pass.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes MyBase directly, so useDefaultCredentialsSetExplicitly stays
                    ' False. Going through the shadowed property would mark this automatic change
                    ' as the caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the test, because the test has to read the
                ' previous address from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' UseDefaultCredentials is shadowed so that any caller assignment, True or False, is
        ''' recorded as explicit. From then on the Url setter leaves the credential setting alone,
        ''' whatever addresses follow.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once this flag is True, nothing in this class sets it back to False.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event is raised by the matching On...OperationCompleted method when an
        ''' Async call ends, whether it succeeded, failed or was cancelled. The base class posts
        ''' that callback through the AsyncOperation it creates for the call. Handlers therefore run
        ''' on the synchronization context that was current when the Async method was called, for
        ''' example the UI thread of a forms application.
        ''' </summary>
        Public Event SetNodeDataCompleted As SetNodeDataCompletedEventHandler
        
        Public Event SetNodeData3Completed As SetNodeData3CompletedEventHandler
        
        Public Event SetNodeData1Completed As SetNodeData1CompletedEventHandler
        
        Public Event SetServiceStatusCompleted As SetServiceStatusCompletedEventHandler
        
        Public Event SetCPUStatusCompleted As SetCPUStatusCompletedEventHandler
        
        Public Event LogFilesCompleted As LogFilesCompletedEventHandler
        
        Public Event SetAlarmStatusCompleted As SetAlarmStatusCompletedEventHandler
        
        Public Event SetNodeStatusCompleted As SetNodeStatusCompletedEventHandler
        
        Public Event SetNodeStatus1Completed As SetNodeStatus1CompletedEventHandler
        
        Public Event SetNodeStatus3Completed As SetNodeStatus3CompletedEventHandler
        
        Public Event SetNodeStatus2Completed As SetNodeStatus2CompletedEventHandler
        
        Public Event SetNodeSettingsCompleted As SetNodeSettingsCompletedEventHandler
        
        Public Event SetNodeSettings1Completed As SetNodeSettings1CompletedEventHandler
        
        Public Event SetNodeSettings3Completed As SetNodeSettings3CompletedEventHandler
        
        Public Event SetNodeSettings4Completed As SetNodeSettings4CompletedEventHandler
        
        Public Event GetCommandCompleted As GetCommandCompletedEventHandler
        
        Public Event GetSMSCommandCompleted As GetSMSCommandCompletedEventHandler
        
        Public Event UpdateSMSCommandCompleted As UpdateSMSCommandCompletedEventHandler
        
        Public Event UpdateCommandCompleted As UpdateCommandCompletedEventHandler
        
        Public Event SetSiteSettingsCompleted As SetSiteSettingsCompletedEventHandler
        
        Public Event SetSMSRecipientsCompleted As SetSMSRecipientsCompletedEventHandler
        
        Public Event ResetDatabaseCompleted As ResetDatabaseCompletedEventHandler
        
        Public Event UploadFileCompleted As UploadFileCompletedEventHandler
        
        ''' <summary>
        ''' DownloadFileCompleted carries only error, cancellation and user state, because the
        ''' DownloadFile operation returns nothing.
        ''' </summary>
        Public Event DownloadFileCompleted As DownloadFileCompletedEventHandler
        
        Public Event BrowseCompleted As BrowseCompletedEventHandler
        
        Public Event RequestSiteDataCompleted As RequestSiteDataCompletedEventHandler
        
        Public Event RequestSiteDataForSiteIDCompleted As RequestSiteDataForSiteIDCompletedEventHandler
        
        Public Event RequestSiteData_NodeStatusCompleted As RequestSiteData_NodeStatusCompletedEventHandler
        
        Public Event GetActiveSiteIDListCompleted As GetActiveSiteIDListCompletedEventHandler
        
        Public Event IsServerBusyCompleted As IsServerBusyCompletedEventHandler
        
        Public Event DeleteCommandCompleted As DeleteCommandCompletedEventHandler
        
        ''' <summary>
        ''' SetDiagnosticDataCompleted is the other event raised with a bare
        ''' AsyncCompletedEventArgs, again because its operation is a Sub.
        ''' </summary>
        Public Event SetDiagnosticDataCompleted As SetDiagnosticDataCompletedEventHandler
        
        Public Event SetDiagnosticData3Completed As SetDiagnosticData3CompletedEventHandler
        
        Public Event SetDiagnosticData1Completed As SetDiagnosticData1CompletedEventHandler
        
        ''' <summary>
        ''' The first attribute argument is the SOAPAction header value. Literal use with the
        ''' Wrapped style means the request body is one element named SetNodeData in the service
        ''' namespace, with SiteID and Data as child elements in the order they are declared here.
        ''' The response element is read back the same way, and the Integer it carries is returned
        ''' without any interpretation in this class.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeData", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeData(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Invoke finds this method's serialization metadata by the name string, so the string
            ' must equal the method's own name. The array must list the arguments in declaration
            ' order. The call blocks until the response arrives. A SOAP fault surfaces as a
            ' SoapException and a transport failure as a WebException, and both are thrown to the
            ' caller.
            Dim results() As Object = Me.Invoke("SetNodeData", New Object() {SiteID, Data})
            ' Index 0 of the results array holds the return value; ByRef parameters would follow
            ' it, and this operation has none. CType unboxes the Integer and would throw
            ' InvalidCastException if the response had been deserialized to another type.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' This convenience overload forwards with userState set to Nothing. The caller then has no
        ''' per-call token to tell concurrent SetNodeData completions apart in the event handler.
        ''' </summary>
        Public Overloads Sub SetNodeDataAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetNodeDataAsync(SiteID, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking and returns at once. userState comes back unchanged as
        ''' UserState in the completion event, and it is the key CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub SetNodeDataAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            ' The delegate is created on the first asynchronous SetNodeData call and reused after
            ' that. It is bound to this instance, so completions always report back through this
            ' object's events.
            If (Me.SetNodeDataOperationCompleted Is Nothing) Then
                Me.SetNodeDataOperationCompleted = AddressOf Me.OnSetNodeDataOperationCompleted
            End If
            ' The base serializes and sends the request and later invokes the cached callback with
            ' an InvokeCompletedEventArgs. Any exception from the exchange is carried in that
            ' object's Error rather than thrown from this method.
            Me.InvokeAsync("SetNodeData", New Object() {SiteID, Data}, Me.SetNodeDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This completion callback receives as arg the InvokeCompletedEventArgs that InvokeAsync
        ''' built for one SetNodeData call.
        ''' </summary>
        Private Sub OnSetNodeDataOperationCompleted(ByVal arg As Object)
            ' SetNodeDataCompletedEvent is the hidden delegate field Visual Basic creates for the
            ' SetNodeDataCompleted event. It is Nothing when no handler is attached, and in that
            ' case the outcome of the call is dropped without building any event arguments.
            If (Not (Me.SetNodeDataCompletedEvent) Is Nothing) Then
                ' The cast relies on the base passing its own InvokeCompletedEventArgs as the
                ' callback state. Any other object here would raise InvalidCastException on the
                ' synchronization context.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged. The
                ' Integer reply sits at Results index 0, as in the blocking call.
                RaiseEvent SetNodeDataCompleted(Me, New SetNodeDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' In this three-argument form, ServerCmd travels between SiteID and Data. The wrapped
        ''' element is named SetNodeData3, so the service sees a distinct operation, not an overload
        ''' of SetNodeData, and the reply is a separate Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeData3", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeData3(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String) As Integer
            ' The array order SiteID, ServerCmd, Data must follow the parameter list. Both strings
            ' would still serialize if swapped, but each value would land under the other's
            ' element name.
            Dim results() As Object = Me.Invoke("SetNodeData3", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeData3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String)
            Me.SetNodeData3Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' This follows the same pattern as SetNodeDataAsync but with its own cached callback and
        ''' event, so completions of SetNodeData and SetNodeData3 never reach each other's handlers.
        ''' </summary>
        Public Overloads Sub SetNodeData3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeData3OperationCompleted Is Nothing) Then
                Me.SetNodeData3OperationCompleted = AddressOf Me.OnSetNodeData3OperationCompleted
            End If
            Me.InvokeAsync("SetNodeData3", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeData3OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeData3OperationCompleted(ByVal arg As Object)
            ' SetNodeData3CompletedEvent is Nothing until a handler is attached; without one, the
            ' completed call raises nothing.
            If (Not (Me.SetNodeData3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeData3Completed(Me, New SetNodeData3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Here Data is a byte array. The base64Binary data type makes the serializer write it as
        ''' base64 text inside the Data element, so every 3 bytes become 4 characters; for example,
        ''' 300 bytes travel as 400 characters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeData1", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeData1(ByVal SiteID As Integer, ByVal ServerCmd As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Data() As Byte) As Integer
            ' The byte array goes into the argument array like any other value, and the base64
            ' conversion happens only during serialization inside Invoke.
            Dim results() As Object = Me.Invoke("SetNodeData1", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeData1Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte)
            Me.SetNodeData1Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' There is no base64Binary attribute on this overload; the encoding comes from the
        ''' attribute on SetNodeData1, whose metadata InvokeAsync looks up by the operation name.
        ''' </summary>
        Public Overloads Sub SetNodeData1Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte, ByVal userState As Object)
            If (Me.SetNodeData1OperationCompleted Is Nothing) Then
                Me.SetNodeData1OperationCompleted = AddressOf Me.OnSetNodeData1OperationCompleted
            End If
            Me.InvokeAsync("SetNodeData1", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeData1OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeData1OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeData1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeData1Completed(Me, New SetNodeData1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetServiceStatus has the same two-argument shape and Integer reply as SetNodeData; only
        ''' the operation name and SOAPAction differ. If the service renames the operation, the
        ''' attribute, the Invoke name string and the InvokeAsync name string must all change
        ''' together.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetServiceStatus", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetServiceStatus(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Sending requires SiteID to be a valid Integer at the call site; this class does no
            ' range check, so zero or negative values are sent as given.
            Dim results() As Object = Me.Invoke("SetServiceStatus", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetServiceStatusAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetServiceStatusAsync(SiteID, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' InvokeAsync takes the same operation name as the blocking call, so both paths share one
        ''' set of serialization metadata.
        ''' </summary>
        Public Overloads Sub SetServiceStatusAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetServiceStatusOperationCompleted Is Nothing) Then
                Me.SetServiceStatusOperationCompleted = AddressOf Me.OnSetServiceStatusOperationCompleted
            End If
            Me.InvokeAsync("SetServiceStatus", New Object() {SiteID, Data}, Me.SetServiceStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetServiceStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetServiceStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetServiceStatusCompleted(Me, New SetServiceStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the Integer-returning setters above, SetCPUStatus returns a String. The proxy
        ''' hands it back untouched and does no parsing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetCPUStatus", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetCPUStatus(ByVal SiteID As Integer, ByVal Data As String) As String
            Dim results() As Object = Me.Invoke("SetCPUStatus", New Object() {SiteID, Data})
            ' A CType from Object to String on a string value is a plain reference conversion, so
            ' nothing is parsed or reformatted here.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub SetCPUStatusAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetCPUStatusAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetCPUStatusAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetCPUStatusOperationCompleted Is Nothing) Then
                Me.SetCPUStatusOperationCompleted = AddressOf Me.OnSetCPUStatusOperationCompleted
            End If
            Me.InvokeAsync("SetCPUStatus", New Object() {SiteID, Data}, Me.SetCPUStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' String results reach the handler inside Results exactly as the blocking call would
        ''' return them.
        ''' </summary>
        Private Sub OnSetCPUStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetCPUStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetCPUStatusCompleted(Me, New SetCPUStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' LogFiles also takes a site and a string and returns a String, sent under its own
        ''' SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/LogFiles", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LogFiles(ByVal SiteID As Integer, ByVal Data As String) As String
            ' The LogFiles name string must match the method name for Invoke to resolve its
            ' serialization metadata.
            Dim results() As Object = Me.Invoke("LogFiles", New Object() {SiteID, Data})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub LogFilesAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.LogFilesAsync(SiteID, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback field for LogFiles is separate from every other operation's, so a LogFiles
        ''' completion raises only LogFilesCompleted.
        ''' </summary>
        Public Overloads Sub LogFilesAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.LogFilesOperationCompleted Is Nothing) Then
                Me.LogFilesOperationCompleted = AddressOf Me.OnLogFilesOperationCompleted
            End If
            Me.InvokeAsync("LogFiles", New Object() {SiteID, Data}, Me.LogFilesOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogFilesOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogFilesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogFilesCompleted(Me, New LogFilesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetAlarmStatus follows the String-returning shape of SetCPUStatus and LogFiles rather
        ''' than the Integer shape of the node setters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetAlarmStatus", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetAlarmStatus(ByVal SiteID As Integer, ByVal Data As String) As String
            Dim results() As Object = Me.Invoke("SetAlarmStatus", New Object() {SiteID, Data})
            ' The reply is passed through as text; any meaning carried in it is left to the
            ' caller.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub SetAlarmStatusAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetAlarmStatusAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetAlarmStatusAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetAlarmStatusOperationCompleted Is Nothing) Then
                Me.SetAlarmStatusOperationCompleted = AddressOf Me.OnSetAlarmStatusOperationCompleted
            End If
            Me.InvokeAsync("SetAlarmStatus", New Object() {SiteID, Data}, Me.SetAlarmStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetAlarmStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetAlarmStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetAlarmStatusCompleted(Me, New SetAlarmStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeStatus is a two-argument operation with an Integer reply, sent as its own
        ''' SetNodeStatus element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeStatus", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeStatus(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Like every blocking call here, this holds the calling thread until the response
            ' arrives or the base's Timeout expires.
            Dim results() As Object = Me.Invoke("SetNodeStatus", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeStatusAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetNodeStatusAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeStatusAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeStatusOperationCompleted Is Nothing) Then
                Me.SetNodeStatusOperationCompleted = AddressOf Me.OnSetNodeStatusOperationCompleted
            End If
            Me.InvokeAsync("SetNodeStatus", New Object() {SiteID, Data}, Me.SetNodeStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeStatusCompleted(Me, New SetNodeStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeStatus1 has the same parameters as SetNodeStatus but a different element name and
        ''' SOAPAction, so the two reach different service operations even though the argument
        ''' arrays are identical.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeStatus1", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeStatus1(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Only the name string separates this request from SetNodeStatus on the wire.
            Dim results() As Object = Me.Invoke("SetNodeStatus1", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeStatus1Async(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetNodeStatus1Async(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeStatus1Async(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeStatus1OperationCompleted Is Nothing) Then
                Me.SetNodeStatus1OperationCompleted = AddressOf Me.OnSetNodeStatus1OperationCompleted
            End If
            Me.InvokeAsync("SetNodeStatus1", New Object() {SiteID, Data}, Me.SetNodeStatus1OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeStatus1OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeStatus1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeStatus1Completed(Me, New SetNodeStatus1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeStatus3 follows the three-argument pattern of SetNodeData3, with ServerCmd as the
        ''' second child element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeStatus3", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeStatus3(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String) As Integer
            ' Argument order here must be SiteID, ServerCmd, Data.
            Dim results() As Object = Me.Invoke("SetNodeStatus3", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeStatus3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String)
            Me.SetNodeStatus3Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeStatus3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeStatus3OperationCompleted Is Nothing) Then
                Me.SetNodeStatus3OperationCompleted = AddressOf Me.OnSetNodeStatus3OperationCompleted
            End If
            Me.InvokeAsync("SetNodeStatus3", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeStatus3OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeStatus3OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeStatus3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeStatus3Completed(Me, New SetNodeStatus3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeStatus2 sends a base64-encoded byte array, mirroring SetNodeData1. An empty array
        ''' still produces a Data element with empty text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeStatus2", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeStatus2(ByVal SiteID As Integer, ByVal ServerCmd As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Data() As Byte) As Integer
            ' The array holds SiteID, ServerCmd and the raw bytes, in that order; the encoding is
            ' applied by the serializer, not here.
            Dim results() As Object = Me.Invoke("SetNodeStatus2", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeStatus2Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte)
            Me.SetNodeStatus2Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeStatus2Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte, ByVal userState As Object)
            If (Me.SetNodeStatus2OperationCompleted Is Nothing) Then
                Me.SetNodeStatus2OperationCompleted = AddressOf Me.OnSetNodeStatus2OperationCompleted
            End If
            Me.InvokeAsync("SetNodeStatus2", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeStatus2OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeStatus2OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeStatus2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeStatus2Completed(Me, New SetNodeStatus2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeSettings is a two-argument Integer operation of the same shape as SetNodeStatus.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeSettings", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeSettings(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' The integer returned is whatever the response element holds; no success test is
            ' applied here.
            Dim results() As Object = Me.Invoke("SetNodeSettings", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeSettingsAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetNodeSettingsAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeSettingsAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeSettingsOperationCompleted Is Nothing) Then
                Me.SetNodeSettingsOperationCompleted = AddressOf Me.OnSetNodeSettingsOperationCompleted
            End If
            Me.InvokeAsync("SetNodeSettings", New Object() {SiteID, Data}, Me.SetNodeSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeSettingsCompleted(Me, New SetNodeSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeSettings1 differs from SetNodeSettings only by name and SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeSettings1", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeSettings1(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' The name string is what Invoke uses to pick the serialization metadata.
            Dim results() As Object = Me.Invoke("SetNodeSettings1", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeSettings1Async(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetNodeSettings1Async(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeSettings1Async(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeSettings1OperationCompleted Is Nothing) Then
                Me.SetNodeSettings1OperationCompleted = AddressOf Me.OnSetNodeSettings1OperationCompleted
            End If
            Me.InvokeAsync("SetNodeSettings1", New Object() {SiteID, Data}, Me.SetNodeSettings1OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeSettings1OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeSettings1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeSettings1Completed(Me, New SetNodeSettings1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeSettings3 is the three-argument form with ServerCmd between SiteID and Data.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeSettings3", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeSettings3(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String) As Integer
            Dim results() As Object = Me.Invoke("SetNodeSettings3", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeSettings3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String)
            Me.SetNodeSettings3Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeSettings3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeSettings3OperationCompleted Is Nothing) Then
                Me.SetNodeSettings3OperationCompleted = AddressOf Me.OnSetNodeSettings3OperationCompleted
            End If
            Me.InvokeAsync("SetNodeSettings3", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeSettings3OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeSettings3OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeSettings3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeSettings3Completed(Me, New SetNodeSettings3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetNodeSettings4 has the same parameters as SetNodeSettings3 but is a separate operation
        ''' with its own name, SOAPAction, callback field and event.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetNodeSettings4", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetNodeSettings4(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String) As Integer
            ' Swapping this name with SetNodeSettings3 would send the request to the other service
            ' operation without any local error.
            Dim results() As Object = Me.Invoke("SetNodeSettings4", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetNodeSettings4Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String)
            Me.SetNodeSettings4Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetNodeSettings4Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data As String, ByVal userState As Object)
            If (Me.SetNodeSettings4OperationCompleted Is Nothing) Then
                Me.SetNodeSettings4OperationCompleted = AddressOf Me.OnSetNodeSettings4OperationCompleted
            End If
            Me.InvokeAsync("SetNodeSettings4", New Object() {SiteID, ServerCmd, Data}, Me.SetNodeSettings4OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetNodeSettings4OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetNodeSettings4CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetNodeSettings4Completed(Me, New SetNodeSettings4CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetCommand sends a site and a string and returns a String reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/GetCommand", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCommand(ByVal SiteID As Integer, ByVal Data As String) As String
            ' The blocking call returns only after the reply is deserialized, so a caller polling
            ' in a loop waits one full round trip per call.
            Dim results() As Object = Me.Invoke("GetCommand", New Object() {SiteID, Data})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetCommandAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.GetCommandAsync(SiteID, Data, Nothing)
        End Sub
        
        ''' <summary>
        ''' Overlapping Async calls to GetCommand are allowed; userState is how a handler tells
        ''' their completions apart.
        ''' </summary>
        Public Overloads Sub GetCommandAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.GetCommandOperationCompleted Is Nothing) Then
                Me.GetCommandOperationCompleted = AddressOf Me.OnGetCommandOperationCompleted
            End If
            Me.InvokeAsync("GetCommand", New Object() {SiteID, Data}, Me.GetCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCommandCompleted(Me, New GetCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetSMSCommand has the same String-returning shape as GetCommand under a different
        ''' operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/GetSMSCommand", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSMSCommand(ByVal SiteID As Integer, ByVal Data As String) As String
            ' The result is index 0 of the response values, cast to String.
            Dim results() As Object = Me.Invoke("GetSMSCommand", New Object() {SiteID, Data})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetSMSCommandAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.GetSMSCommandAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub GetSMSCommandAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.GetSMSCommandOperationCompleted Is Nothing) Then
                Me.GetSMSCommandOperationCompleted = AddressOf Me.OnGetSMSCommandOperationCompleted
            End If
            Me.InvokeAsync("GetSMSCommand", New Object() {SiteID, Data}, Me.GetSMSCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSMSCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSMSCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSMSCommandCompleted(Me, New GetSMSCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UpdateSMSCommand returns an Integer rather than the String its Get counterpart returns.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/UpdateSMSCommand", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateSMSCommand(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Arguments are sent in SiteID, Data order.
            Dim results() As Object = Me.Invoke("UpdateSMSCommand", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub UpdateSMSCommandAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.UpdateSMSCommandAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub UpdateSMSCommandAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.UpdateSMSCommandOperationCompleted Is Nothing) Then
                Me.UpdateSMSCommandOperationCompleted = AddressOf Me.OnUpdateSMSCommandOperationCompleted
            End If
            Me.InvokeAsync("UpdateSMSCommand", New Object() {SiteID, Data}, Me.UpdateSMSCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateSMSCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateSMSCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateSMSCommandCompleted(Me, New UpdateSMSCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UpdateCommand is the Integer-returning counterpart to GetCommand, with the same two
        ''' parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/UpdateCommand", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCommand(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' The Integer comes straight from the response element, and no value is treated
            ' specially here.
            Dim results() As Object = Me.Invoke("UpdateCommand", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub UpdateCommandAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.UpdateCommandAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub UpdateCommandAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.UpdateCommandOperationCompleted Is Nothing) Then
                Me.UpdateCommandOperationCompleted = AddressOf Me.OnUpdateCommandOperationCompleted
            End If
            Me.InvokeAsync("UpdateCommand", New Object() {SiteID, Data}, Me.UpdateCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCommandCompleted(Me, New UpdateCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetSiteSettings is a two-argument Integer operation keyed by SiteID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetSiteSettings", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetSiteSettings(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Data goes as a single string element; any structure inside it is not examined by
            ' this class.
            Dim results() As Object = Me.Invoke("SetSiteSettings", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetSiteSettingsAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetSiteSettingsAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetSiteSettingsAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetSiteSettingsOperationCompleted Is Nothing) Then
                Me.SetSiteSettingsOperationCompleted = AddressOf Me.OnSetSiteSettingsOperationCompleted
            End If
            Me.InvokeAsync("SetSiteSettings", New Object() {SiteID, Data}, Me.SetSiteSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetSiteSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetSiteSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetSiteSettingsCompleted(Me, New SetSiteSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetSMSRecipients is a two-argument Integer operation; the recipient data travels as one
        ''' string element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetSMSRecipients", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetSMSRecipients(ByVal SiteID As Integer, ByVal Data As String) As Integer
            ' Nothing is split or validated here; the string is serialized as given.
            Dim results() As Object = Me.Invoke("SetSMSRecipients", New Object() {SiteID, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetSMSRecipientsAsync(ByVal SiteID As Integer, ByVal Data As String)
            Me.SetSMSRecipientsAsync(SiteID, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetSMSRecipientsAsync(ByVal SiteID As Integer, ByVal Data As String, ByVal userState As Object)
            If (Me.SetSMSRecipientsOperationCompleted Is Nothing) Then
                Me.SetSMSRecipientsOperationCompleted = AddressOf Me.OnSetSMSRecipientsOperationCompleted
            End If
            Me.InvokeAsync("SetSMSRecipients", New Object() {SiteID, Data}, Me.SetSMSRecipientsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetSMSRecipientsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetSMSRecipientsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetSMSRecipientsCompleted(Me, New SetSMSRecipientsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ResetDatabase takes no arguments, so the wrapped request element is empty apart from its
        ''' name. It returns an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/ResetDatabase", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ResetDatabase() As Integer
            ' New Object(-1) {} is a zero-length array, because Visual Basic array bounds are
            ' upper bounds: -1 gives length 0, matching the empty parameter list. New Object(0) {}
            ' would instead hold one Nothing element.
            Dim results() As Object = Me.Invoke("ResetDatabase", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub ResetDatabaseAsync()
            Me.ResetDatabaseAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' With no arguments, only userState can tell overlapping ResetDatabase calls apart in the
        ''' completion handler.
        ''' </summary>
        Public Overloads Sub ResetDatabaseAsync(ByVal userState As Object)
            If (Me.ResetDatabaseOperationCompleted Is Nothing) Then
                Me.ResetDatabaseOperationCompleted = AddressOf Me.OnResetDatabaseOperationCompleted
            End If
            ' The same empty argument array is sent as in the blocking call.
            Me.InvokeAsync("ResetDatabase", New Object(-1) {}, Me.ResetDatabaseOperationCompleted, userState)
        End Sub
        
        Private Sub OnResetDatabaseOperationCompleted(ByVal arg As Object)
            If (Not (Me.ResetDatabaseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ResetDatabaseCompleted(Me, New ResetDatabaseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UploadFile sends a file path string and the file bytes as base64 text, and returns a
        ''' Boolean. The whole byte array is encoded into one request, so the request grows with the
        ''' file at about 4 characters per 3 bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/UploadFile", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadFile(ByVal FilePath As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Data() As Byte) As Boolean
            Dim results() As Object = Me.Invoke("UploadFile", New Object() {FilePath, Data})
            ' The Boolean reply is unboxed from index 0; a reply of another type would raise
            ' InvalidCastException.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub UploadFileAsync(ByVal FilePath As String, ByVal Data() As Byte)
            Me.UploadFileAsync(FilePath, Data, Nothing)
        End Sub
        
        Public Overloads Sub UploadFileAsync(ByVal FilePath As String, ByVal Data() As Byte, ByVal userState As Object)
            If (Me.UploadFileOperationCompleted Is Nothing) Then
                Me.UploadFileOperationCompleted = AddressOf Me.OnUploadFileOperationCompleted
            End If
            ' FilePath comes first in the array and Data second, following the declaration.
            Me.InvokeAsync("UploadFile", New Object() {FilePath, Data}, Me.UploadFileOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadFileOperationCompleted(ByVal arg As Object)
            If (Not (Me.UploadFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UploadFileCompleted(Me, New UploadFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' DownloadFile is a Sub: it sends an array of FileInformation and a SiteID typed here as
        ''' String, unlike the Integer SiteID of the other operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/DownloadFile", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub DownloadFile(ByVal Files() As FileInformation, ByVal SiteID As String)
            ' The results array from Invoke is discarded because the operation has no return
            ' value. The call still blocks for the response, and a fault still throws.
            Me.Invoke("DownloadFile", New Object() {Files, SiteID})
        End Sub
        
        Public Overloads Sub DownloadFileAsync(ByVal Files() As FileInformation, ByVal SiteID As String)
            Me.DownloadFileAsync(Files, SiteID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The argument order is Files, then SiteID, the reverse of the SiteID-first order used
        ''' elsewhere.
        ''' </summary>
        Public Overloads Sub DownloadFileAsync(ByVal Files() As FileInformation, ByVal SiteID As String, ByVal userState As Object)
            If (Me.DownloadFileOperationCompleted Is Nothing) Then
                Me.DownloadFileOperationCompleted = AddressOf Me.OnDownloadFileOperationCompleted
            End If
            Me.InvokeAsync("DownloadFile", New Object() {Files, SiteID}, Me.DownloadFileOperationCompleted, userState)
        End Sub
        
        Private Sub OnDownloadFileOperationCompleted(ByVal arg As Object)
            If (Not (Me.DownloadFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Only Error, Cancelled and UserState are forwarded, because a Sub operation
                ' yields no Results to wrap.
                RaiseEvent DownloadFileCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Browse sends a path and a FileExtensions value and returns an array of FileInformation.
        ''' XmlSerializer writes the enum argument as its member name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/Browse", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Browse(ByVal FilePath As String, ByVal FileExtension As FileExtensions) As FileInformation()
            Dim results() As Object = Me.Invoke("Browse", New Object() {FilePath, FileExtension})
            ' The reply is cast to a FileInformation array as a whole; the elements are not copied
            ' or checked here.
            Return CType(results(0),FileInformation())
        End Function
        
        Public Overloads Sub BrowseAsync(ByVal FilePath As String, ByVal FileExtension As FileExtensions)
            Me.BrowseAsync(FilePath, FileExtension, Nothing)
        End Sub
        
        ''' <summary>
        ''' The enum argument is boxed into the object array; serialization converts it to text
        ''' later.
        ''' </summary>
        Public Overloads Sub BrowseAsync(ByVal FilePath As String, ByVal FileExtension As FileExtensions, ByVal userState As Object)
            If (Me.BrowseOperationCompleted Is Nothing) Then
                Me.BrowseOperationCompleted = AddressOf Me.OnBrowseOperationCompleted
            End If
            Me.InvokeAsync("Browse", New Object() {FilePath, FileExtension}, Me.BrowseOperationCompleted, userState)
        End Sub
        
        Private Sub OnBrowseOperationCompleted(ByVal arg As Object)
            If (Not (Me.BrowseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent BrowseCompleted(Me, New BrowseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' RequestSiteData sends two date-time values as plain strings. This class does no parsing,
        ''' formatting or ordering check, so the text goes exactly as supplied.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/RequestSiteData", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RequestSiteData(ByVal StartDateTime As String, ByVal EndDateTime As String) As Integer
            ' StartDateTime must come before EndDateTime in the array to land in the right
            ' elements.
            Dim results() As Object = Me.Invoke("RequestSiteData", New Object() {StartDateTime, EndDateTime})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub RequestSiteDataAsync(ByVal StartDateTime As String, ByVal EndDateTime As String)
            Me.RequestSiteDataAsync(StartDateTime, EndDateTime, Nothing)
        End Sub
        
        Public Overloads Sub RequestSiteDataAsync(ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal userState As Object)
            If (Me.RequestSiteDataOperationCompleted Is Nothing) Then
                Me.RequestSiteDataOperationCompleted = AddressOf Me.OnRequestSiteDataOperationCompleted
            End If
            Me.InvokeAsync("RequestSiteData", New Object() {StartDateTime, EndDateTime}, Me.RequestSiteDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestSiteDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.RequestSiteDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RequestSiteDataCompleted(Me, New RequestSiteDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' RequestSiteDataForSiteID puts SiteID third and adds a DataType string fourth, so its
        ''' argument order differs from the SiteID-first operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/RequestSiteDataForSiteID", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RequestSiteDataForSiteID(ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal SiteID As Integer, ByVal DataType As String) As Integer
            ' The array order StartDateTime, EndDateTime, SiteID, DataType must match the
            ' declaration.
            Dim results() As Object = Me.Invoke("RequestSiteDataForSiteID", New Object() {StartDateTime, EndDateTime, SiteID, DataType})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub RequestSiteDataForSiteIDAsync(ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal SiteID As Integer, ByVal DataType As String)
            Me.RequestSiteDataForSiteIDAsync(StartDateTime, EndDateTime, SiteID, DataType, Nothing)
        End Sub
        
        ''' <summary>
        ''' All four values, plus userState, are carried through to InvokeAsync unchanged.
        ''' </summary>
        Public Overloads Sub RequestSiteDataForSiteIDAsync(ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal SiteID As Integer, ByVal DataType As String, ByVal userState As Object)
            If (Me.RequestSiteDataForSiteIDOperationCompleted Is Nothing) Then
                Me.RequestSiteDataForSiteIDOperationCompleted = AddressOf Me.OnRequestSiteDataForSiteIDOperationCompleted
            End If
            Me.InvokeAsync("RequestSiteDataForSiteID", New Object() {StartDateTime, EndDateTime, SiteID, DataType}, Me.RequestSiteDataForSiteIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestSiteDataForSiteIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.RequestSiteDataForSiteIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RequestSiteDataForSiteIDCompleted(Me, New RequestSiteDataForSiteIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' RequestSiteData_NodeStatus: the underscore is part of the operation and element name, so
        ''' it must appear in the attribute and both name strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/RequestSiteData_NodeStatus", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RequestSiteData_NodeStatus(ByVal StartDateTime As String, ByVal EndDateTime As String) As Integer
            ' The two date strings are sent as given, as in RequestSiteData.
            Dim results() As Object = Me.Invoke("RequestSiteData_NodeStatus", New Object() {StartDateTime, EndDateTime})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub RequestSiteData_NodeStatusAsync(ByVal StartDateTime As String, ByVal EndDateTime As String)
            Me.RequestSiteData_NodeStatusAsync(StartDateTime, EndDateTime, Nothing)
        End Sub
        
        Public Overloads Sub RequestSiteData_NodeStatusAsync(ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal userState As Object)
            If (Me.RequestSiteData_NodeStatusOperationCompleted Is Nothing) Then
                Me.RequestSiteData_NodeStatusOperationCompleted = AddressOf Me.OnRequestSiteData_NodeStatusOperationCompleted
            End If
            Me.InvokeAsync("RequestSiteData_NodeStatus", New Object() {StartDateTime, EndDateTime}, Me.RequestSiteData_NodeStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestSiteData_NodeStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.RequestSiteData_NodeStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RequestSiteData_NodeStatusCompleted(Me, New RequestSiteData_NodeStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetActiveSiteIDList takes no arguments and returns a String. Any list structure inside
        ''' that string is not parsed here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/GetActiveSiteIDList", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetActiveSiteIDList() As String
            ' A zero-length argument array matches the empty parameter list.
            Dim results() As Object = Me.Invoke("GetActiveSiteIDList", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetActiveSiteIDListAsync()
            Me.GetActiveSiteIDListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetActiveSiteIDListAsync(ByVal userState As Object)
            If (Me.GetActiveSiteIDListOperationCompleted Is Nothing) Then
                Me.GetActiveSiteIDListOperationCompleted = AddressOf Me.OnGetActiveSiteIDListOperationCompleted
            End If
            Me.InvokeAsync("GetActiveSiteIDList", New Object(-1) {}, Me.GetActiveSiteIDListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetActiveSiteIDListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetActiveSiteIDListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetActiveSiteIDListCompleted(Me, New GetActiveSiteIDListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' IsServerBusy is a parameterless operation whose Integer reply is returned as is. A
        ''' caller polling it in a loop pays one full SOAP round trip per check.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/IsServerBusy", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsServerBusy() As Integer
            ' The request carries only the operation element, with no child elements.
            Dim results() As Object = Me.Invoke("IsServerBusy", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub IsServerBusyAsync()
            Me.IsServerBusyAsync(Nothing)
        End Sub
        
        Public Overloads Sub IsServerBusyAsync(ByVal userState As Object)
            If (Me.IsServerBusyOperationCompleted Is Nothing) Then
                Me.IsServerBusyOperationCompleted = AddressOf Me.OnIsServerBusyOperationCompleted
            End If
            Me.InvokeAsync("IsServerBusy", New Object(-1) {}, Me.IsServerBusyOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsServerBusyOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsServerBusyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsServerBusyCompleted(Me, New IsServerBusyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' DeleteCommand takes no arguments, so the request identifies nothing beyond the operation
        ''' itself; it returns an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/DeleteCommand", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeleteCommand() As Integer
            ' The empty argument array follows the same rule as in ResetDatabase.
            Dim results() As Object = Me.Invoke("DeleteCommand", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub DeleteCommandAsync()
            Me.DeleteCommandAsync(Nothing)
        End Sub
        
        Public Overloads Sub DeleteCommandAsync(ByVal userState As Object)
            If (Me.DeleteCommandOperationCompleted Is Nothing) Then
                Me.DeleteCommandOperationCompleted = AddressOf Me.OnDeleteCommandOperationCompleted
            End If
            Me.InvokeAsync("DeleteCommand", New Object(-1) {}, Me.DeleteCommandOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeleteCommandOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeleteCommandCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeleteCommandCompleted(Me, New DeleteCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetDiagnosticData is a Sub taking SiteID and a DataRow string, so nothing comes back but
        ''' faults.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetDiagnosticData", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SetDiagnosticData(ByVal SiteID As Integer, ByVal DataRow As String)
            ' The response values are ignored; Invoke still waits for the reply and throws on a
            ' SOAP fault or transport error.
            Me.Invoke("SetDiagnosticData", New Object() {SiteID, DataRow})
        End Sub
        
        Public Overloads Sub SetDiagnosticDataAsync(ByVal SiteID As Integer, ByVal DataRow As String)
            Me.SetDiagnosticDataAsync(SiteID, DataRow, Nothing)
        End Sub
        
        Public Overloads Sub SetDiagnosticDataAsync(ByVal SiteID As Integer, ByVal DataRow As String, ByVal userState As Object)
            If (Me.SetDiagnosticDataOperationCompleted Is Nothing) Then
                Me.SetDiagnosticDataOperationCompleted = AddressOf Me.OnSetDiagnosticDataOperationCompleted
            End If
            Me.InvokeAsync("SetDiagnosticData", New Object() {SiteID, DataRow}, Me.SetDiagnosticDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetDiagnosticDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetDiagnosticDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A bare AsyncCompletedEventArgs is raised because there is no result to expose.
                RaiseEvent SetDiagnosticDataCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetDiagnosticData3 adds ServerCmd and, unlike SetDiagnosticData, returns an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetDiagnosticData3", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetDiagnosticData3(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal DataRow As String) As Integer
            ' The array order is SiteID, ServerCmd, DataRow.
            Dim results() As Object = Me.Invoke("SetDiagnosticData3", New Object() {SiteID, ServerCmd, DataRow})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetDiagnosticData3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal DataRow As String)
            Me.SetDiagnosticData3Async(SiteID, ServerCmd, DataRow, Nothing)
        End Sub
        
        Public Overloads Sub SetDiagnosticData3Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal DataRow As String, ByVal userState As Object)
            If (Me.SetDiagnosticData3OperationCompleted Is Nothing) Then
                Me.SetDiagnosticData3OperationCompleted = AddressOf Me.OnSetDiagnosticData3OperationCompleted
            End If
            Me.InvokeAsync("SetDiagnosticData3", New Object() {SiteID, ServerCmd, DataRow}, Me.SetDiagnosticData3OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetDiagnosticData3OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetDiagnosticData3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetDiagnosticData3Completed(Me, New SetDiagnosticData3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SetDiagnosticData1 sends the payload as base64-encoded bytes, mirroring SetNodeData1 and
        ''' SetNodeStatus2.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://JalviNix/TALVITRAWebService/SetDiagnosticData1", RequestNamespace:="http://JalviNix/TALVITRAWebService/", ResponseNamespace:="http://JalviNix/TALVITRAWebService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetDiagnosticData1(ByVal SiteID As Integer, ByVal ServerCmd As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Data() As Byte) As Integer
            ' The bytes are placed in the array and encoded only when the request is serialized.
            Dim results() As Object = Me.Invoke("SetDiagnosticData1", New Object() {SiteID, ServerCmd, Data})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SetDiagnosticData1Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte)
            Me.SetDiagnosticData1Async(SiteID, ServerCmd, Data, Nothing)
        End Sub
        
        Public Overloads Sub SetDiagnosticData1Async(ByVal SiteID As Integer, ByVal ServerCmd As String, ByVal Data() As Byte, ByVal userState As Object)
            If (Me.SetDiagnosticData1OperationCompleted Is Nothing) Then
                Me.SetDiagnosticData1OperationCompleted = AddressOf Me.OnSetDiagnosticData1OperationCompleted
            End If
            Me.InvokeAsync("SetDiagnosticData1", New Object() {SiteID, ServerCmd, Data}, Me.SetDiagnosticData1OperationCompleted, userState)
        End Sub
        
        Private Sub OnSetDiagnosticData1OperationCompleted(ByVal arg As Object)
            If (Not (Me.SetDiagnosticData1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetDiagnosticData1Completed(Me, New SetDiagnosticData1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CancelAsync forwards to the base, which aborts the pending Async call started with the
        ''' same userState. That call's Completed event then reports the cancellation. Calls already
        ''' finished are unaffected.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when url parses to a host equal to localhost, compared without regard
        ''' to case, on a port of 1024 or above. Both the constructor and the Url setter use this
        ''' test to decide whether default credentials belong to the endpoint.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the String.Empty instance itself, counts as not local and skips parsing.
            ' Is compares references here, not string contents.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New System.Uri throws UriFormatException for a relative or malformed address. That
            ' exception escapes to the constructor or Url setter that asked.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' A localhost address on port 8080 gives True. Host text LOCALHOST on port 5000 is
            ' also True, because the comparison is ordinal and case-insensitive. A localhost
            ' address without a port reports the http default of 80 and gives False, and a numeric
            ' loopback address on port 8080 gives False because its host text differs.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any address that fails either test is treated as remote.
            Return false
        End Function
    End Class
    
End Namespace
