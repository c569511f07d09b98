Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace getfederatedapplication
    
    ''' <summary>
    ''' SOAP client for usws_fwbgetfederatedapplicationinfo_Run; the endpoint URL, credential mode
    ''' and pending async calls live on the instance and are shared by its blocking and async calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="usws_fwbgetfederatedapplicationinfoWSPortBinding", [Namespace]:="http://usws_fwbgetfederatedapplicationinfo.ws.localhost/")>  _
    Public Class usws_fwbgetfederatedapplicationinfoWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Lazily set completion delegate, built once on the first async call.
        ''' </summary>
        Private usws_fwbgetfederatedapplicationinfo_RunOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Tracks whether the credential setting is the caller's choice; while False, moving from a
        ''' local to a remote URL clears default credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' At this point the base URL is still empty, so the setter's local test on the old URL
            ' fails and credentials are left unchanged.
            Me.Url = My.MySettings.Default.Z_PORTAL_getfederatedapplication_usws_fwbgetfederatedapplicationinfoWSService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Reset after the assignment above, which went through the shadowed setter and set
                ' the flag to True.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote starting URL counts as an explicit choice, so later Url changes never
                ' alter credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three must hold: the old URL is local, credentials were set automatically,
                ' and the new URL is not local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property so the flag stays False.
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
                ' Any caller write, even of the current value, freezes the credential setting
                ' against later Url changes.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event usws_fwbgetfederatedapplicationinfo_RunCompleted As usws_fwbgetfederatedapplicationinfo_RunCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://usws_fwbgetfederatedapplicationinfo.ws.localhost/", ResponseNamespace:="http://usws_fwbgetfederatedapplicationinfo.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function usws_fwbgetfederatedapplicationinfo_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String) As <System.Xml.Serialization.XmlElementAttribute("return")> String
            ' Blocks until the reply arrives; the five values are sent by position and faults
            ' surface as exceptions.
            Dim results() As Object = Me.Invoke("usws_fwbgetfederatedapplicationinfo_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub usws_fwbgetfederatedapplicationinfo_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String)
            Me.usws_fwbgetfederatedapplicationinfo_RunAsync(m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, Nothing)
        End Sub
        
        Public Overloads Sub usws_fwbgetfederatedapplicationinfo_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal userState As Object)
            If (Me.usws_fwbgetfederatedapplicationinfo_RunOperationCompleted Is Nothing) Then
                Me.usws_fwbgetfederatedapplicationinfo_RunOperationCompleted = AddressOf Me.Onusws_fwbgetfederatedapplicationinfo_RunOperationCompleted
            End If
            ' A second call started with the same non-null userState before the first ends is
            ' rejected.
            Me.InvokeAsync("usws_fwbgetfederatedapplicationinfo_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM}, Me.usws_fwbgetfederatedapplicationinfo_RunOperationCompleted, userState)
        End Sub
        
        Private Sub Onusws_fwbgetfederatedapplicationinfo_RunOperationCompleted(ByVal arg As Object)
            ' The completion arrives through the base class's captured context; if no handler is
            ' attached nothing is raised.
            If (Not (Me.usws_fwbgetfederatedapplicationinfo_RunCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent usws_fwbgetfederatedapplicationinfo_RunCompleted(Me, New usws_fwbgetfederatedapplicationinfo_RunCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub usws_fwbgetfederatedapplicationinfo_RunCompletedEventHandler(ByVal sender As Object, ByVal e As usws_fwbgetfederatedapplicationinfo_RunCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class usws_fwbgetfederatedapplicationinfo_RunCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' RaiseExceptionIfNecessary throws for a failed or cancelled call, so results(0)
                ' is read only when the call succeeded.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
