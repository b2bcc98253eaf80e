' SOAP client for one remote operation, GetLatestVersion, which sends a program name and gets back
' a string. The constructor takes the endpoint URL from application settings. The shadowed Url and
' UseDefaultCredentials properties share a flag recording whether credentials were chosen
' explicitly, so leaving a localhost endpoint can undo credentials that were only switched on
' implicitly. Calls run either synchronously through Invoke, or asynchronously through InvokeAsync
' with a callback that raises GetLatestVersionCompleted. That event carries a
' GetLatestVersionCompletedEventArgs, whose Result rethrows any failure.
Option Strict On
Option Explicit On


Namespace Landaren
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CheckUpdatesSoap", [Namespace]:="http://landaren.com/CheckUpdates"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckUpdates
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and reused, so every async request completes through the
        ''' same callback.
        ''' </summary>
        Private GetLatestVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when default credentials were switched on automatically for a local endpoint;
        ''' the Url setter reverts credentials only in that state.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = Global.uMark3.My.MySettings.Default.uMarkV3_Landaren_CheckUpdates
            ' A local endpoint (localhost on port 1024 or higher) gets default credentials, and
            ' they are marked implicit so a later move to a remote URL can turn them off.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting endpoint counts as explicit, so later Url changes never
                ' alter credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' For example, if the old URL is localhost on port 8080 with implicit credentials
                ' and the new one is a remote host, credentials are cleared before the switch;
                ' every other combination leaves them unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the flag stays false and is not marked
                    ' explicit.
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
                ' Any assignment from outside, even false, marks the choice explicit and stops Url
                ' changes from overriding it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event GetLatestVersionCompleted As GetLatestVersionCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://landaren.com/CheckUpdates/GetLatestVersion", RequestNamespace:="http://landaren.com/CheckUpdates", ResponseNamespace:="http://landaren.com/CheckUpdates", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLatestVersion(ByVal ProgramName As String) As String
            ' Invoke returns the response parts in order, and the first part is the operation's
            ' string result.
            Dim results() As Object = Me.Invoke("GetLatestVersion", New Object() {ProgramName})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLatestVersionAsync(ByVal ProgramName As String)
            Me.GetLatestVersionAsync(ProgramName, Nothing)
        End Sub
        
        Public Overloads Sub GetLatestVersionAsync(ByVal ProgramName As String, ByVal userState As Object)
            If (Me.GetLatestVersionOperationCompleted Is Nothing) Then
                Me.GetLatestVersionOperationCompleted = AddressOf Me.OnGetLatestVersionOperationCompleted
            End If
            ' userState is handed back in the completion arguments and is the key CancelAsync uses
            ' to cancel this request.
            Me.InvokeAsync("GetLatestVersion", New Object() {ProgramName}, Me.GetLatestVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLatestVersionOperationCompleted(ByVal arg As Object)
            ' With no handlers attached, the completion is dropped and its results and errors go
            ' unobserved.
            If (Not (Me.GetLatestVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLatestVersionCompleted(Me, New GetLatestVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only for host localhost (any letter case) on port 1024 or higher; port 80
        ''' on localhost, or any other host, gives false.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLatestVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds it; here that happens in
        ''' OnGetLatestVersionOperationCompleted.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so results(0) is read only after
                ' success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetLatestVersionCompletedEventHandler(ByVal sender As Object, ByVal e As GetLatestVersionCompletedEventArgs)
    
End Namespace
