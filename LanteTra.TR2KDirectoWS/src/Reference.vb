' A client for a SOAP web service with four operations, GenerateTRX, CheckTerminalGUID, ImAlive
' and CheckValidLicense, each of which answers with a Boolean. Each operation can be called
' synchronously, which blocks on Invoke and unpacks the first response value. It can also be
' started through a pair of Async overloads that call InvokeAsync with a callback kept for that
' operation. That callback wraps the base class's completion data in the operation's own
' event-args class and raises the matching Completed event, whose Result property rethrows any
' failure. The endpoint comes from application settings, and the Url and UseDefaultCredentials
' wrappers share one flag so that credentials switched on automatically for a localhost address
' are switched off again when the Url moves elsewhere.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' SoapHttpClientProtocol supplies the HTTP transport, the XML serialization and
''' Invoke/InvokeAsync; this class adds typed wrappers and the credential rule.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="TR2KDirectoWSSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class TR2KDirectoWS
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callbacks, one per operation, stay Nothing until the first async call of that
    ''' operation creates them; later calls reuse them.
    ''' </summary>
    Private GenerateTRXOperationCompleted As System.Threading.SendOrPostCallback
    
    Private CheckTerminalGUIDOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ImAliveOperationCompleted As System.Threading.SendOrPostCallback
    
    Private CheckValidLicenseOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' False only while default credentials were switched on automatically for a local address;
    ''' while False, the Url setter may switch them off again.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' This assignment runs through the shadowed Url setter below, so the credential rule
        ' already applies to the settings address.
        Me.Url = My.MySettings.Default.LanteTra_TR2KDirectoWS_TR2KDirectoWS
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            ' This must come after the line above, because the shadowed setter has just marked the
            ' choice as explicit; resetting the flag records that credentials were turned on
            ' automatically, so a later move to a non-local Url can undo it.
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' A non-local settings address counts as an explicit choice, so later Url changes
            ' never touch the credentials.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Example: the proxy starts on localhost port 8080 with credentials turned on
            ' automatically. Setting a Url on another host passes all three tests and clears them,
            ' while setting localhost port 9000 fails the third test and leaves them on.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' This writes MyBase directly so the flag stays False; going through the shadowed
                ' setter would mark the choice as explicit.
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Any assignment by a caller, True or False, turns off the automatic reset in the Url
            ' setter from then on.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    '''<remarks/>
    Public Event GenerateTRXCompleted As GenerateTRXCompletedEventHandler
    
    '''<remarks/>
    Public Event CheckTerminalGUIDCompleted As CheckTerminalGUIDCompletedEventHandler
    
    '''<remarks/>
    Public Event ImAliveCompleted As ImAliveCompletedEventHandler
    
    '''<remarks/>
    Public Event CheckValidLicenseCompleted As CheckValidLicenseCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GenerateTRX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GenerateTRX(ByVal TRX As String) As Boolean
        ' This blocks until the reply arrives and sends the arguments in array order. SOAP faults
        ' and transport errors surface as exceptions, and element 0 of the response holds the
        ' single Boolean reply.
        Dim results() As Object = Me.Invoke("GenerateTRX", New Object() {TRX})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub GenerateTRXAsync(ByVal TRX As String)
        ' The userState passed on is Nothing, so the completion event cannot tell this call apart
        ' from other calls made the same way.
        Me.GenerateTRXAsync(TRX, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub GenerateTRXAsync(ByVal TRX As String, ByVal userState As Object)
        If (Me.GenerateTRXOperationCompleted Is Nothing) Then
            ' The delegate is created once and cached, so repeated async calls do not allocate a
            ' new one.
            Me.GenerateTRXOperationCompleted = AddressOf Me.OnGenerateTRXOperationCompleted
        End If
        ' This returns at once, and the outcome comes back through
        ' OnGenerateTRXOperationCompleted. userState is handed back unchanged in the event and is
        ' the key that CancelAsync matches.
        Me.InvokeAsync("GenerateTRX", New Object() {TRX}, Me.GenerateTRXOperationCompleted, userState)
    End Sub
    
    Private Sub OnGenerateTRXOperationCompleted(ByVal arg As Object)
        ' This tests the event's hidden backing field, so when no handler is attached the result
        ' is dropped and nothing is built.
        If (Not (Me.GenerateTRXCompletedEvent) Is Nothing) Then
            ' The callback receives the base class's InvokeCompletedEventArgs, which carries the
            ' response array, any exception, the cancel flag and the caller's userState.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GenerateTRXCompleted(Me, New GenerateTRXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckTerminalGUID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function CheckTerminalGUID(ByVal GUID As String, ByVal XPontoID As Integer, ByVal CODEMP As Integer) As Boolean
        ' GUID, XPontoID and CODEMP are sent in this order, and CODEMP goes as an Integer here,
        ' unlike in CheckValidLicense.
        Dim results() As Object = Me.Invoke("CheckTerminalGUID", New Object() {GUID, XPontoID, CODEMP})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub CheckTerminalGUIDAsync(ByVal GUID As String, ByVal XPontoID As Integer, ByVal CODEMP As Integer)
        ' The async form without a userState has a completion event that reports UserState as
        ' Nothing.
        Me.CheckTerminalGUIDAsync(GUID, XPontoID, CODEMP, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub CheckTerminalGUIDAsync(ByVal GUID As String, ByVal XPontoID As Integer, ByVal CODEMP As Integer, ByVal userState As Object)
        If (Me.CheckTerminalGUIDOperationCompleted Is Nothing) Then
            ' The delegate is built lazily, as for GenerateTRX.
            Me.CheckTerminalGUIDOperationCompleted = AddressOf Me.OnCheckTerminalGUIDOperationCompleted
        End If
        ' The argument order must match the synchronous call and the service contract.
        Me.InvokeAsync("CheckTerminalGUID", New Object() {GUID, XPontoID, CODEMP}, Me.CheckTerminalGUIDOperationCompleted, userState)
    End Sub
    
    Private Sub OnCheckTerminalGUIDOperationCompleted(ByVal arg As Object)
        ' With no subscriber, the completion is ignored.
        If (Not (Me.CheckTerminalGUIDCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CheckTerminalGUIDCompleted(Me, New CheckTerminalGUIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ImAlive", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ImAlive(ByVal AliveMessage As String) As Boolean
        ' This blocks until the service replies, and the first response element is cast to
        ' Boolean.
        Dim results() As Object = Me.Invoke("ImAlive", New Object() {AliveMessage})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub ImAliveAsync(ByVal AliveMessage As String)
        Me.ImAliveAsync(AliveMessage, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub ImAliveAsync(ByVal AliveMessage As String, ByVal userState As Object)
        If (Me.ImAliveOperationCompleted Is Nothing) Then
            ' The cached callback is created on the first ImAlive async call.
            Me.ImAliveOperationCompleted = AddressOf Me.OnImAliveOperationCompleted
        End If
        ' Several ImAlive calls may be pending at once, and distinct userState objects are what
        ' separate them in the event and in CancelAsync.
        Me.InvokeAsync("ImAlive", New Object() {AliveMessage}, Me.ImAliveOperationCompleted, userState)
    End Sub
    
    Private Sub OnImAliveOperationCompleted(ByVal arg As Object)
        ' The event args are built only when a handler is attached.
        If (Not (Me.ImAliveCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent ImAliveCompleted(Me, New ImAliveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckValidLicense", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function CheckValidLicense(ByVal CODEMP As String, ByVal NIFEMP As String) As Boolean
        ' Both values travel as strings, and CODEMP is a String here, unlike in CheckTerminalGUID.
        Dim results() As Object = Me.Invoke("CheckValidLicense", New Object() {CODEMP, NIFEMP})
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub CheckValidLicenseAsync(ByVal CODEMP As String, ByVal NIFEMP As String)
        Me.CheckValidLicenseAsync(CODEMP, NIFEMP, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub CheckValidLicenseAsync(ByVal CODEMP As String, ByVal NIFEMP As String, ByVal userState As Object)
        If (Me.CheckValidLicenseOperationCompleted Is Nothing) Then
            ' The callback is created once per proxy instance.
            Me.CheckValidLicenseOperationCompleted = AddressOf Me.OnCheckValidLicenseOperationCompleted
        End If
        ' The result arrives through OnCheckValidLicenseOperationCompleted and the
        ' CheckValidLicenseCompleted event.
        Me.InvokeAsync("CheckValidLicense", New Object() {CODEMP, NIFEMP}, Me.CheckValidLicenseOperationCompleted, userState)
    End Sub
    
    Private Sub OnCheckValidLicenseOperationCompleted(ByVal arg As Object)
        ' No handler means the reply is discarded.
        If (Not (Me.CheckValidLicenseCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CheckValidLicenseCompleted(Me, New CheckValidLicenseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' This cancels the pending call started with this same userState object, so a call started
        ' without one cannot be singled out.
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Nothing and an empty string count as not local.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' An address that is not an absolute URI makes this constructor throw, so the caller sees
        ' an exception instead of False.
        Dim wsUri As System.Uri = New System.Uri(url)
        ' Both tests must hold: the host must be localhost in any letter case, and the port must
        ' be 1024 or above. For example, localhost on port 8080 gives True, localhost on the
        ' default HTTP port 80 gives False, and another host on port 8080 also gives False.
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GenerateTRXCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The response values as passed in by the proxy; element 0 holds the Boolean reply.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' This throws when Error is set, wrapping it, or when the call was cancelled, so
            ' handlers should check Error and Cancelled before reading Result. The throw also
            ' keeps the code from indexing results when no reply arrived.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class CheckTerminalGUIDCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The response array from the CheckTerminalGUID call.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' On a failed or cancelled call this throws instead of returning a value.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class ImAliveCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The response array from the ImAlive call.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' A failure stored in Error is rethrown here on access.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class CheckValidLicenseCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' The response array from the CheckValidLicense call.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' Reading Result after a cancellation throws, so Cancelled must be tested first.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
Public Delegate Sub GenerateTRXCompletedEventHandler(ByVal sender As Object, ByVal e As GenerateTRXCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
Public Delegate Sub CheckTerminalGUIDCompletedEventHandler(ByVal sender As Object, ByVal e As CheckTerminalGUIDCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
Public Delegate Sub ImAliveCompletedEventHandler(ByVal sender As Object, ByVal e As ImAliveCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
Public Delegate Sub CheckValidLicenseCompletedEventHandler(ByVal sender As Object, ByVal e As CheckValidLicenseCompletedEventArgs)
