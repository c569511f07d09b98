' Calls the portal's terminal-registration operation over SOAP. The one method puts its six
' strings into the positional argument array of Invoke, which builds a wrapped, literal document
' request, and returns the text of the reply's return element. The caller must set Url first.
' PortalStub answers this operation by its element name without the "_Run" suffix.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace registerterminal
    
    ''' <summary>
    ''' SOAP client for usws_fwbregisterterminal_Run; the caller sets Url (and Proxy) before the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="usws_fwbregisterterminalWSPortBinding", [Namespace]:="http://usws_fwbregisterterminal.ws.localhost/")>  _
    Public Class usws_fwbregisterterminalWSService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' With the Wrapped style the request's body element is named after the operation.
        ''' PortalStub reads the operation from that name and the arguments from its child elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://usws_fwbregisterterminal.ws.localhost/", ResponseNamespace:="http://usws_fwbregisterterminal.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function usws_fwbregisterterminal_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pDESCRIPTION As String) As <System.Xml.Serialization.XmlElementAttribute("return")> String
            ' Invoke binds the array by position, so its order must follow the method's parameter
            ' order.
            Dim results() As Object = Me.Invoke("usws_fwbregisterterminal_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pDESCRIPTION})
            ' results(0) holds the text of the reply's single "return" element.
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
