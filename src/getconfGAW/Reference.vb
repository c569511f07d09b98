Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace getconfGAW
    
    ''' <summary>
    ''' SOAP client for the gaws_fgetconf_Run operation; each instance holds its own endpoint URL,
    ''' credential mode and pending async calls, and blocking and async calls on it share that
    ''' state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="gaws_fgetconfWSPortBinding", [Namespace]:="http://gaws_fgetconf.ws.localhost/")>  _
    Public Class gaws_fgetconfWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and reused by every later one, so calls do not each
        ''' allocate a new delegate.
        ''' </summary>
        Private gaws_fgetconf_RunOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a local
        ''' endpoint; once a caller sets UseDefaultCredentials, or the endpoint is not local, it is
        ''' True and the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.Z_PORTAL_getconfGAW_gaws_fgetconfWSService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed setter has just marked the
                ' choice as explicit; resetting it lets a later move to a remote URL switch
                ' default credentials back off.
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
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event gaws_fgetconf_RunCompleted As gaws_fgetconf_RunCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://gaws_fgetconf.ws.localhost/", ResponseNamespace:="http://gaws_fgetconf.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function gaws_fgetconf_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pIDTERM As String, ByVal pIDPUSH As String, ByVal pANCHECK As String) As <System.Xml.Serialization.XmlElementAttribute("return")> String
            ' Values go into the request by position, so the array order must match the parameter
            ' list; a SOAP fault or transport error is thrown to the caller.
            Dim results() As Object = Me.Invoke("gaws_fgetconf_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pIDTERM, pIDPUSH, pANCHECK})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub gaws_fgetconf_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pIDTERM As String, ByVal pIDPUSH As String, ByVal pANCHECK As String)
            Me.gaws_fgetconf_RunAsync(m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pIDTERM, pIDPUSH, pANCHECK, Nothing)
        End Sub
        
        Public Overloads Sub gaws_fgetconf_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pIDTERM As String, ByVal pIDPUSH As String, ByVal pANCHECK As String, ByVal userState As Object)
            If (Me.gaws_fgetconf_RunOperationCompleted Is Nothing) Then
                Me.gaws_fgetconf_RunOperationCompleted = AddressOf Me.Ongaws_fgetconf_RunOperationCompleted
            End If
            ' Returns at once; userState tags this call for CancelAsync and comes back in the
            ' event args, and a non-null userState must not be reused while a call holding it is
            ' still running.
            Me.InvokeAsync("gaws_fgetconf_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pIDTERM, pIDPUSH, pANCHECK}, Me.gaws_fgetconf_RunOperationCompleted, userState)
        End Sub
        
        Private Sub Ongaws_fgetconf_RunOperationCompleted(ByVal arg As Object)
            ' gaws_fgetconf_RunCompletedEvent is the hidden delegate field behind the event; with
            ' no handler attached the reply is dropped.
            If (Not (Me.gaws_fgetconf_RunCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent gaws_fgetconf_RunCompleted(Me, New gaws_fgetconf_RunCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
    Public Delegate Sub gaws_fgetconf_RunCompletedEventHandler(ByVal sender As Object, ByVal e As gaws_fgetconf_RunCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class gaws_fgetconf_RunCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws the stored error wrapped in a TargetInvocationException, or
                ' InvalidOperationException if the call was cancelled, so results is read only
                ' after success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
