Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace keepalive
    
    ''' <summary>
    ''' SOAP client for usws_fwbkeepalive_Run; each instance holds its own endpoint URL, credential
    ''' mode and pending async calls, used by both its blocking and async calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="usws_fwbkeepaliveWSPortBinding", [Namespace]:="http://usws_fwbkeepalive.ws.localhost/")>  _
    Public Class usws_fwbkeepaliveWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and kept for all later ones.
        ''' </summary>
        Private usws_fwbkeepalive_RunOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential choice is fixed, either set by a caller or because the starting
        ''' URL was not local; False lets the Url setter clear default credentials on a move to a
        ''' remote URL.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Set while the base URL is still empty, so the local test on the old value fails and
            ' credentials stay untouched here.
            Me.Url = My.MySettings.Default.Z_PORTAL_keepalive_usws_fwbkeepaliveWSService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Undoes the flag the shadowed setter just set, marking the credentials as
                ' automatic rather than chosen.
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
                MyBase.UseDefaultCredentials = value
                ' After any caller write the Url setter no longer touches credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only for calls made through usws_fwbkeepalive_RunAsync, once the reply, fault or
        ''' cancellation arrives.
        ''' </summary>
        Public Event usws_fwbkeepalive_RunCompleted As usws_fwbkeepalive_RunCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://usws_fwbkeepalive.ws.localhost/", ResponseNamespace:="http://usws_fwbkeepalive.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function usws_fwbkeepalive_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pStatusInfo As String, ByVal pAckMessages As String) As <System.Xml.Serialization.XmlElementAttribute("return")> String
            ' Blocks for the reply; values go into the request by position, and a SOAP fault or
            ' transport error is thrown.
            Dim results() As Object = Me.Invoke("usws_fwbkeepalive_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pStatusInfo, pAckMessages})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub usws_fwbkeepalive_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pStatusInfo As String, ByVal pAckMessages As String)
            Me.usws_fwbkeepalive_RunAsync(m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pStatusInfo, pAckMessages, Nothing)
        End Sub
        
        Public Overloads Sub usws_fwbkeepalive_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pStatusInfo As String, ByVal pAckMessages As String, ByVal userState As Object)
            ' Lazy creation keeps one delegate for all async calls on this instance.
            If (Me.usws_fwbkeepalive_RunOperationCompleted Is Nothing) Then
                Me.usws_fwbkeepalive_RunOperationCompleted = AddressOf Me.Onusws_fwbkeepalive_RunOperationCompleted
            End If
            ' Returns at once; a non-null userState must be unique among calls still running, and
            ' it is handed back in the event args.
            Me.InvokeAsync("usws_fwbkeepalive_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pStatusInfo, pAckMessages}, Me.usws_fwbkeepalive_RunOperationCompleted, userState)
        End Sub
        
        Private Sub Onusws_fwbkeepalive_RunOperationCompleted(ByVal arg As Object)
            ' With no handler attached the result is dropped without error.
            If (Not (Me.usws_fwbkeepalive_RunCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent usws_fwbkeepalive_RunCompleted(Me, New usws_fwbkeepalive_RunCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call started with this userState; a cancelled call still raises
            ' the completed event, with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' True only for localhost, in any case, at port 1024 or above; a relative or malformed
            ' URL makes New Uri throw.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub usws_fwbkeepalive_RunCompletedEventHandler(ByVal sender As Object, ByVal e As usws_fwbkeepalive_RunCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class usws_fwbkeepalive_RunCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException around the call's error, or
                ' InvalidOperationException after a cancel, before results is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
