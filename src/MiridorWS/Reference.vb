' A SOAP client for a remote GetInfoUser operation. The operation takes an id, domain, machine and
' user names, a version string and two XML strings, and returns a string. The blocking call goes
' through Invoke. The asynchronous call goes through InvokeAsync, whose completion callback wraps
' the outcome in GetInfoUserCompletedEventArgs and raises GetInfoUserCompleted. The constructor
' reads the endpoint from application settings. The Url and UseDefaultCredentials overrides share
' one flag, so that moving off a localhost endpoint drops default credentials only when they were
' switched on automatically.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace MiridorWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MiridorSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Miridor
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private GetInfoUserOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only when the constructor itself enabled default credentials for a local
        ''' endpoint. It becomes True once any caller sets UseDefaultCredentials, or when the
        ''' configured endpoint is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment runs through the overloaded Url setter below, so the credential rule
            ' applies here too.
            Me.Url = My.MySettings.Default.DordeRex_Miridor_Check_MiridorWS_Miridor
            ' For example, a localhost URL on port 8080 enables default credentials and leaves the
            ' flag False, so a later move to a remote URL can switch them off again.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, the credentials were
                ' not set by a caller, and the new URL is not local. Going from localhost:8080 to
                ' a remote host turns default credentials off, while going to localhost:5000 keeps
                ' them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing MyBase directly bypasses the overloaded setter, so the flag stays
                    ' False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once a caller has chosen, later Url changes never override that choice.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event GetInfoUserCompleted As GetInfoUserCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetInfoUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetInfoUser(ByVal id As System.Guid, ByVal DomainName As String, ByVal MachineName As String, ByVal UserName As String, ByVal MiridorVersion As String, ByVal PcXml As String, ByVal DbXml As String) As String
            ' The first element of the returned array holds the operation's string result.
            Dim results() As Object = Me.Invoke("GetInfoUser", New Object() {id, DomainName, MachineName, UserName, MiridorVersion, PcXml, DbXml})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetInfoUserAsync(ByVal id As System.Guid, ByVal DomainName As String, ByVal MachineName As String, ByVal UserName As String, ByVal MiridorVersion As String, ByVal PcXml As String, ByVal DbXml As String)
            Me.GetInfoUserAsync(id, DomainName, MachineName, UserName, MiridorVersion, PcXml, DbXml, Nothing)
        End Sub
        
        Public Overloads Sub GetInfoUserAsync(ByVal id As System.Guid, ByVal DomainName As String, ByVal MachineName As String, ByVal UserName As String, ByVal MiridorVersion As String, ByVal PcXml As String, ByVal DbXml As String, ByVal userState As Object)
            ' The callback delegate is created once and reused for every later asynchronous call.
            If (Me.GetInfoUserOperationCompleted Is Nothing) Then
                Me.GetInfoUserOperationCompleted = AddressOf Me.OnGetInfoUserOperationCompleted
            End If
            Me.InvokeAsync("GetInfoUser", New Object() {id, DomainName, MachineName, UserName, MiridorVersion, PcXml, DbXml}, Me.GetInfoUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetInfoUserOperationCompleted(ByVal arg As Object)
            ' With no subscribers, the completed result is simply dropped.
            If (Not (Me.GetInfoUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetInfoUserCompleted(Me, New GetInfoUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This cancels the pending asynchronous call that was started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' This returns True only for host localhost, compared case-insensitively, on a port of
        ''' 1024 or higher; localhost on port 80 gives False. A relative or malformed URL makes the
        ''' Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetInfoUserCompletedEventHandler(ByVal sender As Object, ByVal e As GetInfoUserCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetInfoUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' This throws if the call failed or was cancelled, instead of returning a result
                ' that is not there.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
