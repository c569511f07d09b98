Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gettable
    
    ''' <summary>
    ''' SOAP client for usws_fwbgettable_Run; instance state (URL, credential mode, pending async
    ''' calls) is shared by its blocking and async entry points.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="usws_fwbgettableWSPortBinding", [Namespace]:="http://usws_fwbgettable.ws.localhost/")>  _
    Public Class usws_fwbgettableWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Built on the first async call, then reused for all later ones.
        ''' </summary>
        Private usws_fwbgettable_RunOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when default credentials were turned on automatically for a local URL; it
        ''' decides whether the Url setter may turn them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The base URL is still empty here, so the local test on the old URL returns False and
            ' the setter only stores the value.
            Me.Url = My.MySettings.Default.Z_PORTAL_gettable_usws_fwbgettableWSService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Needed after the line above, whose setter call marked the flag True; without the
                ' reset, a later remote URL would keep default credentials on.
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
                ' Stored after the check, since the check reads the old value from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Marks the choice as the caller's so the Url setter leaves it alone from now on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event usws_fwbgettable_RunCompleted As usws_fwbgettable_RunCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://usws_fwbgettable.ws.localhost/", ResponseNamespace:="http://usws_fwbgettable.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function usws_fwbgettable_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pTableName As String, ByVal pInfo As String) As <System.Xml.Serialization.XmlElementAttribute("return")> String
            ' Seven values sent by position, so the array order must follow the parameter list;
            ' results(0) holds the reply's return text.
            Dim results() As Object = Me.Invoke("usws_fwbgettable_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pTableName, pInfo})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub usws_fwbgettable_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pTableName As String, ByVal pInfo As String)
            ' Uses Nothing as userState, so this call cannot be targeted by CancelAsync.
            Me.usws_fwbgettable_RunAsync(m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pTableName, pInfo, Nothing)
        End Sub
        
        Public Overloads Sub usws_fwbgettable_RunAsync(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pTableName As String, ByVal pInfo As String, ByVal userState As Object)
            If (Me.usws_fwbgettable_RunOperationCompleted Is Nothing) Then
                Me.usws_fwbgettable_RunOperationCompleted = AddressOf Me.Onusws_fwbgettable_RunOperationCompleted
            End If
            ' Starts the call and returns; completion goes through the callback above, which
            ' raises usws_fwbgettable_RunCompleted.
            Me.InvokeAsync("usws_fwbgettable_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pTableName, pInfo}, Me.usws_fwbgettable_RunOperationCompleted, userState)
        End Sub
        
        Private Sub Onusws_fwbgettable_RunOperationCompleted(ByVal arg As Object)
            ' usws_fwbgettable_RunCompletedEvent is the event's hidden delegate field, Nothing
            ' when no handler is attached.
            If (Not (Me.usws_fwbgettable_RunCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent usws_fwbgettable_RunCompleted(Me, New usws_fwbgettable_RunCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty gives False before New Uri, which would throw on an empty string.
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
    Public Delegate Sub usws_fwbgettable_RunCompletedEventHandler(ByVal sender As Object, ByVal e As usws_fwbgettable_RunCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class usws_fwbgettable_RunCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only after RaiseExceptionIfNecessary passes, which throws on an error or
                ' cancellation.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
