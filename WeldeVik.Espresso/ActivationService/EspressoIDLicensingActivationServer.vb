' Client proxy for a SOAP licensing activation service, exposing Activate, ReportError, ReportBug
' and RetrieveLicense, with blocking, Begin/End and event-based asynchronous variants for the
' first three. Each variant packs its arguments into an object array and passes it, with the
' operation name, to the base protocol's Invoke, BeginInvoke or InvokeAsync. Asynchronous
' completions come back through lazily created callback fields, which raise the matching public
' event. The Url and UseDefaultCredentials shadows share one flag that records whether credentials
' were chosen by the caller. GetWebRequest throws, so every request fails before anything is sent.
Option Strict On
Option Explicit On

Imports WeldeVik.Espresso
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.ActivationService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EspressoID Licensing Activation ServerSoap", [Namespace]:="http://www.xheo.com/licensing/activation")>  _
    Public Class EspressoIDLicensingActivationServer
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first ActivateAsync call and reused for every later one, so each call
        ''' does not allocate a new delegate.
        ''' </summary>
        Private ActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReportErrorOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReportBugOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once UseDefaultCredentials has been assigned through this class's property. While
        ''' it is false, the Url setter may turn default credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Assigning Url goes through the shadowing setter. MyBase.Url is still unset at that
        ''' point, so the setter's local check returns False and leaves credentials alone. The fixed
        ''' endpoint is not on localhost, so the Else branch runs.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "http://activate.xheo.com/080101/licensing_activationtest.asmx"
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because assigning UseDefaultCredentials has just
                ' set the flag to True. Resetting it marks that choice as automatic rather than
                ' the caller's.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when moving from a local endpoint to a
                ' non-local one, and only if the caller never set them. For example, going from
                ' localhost on port 8080 to a remote host clears them, unless
                ' UseDefaultCredentials was assigned earlier.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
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
                ' Records the caller's choice so a later Url change will not override it.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event ActivateCompleted As ActivateCompletedEventHandler
        
        Public Event ReportErrorCompleted As ReportErrorCompletedEventHandler
        
        Public Event ReportBugCompleted As ReportBugCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.xheo.com/licensing/activation/Activate", RequestNamespace:="http://www.xheo.com/licensing/activation", ResponseNamespace:="http://www.xheo.com/licensing/activation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Activate(ByVal licenseXml As String, ByVal keys As String, ByVal profileHash As String) As String
            Dim results() As Object = Me.Invoke("Activate", New Object() {licenseXml, keys, profileHash})
            ' Element 0 of the results array holds the operation's return value.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginActivate(ByVal licenseXml As String, ByVal keys As String, ByVal profileHash As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Activate", New Object() {licenseXml, keys, profileHash}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Expects the IAsyncResult returned by BeginActivate. EndInvoke blocks until the call
        ''' finishes.
        ''' </summary>
        Public Function EndActivate(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ActivateAsync(ByVal licenseXml As String, ByVal keys As String, ByVal profileHash As String)
            Me.ActivateAsync(licenseXml, keys, profileHash, Nothing)
        End Sub
        
        Public Overloads Sub ActivateAsync(ByVal licenseXml As String, ByVal keys As String, ByVal profileHash As String, ByVal userState As Object)
            ' Lazy initialisation of the shared completion callback.
            If (Me.ActivateOperationCompleted Is Nothing) Then
                Me.ActivateOperationCompleted = AddressOf Me.OnActivateOperationCompleted
            End If
            Me.InvokeAsync("Activate", New Object() {licenseXml, keys, profileHash}, Me.ActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateOperationCompleted(ByVal arg As Object)
            ' ActivateCompletedEvent is the hidden field behind the ActivateCompleted event. It is
            ' Nothing when no handler is attached, and then the result is dropped.
            If (Not (Me.ActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed on, so handlers receive the returned string
                ' through the event args.
                RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.xheo.com/licensing/activation/ReportError", RequestNamespace:="http://www.xheo.com/licensing/activation", ResponseNamespace:="http://www.xheo.com/licensing/activation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ReportError(ByVal SerialNumber As String, ByVal errorXML As String)
            ' Nothing is returned, so the results array from Invoke is ignored.
            Me.Invoke("ReportError", New Object() {SerialNumber, errorXML})
        End Sub
        
        Public Function BeginReportError(ByVal SerialNumber As String, ByVal errorXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ReportError", New Object() {SerialNumber, errorXML}, callback, asyncState)
        End Function
        
        Public Sub EndReportError(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub ReportErrorAsync(ByVal SerialNumber As String, ByVal errorXML As String)
            Me.ReportErrorAsync(SerialNumber, errorXML, Nothing)
        End Sub
        
        Public Overloads Sub ReportErrorAsync(ByVal SerialNumber As String, ByVal errorXML As String, ByVal userState As Object)
            If (Me.ReportErrorOperationCompleted Is Nothing) Then
                Me.ReportErrorOperationCompleted = AddressOf Me.OnReportErrorOperationCompleted
            End If
            Me.InvokeAsync("ReportError", New Object() {SerialNumber, errorXML}, Me.ReportErrorOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportErrorOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReportErrorCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' ReportError returns no value, so the base AsyncCompletedEventArgs, which carries
                ' only the error, cancellation and state, is enough.
                RaiseEvent ReportErrorCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.xheo.com/licensing/activation/ReportBug", RequestNamespace:="http://www.xheo.com/licensing/activation", ResponseNamespace:="http://www.xheo.com/licensing/activation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ReportBug(ByVal SerialNumber As String, ByVal IsFeature As Boolean, ByVal Name As String, ByVal EmailAddress As String, ByVal ShortDescription As String, ByVal LongDescription As String, ByVal ExpectedResults As String, ByVal ActualResults As String)
            ' IsFeature is boxed into the array as a Boolean. The positions of all eight values
            ' must match the ReportBug signature.
            Me.Invoke("ReportBug", New Object() {SerialNumber, IsFeature, Name, EmailAddress, ShortDescription, LongDescription, ExpectedResults, ActualResults})
        End Sub
        
        Public Function BeginReportBug(ByVal SerialNumber As String, ByVal IsFeature As Boolean, ByVal Name As String, ByVal EmailAddress As String, ByVal ShortDescription As String, ByVal LongDescription As String, ByVal ExpectedResults As String, ByVal ActualResults As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ReportBug", New Object() {SerialNumber, IsFeature, Name, EmailAddress, ShortDescription, LongDescription, ExpectedResults, ActualResults}, callback, asyncState)
        End Function
        
        Public Sub EndReportBug(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub ReportBugAsync(ByVal SerialNumber As String, ByVal IsFeature As Boolean, ByVal Name As String, ByVal EmailAddress As String, ByVal ShortDescription As String, ByVal LongDescription As String, ByVal ExpectedResults As String, ByVal ActualResults As String)
            Me.ReportBugAsync(SerialNumber, IsFeature, Name, EmailAddress, ShortDescription, LongDescription, ExpectedResults, ActualResults, Nothing)
        End Sub
        
        Public Overloads Sub ReportBugAsync(ByVal SerialNumber As String, ByVal IsFeature As Boolean, ByVal Name As String, ByVal EmailAddress As String, ByVal ShortDescription As String, ByVal LongDescription As String, ByVal ExpectedResults As String, ByVal ActualResults As String, ByVal userState As Object)
            If (Me.ReportBugOperationCompleted Is Nothing) Then
                Me.ReportBugOperationCompleted = AddressOf Me.OnReportBugOperationCompleted
            End If
            Me.InvokeAsync("ReportBug", New Object() {SerialNumber, IsFeature, Name, EmailAddress, ShortDescription, LongDescription, ExpectedResults, ActualResults}, Me.ReportBugOperationCompleted, userState)
        End Sub
        
        Private Sub OnReportBugOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReportBugCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Like ReportError, this raises the event with the plain completion args, because
                ' no result exists.
                RaiseEvent ReportBugCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.xheo.com/licensing/activation/RetrieveLicense", RequestNamespace:="http://www.xheo.com/licensing/activation", ResponseNamespace:="http://www.xheo.com/licensing/activation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub RetrieveLicense(ByVal licenseXml As String, ByVal errorXML As String)
            ' Only a blocking form of this operation exists; no Begin/End or Async variants are
            ' defined for it.
            Me.Invoke("RetrieveLicense", New Object() {licenseXml, errorXML})
        End Sub
        
        ''' <summary>Reports a missing server data file, under the licence's serial number.</summary>
        Public Sub CreateTemplates(ByVal license As Xheo.Licensing.ExtendedLicense, ByVal errorXML As String)
            ' A Nothing license sends Nothing as the serial number instead of throwing.
            Me.ReportError(If(license Is Nothing, Nothing, license.SerialNumber), errorXML)
        End Sub
        
        ''' <summary>Nothing answers the maker's service here: every call is refused.</summary>
        Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest
            ' Because the base protocol obtains its request here, Activate, ReportError, ReportBug
            ' and RetrieveLicense all raise this WebException when called synchronously.
            Throw New System.Net.WebException("The activation server refused the connection.", System.Net.WebExceptionStatus.ConnectFailure)
        End Function
        
        
        ''' <summary>
        ''' Cancels the pending asynchronous call that was started with this same userState object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for a localhost host, compared case-insensitively, on a port of 1024 or above.
        ''' For example, localhost on port 8080 gives True, but localhost on the default port 80
        ''' gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Nothing or empty counts as non-local, so the constructor's first Url assignment
                ' is safe.
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException,
            ' which reaches the Url setter's caller.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Signature for handlers of ActivateCompleted. The returned string is carried by the args.
    ''' </summary>
    Public Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)
    
    ''' <summary>
    ''' ReportError and ReportBug return nothing, so these handlers take the plain completion args.
    ''' </summary>
    Public Delegate Sub ReportErrorCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    Public Delegate Sub ReportBugCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
End Namespace
